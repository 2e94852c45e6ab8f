Imports System
Imports System.Text
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows


Namespace Evdavia.ValueConverters

    ''' <summary>
    ''' Halves the value and then subtracts the parameter. Both are read through
    ''' GetDoubleFromStringWithPointAsDecimalSymbol.
    ''' </summary>
    Public Class cDoubleHalfedMinusParam
        Implements IValueConverter

        ''' <summary>
        ''' Runs when the binding moves a value to the target; the culture and targetType arguments
        ''' are unused, so parsing always follows GetDoubleFromStringWithPointAsDecimalSymbol.
        ''' </summary>
        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' e.g. value 100 and parameter "10" give 100 / 2 - 10 = 40.
            Dim d As Double = (GetDoubleFromStringWithPointAsDecimalSymbol(value) / 2) - GetDoubleFromStringWithPointAsDecimalSymbol(parameter)
            ' The result is a boxed Double whatever targetType asks for.
            Return d
        End Function

        ''' <summary>
        ''' Runs when the target writes back; the round trip restores the source only if the same
        ''' parameter is bound in both directions.
        ''' </summary>
        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Undoes Convert: (40 + 10) * 2 = 100.
            Dim d As Double = (GetDoubleFromStringWithPointAsDecimalSymbol(value) + GetDoubleFromStringWithPointAsDecimalSymbol(parameter)) * 2
            ' A boxed Double is returned here too.
            Return d
        End Function

    End Class
End Namespace
