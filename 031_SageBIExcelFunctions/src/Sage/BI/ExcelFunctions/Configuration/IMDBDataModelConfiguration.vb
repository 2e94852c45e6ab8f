Imports System.Xml.Serialization

Namespace Sage.BI.ExcelFunctions.Configuration
''' <summary>
''' Represents the structure of the IMDB XML section in the RDA Configuration XML file
''' </summary>
Public Class IMDBDataModelConfiguration

    ''' <summary>
    ''' An absent wrapper element leaves its array Nothing, so callers must check before iterating.
    ''' </summary>
    <XmlArrayItem("dimensiontable"), XmlArray("dimensiontables")> Public Property DimensionTables As ConfigDimensionTable()

    <XmlArrayItem("measuretable"), XmlArray("measuretables")> Public Property MeasureTables As ConfigMeasureTable()

End Class
End Namespace
