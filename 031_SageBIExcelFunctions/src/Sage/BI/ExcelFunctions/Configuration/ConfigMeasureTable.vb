Imports System.Xml.Serialization

Namespace Sage.BI.ExcelFunctions.Configuration

    ''' <summary>
    ''' CrossTabName is taken from the crosstab attribute as plain text. DataType is likewise kept
    ''' as a string rather than a typed value.
    ''' </summary>
    Public Class ConfigMeasureColumn

        <XmlAttribute("name")> _
        Public Property Name As String

        <XmlAttribute("datasourcecolumn")> _
        Public Property DataSourceColumn As String

        <XmlAttribute("crosstab")> _
        Public Property CrossTabName As String

        <XmlAttribute("datatype")> _
        Public Property DataType As String

    End Class

    ''' <summary>
    ''' Reuses ConfigDimensionColumn for its dimension columns. Dimension and measure columns share
    ''' the item name column but sit under different wrapper elements, dimensioncolumns and
    ''' measurecolumns.
    ''' </summary>
    Public Class ConfigMeasureTable

        <XmlAttribute("name")> _
        Public Property Name As String

        <XmlAttribute("datasourcename")> _
        Public Property DataSourceName As String

        <XmlArrayItem("column"), XmlArray("dimensioncolumns")> _
        Public Property DimensionColumns As ConfigDimensionColumn()

        <XmlArray("measurecolumns"), XmlArrayItem("column")> _
        Public Property MeasureColumns As ConfigMeasureColumn()

        ''' <summary>
        ''' Crosstabs defined for this table are serialized as crosstab elements inside a
        ''' datasourcecrosstabs element.
        ''' </summary>
        <XmlArrayItem("crosstab"), XmlArray("datasourcecrosstabs")> _
        Public Property DataSourceCrossTabs As ConfigCrossTab()

        ''' <summary>
        ''' Leaving out the dontignorezerorowsonload attribute leaves this property False.
        ''' </summary>
        <XmlAttribute("dontignorezerorowsonload")> _
        Public Property DontIgnoreZeroRowsOnLoad As Boolean

    End Class

End Namespace
