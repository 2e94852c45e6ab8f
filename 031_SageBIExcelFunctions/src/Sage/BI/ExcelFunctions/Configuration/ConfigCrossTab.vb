Imports System.Xml.Serialization

Namespace Sage.BI.ExcelFunctions.Configuration

    ''' <summary>
    ''' A named crosstab whose columns are serialized as column elements inside a columns element.
    ''' </summary>
    Public Class ConfigCrossTab

        <XmlAttribute("name")> _
        Public Property Name As String

        <XmlArrayItem("column"), XmlArray("columns")> _
        Public Property Columns As ConfigCrossTabColumn()

    End Class

    ''' <summary>
    ''' Links one data source column to a pivot value, and both are kept as plain attribute text.
    ''' </summary>
    Public Class ConfigCrossTabColumn

        <XmlAttribute("datasourcecolumn")> _
        Public Property DataSourceColumn As String

        <XmlAttribute("pivotvalue")> _
        Public Property PivotValue As String

    End Class

End Namespace
