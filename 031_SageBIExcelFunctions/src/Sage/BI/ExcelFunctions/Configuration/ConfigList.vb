Imports System.Xml.Serialization

Namespace Sage.BI.ExcelFunctions.Configuration

    ''' <summary>
    ''' A named list that carries its own query element, using the same ConfigQuery shape as a data
    ''' source.
    ''' </summary>
    Public Class ConfigList

        <XmlAttribute("name")> _
        Public Property Name As String

        <XmlElement("query")> _
        Public Property Query As ConfigQuery

    End Class

End Namespace
