Imports System.Xml.Serialization

Namespace Sage.BI.ExcelFunctions.Configuration


    ''' <summary>
    ''' Pairs a name with an Excel formula string, and both are read as raw attribute text without
    ''' any parsing.
    ''' </summary>
    Public Class ConfigFunctionListItem

        <XmlAttribute("name")> _
        Public Property Name As String

        <XmlAttribute("excelformula")> _
        Public Property ExcelFormula As String

    End Class
End Namespace
