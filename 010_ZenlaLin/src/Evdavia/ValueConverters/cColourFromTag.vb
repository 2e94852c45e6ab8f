' Turns a string tag from a binding into a brush for the UI. Convert passes the tag to
' GetLinearBrushFromTag, which picks a System.Drawing named colour. GetGradientFromColor then
' builds a gradient running from a darkened shade of that colour to white. DataItem and CalcItem
' pick other colours when modCommon.IsEvo is true, and any tag not listed falls back to White.
' GetBrushFromTag and GetSolidColourFromColor give flat SolidColorBrush versions of the same
' table, without the IsEvo branch.
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Evdavia.ValueConverters
    Public Class cColourFromTag
        Implements IValueConverter

        ''' <summary>
        ''' The bound value goes through CStr before the lookup, so every result is a
        ''' LinearGradientBrush, whatever the tag.
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Return GetLinearBrushFromTag(CStr(value))
        End Function

        Private Function GetBrushFromTag(Tag As String) As SolidColorBrush
            Select Case Tag
                Case "DataItem"
                    Return GetSolidColourFromColor(System.Drawing.Color.PowderBlue)
                Case "CalcItem"
                    Return GetSolidColourFromColor(System.Drawing.Color.RoyalBlue)
                Case "LYellow"
                    Return GetSolidColourFromColor(System.Drawing.Color.LightYellow)
                Case "LBlue"
                    Return GetSolidColourFromColor(System.Drawing.Color.LightBlue)
                Case "Orange"
                    Return GetSolidColourFromColor(System.Drawing.Color.Orange)
                Case "Green"
                    Return GetSolidColourFromColor(System.Drawing.Color.LimeGreen)
                Case "Red"
                    Return GetSolidColourFromColor(System.Drawing.Color.Tomato)
                Case "Purple"
                    Return GetSolidColourFromColor(System.Drawing.Color.Magenta)
                Case "Yellow"
                    Return GetSolidColourFromColor(System.Drawing.Color.Yellow)
                Case "Turq"
                    Return GetSolidColourFromColor(System.Drawing.Color.Turquoise)
                Case Else
                    Return GetSolidColourFromColor(System.Drawing.Color.White)
            End Select
        End Function

        ''' <summary>
        ''' Copies the alpha, red, green and blue bytes one to one, so the WPF colour has the same
        ''' values as the System.Drawing colour.
        ''' </summary>
        Private Function GetSolidColourFromColor(BaseColor As System.Drawing.Color) As System.Windows.Media.SolidColorBrush
            Dim col As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(BaseColor.A, BaseColor.R, BaseColor.G, BaseColor.B)
            Return New SolidColorBrush(col)
        End Function

        Private Function GetLinearBrushFromTag(Tag As String) As LinearGradientBrush
            Select Case Tag
                Case "DataItem"
                    ' modCommon.IsEvo is read on each conversion, so a change to it shows only in
                    ' bindings that convert again afterwards.
                    If modCommon.IsEvo Then
                        Return GetGradientFromColor(System.Drawing.Color.Brown)
                    Else
                        Return GetGradientFromColor(System.Drawing.Color.PowderBlue)
                    End If

                Case "CalcItem"
                    If modCommon.IsEvo Then
                        Return GetGradientFromColor(System.Drawing.Color.Black)
                    Else
                        Return GetGradientFromColor(System.Drawing.Color.RoyalBlue)
                    End If

                Case "LYellow"
                    Return GetGradientFromColor(System.Drawing.Color.LightYellow)
                Case "LBlue"
                    Return GetGradientFromColor(System.Drawing.Color.LightBlue)
                Case "Orange"
                    Return GetGradientFromColor(System.Drawing.Color.Orange)
                Case "Green"
                    Return GetGradientFromColor(System.Drawing.Color.LimeGreen)
                Case "Red"
                    Return GetGradientFromColor(System.Drawing.Color.Tomato)
                Case "Purple"
                    Return GetGradientFromColor(System.Drawing.Color.Magenta)
                Case "Yellow"
                    Return GetGradientFromColor(System.Drawing.Color.Yellow)
                Case "Turq"
                    Return GetGradientFromColor(System.Drawing.Color.Turquoise)
                ' Null, empty and any unlisted tag land here.
                Case Else
                    Return GetGradientFromColor(System.Drawing.Color.White)
            End Select
        End Function

        ''' <summary>
        ''' The start colour is ControlPaint.Dark of the base colour and the end colour is plain
        ''' white, so the base colour itself never appears, only its darker shade.
        ''' </summary>
        Private Function GetGradientFromColor(BaseColor As System.Drawing.Color) As LinearGradientBrush
            Dim col2 As System.Drawing.Color = System.Windows.Forms.ControlPaint.Dark(BaseColor)
            Dim col1 As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(col2.A, col2.R, col2.G, col2.B)
            ' The points are relative to the element's box. The axis runs from (0.448, 0.003) near
            ' the top centre to (0.552, 0.997) near the bottom centre, a nearly vertical line, so
            ' the dark shade sits at the top and white at the bottom.
            Dim StartPos As New System.Windows.Point(0.448, 0.003)
            Dim EndPos As New System.Windows.Point(0.552, 0.997)
            Return New LinearGradientBrush(col1, Colors.White, StartPos, EndPos)
        End Function

        ''' <summary>
        ''' Returns the brush as it arrives; no tag is recovered from it.
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return value
        End Function
    End Class
End Namespace
