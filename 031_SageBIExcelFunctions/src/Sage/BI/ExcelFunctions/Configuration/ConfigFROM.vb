Imports System.Xml.Serialization

Namespace Sage.BI.ExcelFunctions.Configuration

    ''' <summary>
    ''' Carries the source table name, taken from the table attribute of the from element.
    ''' </summary>
    Public Class ConfigFROM

        <XmlAttribute("table")> _
        Public Property TableName As String

    End Class
End Namespace
