Imports System.Xml.Serialization

''' <summary>
''' Holds an inline table read by XmlSerializer, with column definitions wrapped in a columns
''' element and data rows wrapped in a rows element.
''' </summary>
Public Class ConfigDataTable

    <XmlArrayItem("column"), XmlArray("columns")> _
    Public Property Columns As ConfigDataTableColumn()

    <XmlArray("rows"), XmlArrayItem("row")> _
    Public Property Rows As ConfigDataTableRow()

End Class

Public Class ConfigDataTableColumn

    <XmlAttribute("name")> _
    Public Property Name As String

    <XmlAttribute("displayname")> _
    Public Property DisplayName As String

End Class

''' <summary>
''' A value carries no column name, so it is matched to a column only by its position in
''' ConfigDataTable.Columns.
''' </summary>
Public Class ConfigDataTableRow

    ' Make sure the list of values is in the same order as the columns
    <XmlArrayItem("value"), XmlArray("values")> _
    Public Property Values As ConfigDataTableColumnValue()

End Class

Public Class ConfigDataTableColumnValue

    ''' <summary>
    ''' XmlText makes the value the element's text content, so &lt;value&gt;42&lt;/value&gt; yields
    ''' "42".
    ''' </summary>
    <XmlText(GetType(String))> _
    Public Property Value As String

End Class
