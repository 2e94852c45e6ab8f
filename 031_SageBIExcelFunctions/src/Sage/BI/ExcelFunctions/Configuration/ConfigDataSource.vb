Imports System.Xml.Serialization

Namespace Sage.BI.ExcelFunctions.Configuration

    ''' <summary>
    ''' Type records whether Query or DataTable supplies the data, and each of those is serialized
    ''' as its own child element.
    ''' </summary>
    Public Class ConfigDataSource

        <XmlAttribute("name")> _
        Public Property Name As String

        <XmlAttribute("type")> _
        Public Property Type As ConfigDataSourceType

        <XmlElement("query")> _
        Public Property Query As ConfigQuery

        <XmlElement("datatable")> _
        Public Property DataTable As ConfigDataTable

        ''' <summary>
        ''' XmlSerializer writes these members by name, as "query" or "datatable". Because numbering
        ''' starts at 1, an absent type attribute leaves Type at 0, which has no name.
        ''' </summary>
        Public Enum ConfigDataSourceType
            query = 1
            datatable = 2
        End Enum


    End Class

End Namespace
