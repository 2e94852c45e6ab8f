' Subtracts the ConverterParameter from the bound value, reading both through
' GetDoubleFromStringWithPointAsDecimalSymbol; the culture argument is not used.
Imports System
Imports System.Text
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows


Namespace Evdavia.ValueConverters
    Public Class cDoubleMinusParam
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim d As Double = GetDoubleFromStringWithPointAsDecimalSymbol(value) - GetDoubleFromStringWithPointAsDecimalSymbol(parameter)
            Return d
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Adds the parameter back, so the two directions undo each other: value 100 with
            ' parameter 20 shows 80, and 80 entered in the target sends 100 back to the source.
            Dim d As Double = GetDoubleFromStringWithPointAsDecimalSymbol(value) + GetDoubleFromStringWithPointAsDecimalSymbol(parameter)
            Return d
        End Function

    End Class
End Namespace
