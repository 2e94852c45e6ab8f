Imports System.Xml.Serialization


Namespace Sage.BI.ExcelFunctions.Configuration
Public Class ConfigSELECT

    ''' <summary>
    ''' These are kept as raw strings, so the serializer accepts any text here; parsing and
    ''' validation fall to the code that reads them.
    ''' </summary>
    <XmlAttribute("distinct")> _
    Public Property DISTINCT As String

    <XmlAttribute("top")> _
    Public Property TOPN As String

End Class


''' <summary>
''' Represents the structure of an sql select column in the Configuration XML file
''' </summary>
Public Class ConfigSELECTColumn

    <XmlAttribute("name")> _
    Public Property Name As String

    <XmlAttribute("aggregate")> _
    Public Property Aggregate As String

    <XmlAttribute("as")> _
    Public Property AliasName As String

End Class

''' <summary>
''' Represents the structure of a where clause condition in the configuration xml
''' </summary>
Public Class ConfigSELECTWHERECONDITION

    ''' <summary>
    ''' A missing attribute leaves its property Nothing rather than an empty string.
    ''' </summary>
    <XmlAttribute("onlyifisnotempty")> _
    Public Property OnlyIfISNOTEMPTY As String
    <XmlAttribute("column")> _
    Public Property ColumnName As String
    <XmlAttribute("comparator")> _
    Public Property Comparator As String
    <XmlAttribute("value")> _
    Public Property Value As String

End Class

End Namespace
