' Appends the ConverterParameter to the bound value, both read through CStr; for example, value
' "12" with parameter "%" gives "12%".
Imports System.Windows.Data

Namespace Evdavia.ValueConverters

    Public Class cConcatTextParam
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Dim Result As String = CStr(value) & CStr(parameter)
            Return Result
        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            ' Going back, the text is not split again; an empty string is returned for any input.
            Return ""
        End Function
    End Class

End Namespace
