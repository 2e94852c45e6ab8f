' Picks a black or white text brush from the same string tags the background converters use.
' GetBrushFromTag sets a flag for each tag, and the flag then chooses between Colors.Black and
' Colors.White.
Imports System
Imports System.Text
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Media

Namespace Evdavia.ValueConverters
    Public Class cForegroundFromTag
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return GetBrushFromTag(CStr(value))
        End Function

        Private Function GetBrushFromTag(ByVal Tag As String) As SolidColorBrush
            ' Black starts as False, but every branch, Case Else included, assigns it, so the
            ' starting value never decides the result.
            Dim Black As Boolean = False
            Select Case Tag
                Case "DataItem"
                    Black = True
                ' CalcItem, Orange, Green, Red and Purple get white text. IsEvo is not read here,
                ' so CalcItem stays white even when the background converters change its colour.
                Case "CalcItem"
                    Black = False
                Case "LYellow"
                    Black = True
                Case "LBlue"
                    Black = True
                Case "Orange"
                    Black = False
                Case "Green"
                    Black = False
                Case "Red"
                    Black = False
                Case "Purple"
                    Black = False
                Case "Yellow"
                    Black = True
                Case "Turq"
                    Black = True
                ' Null, empty or unknown tags get black text.
                Case Else
                    Black = True
            End Select
            If Black Then
                Return New SolidColorBrush(Colors.Black)
            Else
                Return New SolidColorBrush(Colors.White)
            End If
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return value
        End Function
    End Class
End Namespace
