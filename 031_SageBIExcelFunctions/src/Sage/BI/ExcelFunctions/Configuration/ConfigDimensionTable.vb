Imports System.Xml.Serialization

Namespace Sage.BI.ExcelFunctions.Configuration

    ''' <summary>
    ''' Maps a named dimension column to a data source column. An absent iscrosstabpivot attribute
    ''' leaves IsCrossTabPivot False, and a present one must hold XML boolean text such as "true" or
    ''' "0".
    ''' </summary>
    Public Class ConfigDimensionColumn

        <XmlAttribute("name")> _
        Public Property Name As String

        <XmlAttribute("datasourcecolumn")> _
        Public Property DataSourceColumn As String

        <XmlAttribute("iscrosstabpivot")> _
        Public Property IsCrossTabPivot As Boolean

        <XmlAttribute("datatype")> _
        Public Property DataType As String

    End Class

    ''' <summary>
    ''' Points to its data source only through the DataSourceName string. Its columns are serialized
    ''' as column elements inside a columns element.
    ''' </summary>
    Public Class ConfigDimensionTable

        <XmlAttribute("name")> _
        Public Property Name As String

        <XmlAttribute("datasourcename")> _
        Public Property DataSourceName As String

        <XmlArrayItem("column"), XmlArray("columns")> _
        Public Property DimensionColumns As ConfigDimensionColumn()

    End Class

End Namespace
