' Maps a string tag to a vertical gradient brush that darkens from the base colour toward a deeper
' shade. Convert passes the tag to GetCleverBrushFromTag, which picks a System.Drawing named
' colour; Chocolate and Orange replace the DataItem and CalcItem colours when modCommon.IsEvo is
' true. GetLinearGradientFromColor then derives shades with ControlPaint and lays them out as
' gradient stops. Null or unknown tags use White.
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Evdavia.ValueConverters
    Public Class cDarkGradientFromTag
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Return GetCleverBrushFromTag(CStr(value))
        End Function

        ''' <summary>
        ''' Uses the same tag names as cColourFromTag, but in IsEvo mode gives Chocolate and Orange
        ''' where that converter gives Brown and Black.
        ''' </summary>
        Private Function GetCleverBrushFromTag(Tag As String) As LinearGradientBrush
            Select Case Tag
                Case "DataItem"
                    If modCommon.IsEvo Then
                        Return GetLinearGradientFromColor(System.Drawing.Color.Chocolate)
                    Else
                        Return GetLinearGradientFromColor(System.Drawing.Color.PowderBlue)
                    End If
                Case "CalcItem"
                    If modCommon.IsEvo Then
                        Return GetLinearGradientFromColor(System.Drawing.Color.Orange)
                    Else
                        Return GetLinearGradientFromColor(System.Drawing.Color.RoyalBlue)
                    End If

                Case "LYellow"
                    Return GetLinearGradientFromColor(System.Drawing.Color.LightYellow)
                Case "LBlue"
                    Return GetLinearGradientFromColor(System.Drawing.Color.LightBlue)
                Case "Orange"
                    Return GetLinearGradientFromColor(System.Drawing.Color.Orange)
                Case "Green"
                    Return GetLinearGradientFromColor(System.Drawing.Color.LimeGreen)
                Case "Red"
                    Return GetLinearGradientFromColor(System.Drawing.Color.Tomato)
                Case "Purple"
                    Return GetLinearGradientFromColor(System.Drawing.Color.Magenta)
                Case "Yellow"
                    Return GetLinearGradientFromColor(System.Drawing.Color.Yellow)
                Case "Turq"
                    Return GetLinearGradientFromColor(System.Drawing.Color.Turquoise)
                Case Else
                    Return GetLinearGradientFromColor(System.Drawing.Color.White)
            End Select
        End Function

        Private Function GetLinearGradientFromColor(Color As System.Drawing.Color) As LinearGradientBrush
            Dim lightest As System.Drawing.Color = System.Windows.Forms.ControlPaint.Light(Color)
            Dim lighti As System.Drawing.Color = System.Windows.Forms.ControlPaint.LightLight(Color)
            Dim bright As System.Drawing.Color = System.Windows.Forms.ControlPaint.Dark(Color)
            Dim brighti As System.Drawing.Color = System.Windows.Forms.ControlPaint.DarkDark(Color)
            ' Each System.Drawing shade is copied byte for byte into a System.Windows.Media.Color,
            ' the type GradientStop takes.
            Dim lightest1 As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(lighti.A, lighti.R, lighti.G, lighti.B)
            Dim lighti1 As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(lightest.A, lightest.R, lightest.G, lightest.B)
            Dim bright1 As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(Color.A, Color.R, Color.G, Color.B)
            Dim brighti1 As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(bright.A, bright.R, bright.G, bright.B)
            Dim brightest1 As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(brighti.A, brighti.R, brighti.G, brighti.B)
            Dim col0 As System.Windows.Media.Color = bright1
            Dim col1 As System.Windows.Media.Color = brighti1
            Dim col2 As System.Windows.Media.Color = brighti1
            Dim col3 As System.Windows.Media.Color = brightest1
            ' The stops run from the base colour through the Dark shade (col1 and col2 hold the
            ' same value) to the DarkDark shade.
            Dim gs0 As New GradientStop(col0, 0)
            Dim gs1 As New GradientStop(col1, 0.3)
            Dim gs2 As New GradientStop(col2, 0.5)
            ' The last stop sits at offset 1.2, outside the usual 0 to 1 range. The gradient still
            ' blends toward it, so the colour at any offset is mixed from the stops on either
            ' side.
            Dim gs3 As New GradientStop(col3, 1.2)
            Dim gsc As New GradientStopCollection
            gsc.Add(gs0)
            gsc.Add(gs1)
            gsc.Add(gs2)
            gsc.Add(gs3)
            ' The axis runs straight down from y = -0.1 to y = 1.25, 1.35 box heights long. The
            ' top edge therefore sits at offset 0.1 / 1.35, about 0.07, roughly a quarter of the
            ' way from base to Dark. The bottom edge sits at 1.1 / 1.35, about 0.81, about 45% of
            ' the way from Dark to DarkDark, so the pure DarkDark shade never shows inside the
            ' element.
            Dim StartPos As New System.Windows.Point(0.5, -0.1)
            Dim EndPos As New System.Windows.Point(0.5, 1.25)
            Return New LinearGradientBrush(gsc, StartPos, EndPos)
        End Function

        ''' <summary>
        ''' Returns the brush as it arrives; no tag is recovered.
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return value
        End Function
    End Class
End Namespace
