' Multiplies the bound value by the ConverterParameter, both read through
' GetDoubleFromStringWithPointAsDecimalSymbol, and returns the product as a Double; for example,
' value 2.5 with parameter 4 gives 10.
Imports System
Imports System.Text
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows


Namespace Evdavia.ValueConverters
    Public Class cDoubleMultiply
        Implements IValueConverter

        Private Const MaximumLength As Integer = 9

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim d As Double = GetDoubleFromStringWithPointAsDecimalSymbol(value) * GetDoubleFromStringWithPointAsDecimalSymbol(parameter)
            Return d
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Returns the Integer 0, whatever it receives.
            Return 0
        End Function

    End Class
End Namespace
