Imports System.Xml.Serialization

Namespace Sage.BI.ExcelFunctions.Configuration

    ''' <summary>
    ''' XmlRoot lets a query be serialized on its own as a query element. When a query is nested,
    ''' its container names the element itself.
    ''' </summary>
    <XmlRoot("query")> _
    Public Class ConfigQuery

        <XmlElement("select")> _
        Public Property SELECTCONFIG As ConfigSELECT

        <XmlArrayItem("column"), XmlArray("columns")> _
        Public Property SELECTColumns As ConfigSELECTColumn()

        <XmlElement("from")> _
        Public Property FROM As ConfigFROM

        ''' <summary>
        ''' A missing where element leaves WHEREConditions as Nothing, while an empty one gives a
        ''' zero-length array.
        ''' </summary>
        <XmlArray("where"), XmlArrayItem("condition")> _
        Public Property WHEREConditions As ConfigSELECTWHERECONDITION()


    End Class

End Namespace
