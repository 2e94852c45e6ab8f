' Shows only the first character of the bound value, which is read through CStr.
Imports System
Imports System.Text
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows


Namespace Evdavia.ValueConverters

    Public Class cFirstLetter

        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Left returns an empty string for empty or null text, and "Revenue" gives "R".
            Return Left(CStr(value), 1)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return value
        End Function
    End Class
End Namespace
