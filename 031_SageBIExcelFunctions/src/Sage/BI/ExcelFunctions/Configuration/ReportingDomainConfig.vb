' Maps the reportingdomainmodel section: a named domain holds dataobjects, each with setproperties
' entries and an optional loadquery element read as a ConfigQuery.
Namespace Sage.BI.ExcelFunctions.Configuration
Public Class ReportingDomainConfig
    <Xml.Serialization.XmlAttribute("name")> Public Property Name As String
    ''' <summary>
    ''' DomainObjects stays Nothing when the dataobjects wrapper element is absent.
    ''' </summary>
    <Xml.Serialization.XmlArray("dataobjects"), Xml.Serialization.XmlArrayItem("dataobject")> Public Property DomainObjects As ReportingDomainObjectConfig()
End Class

Public Class ReportingDomainObjectConfig
    <Xml.Serialization.XmlAttribute("name")> Public Property Name As String
    <Xml.Serialization.XmlArray("setproperties"), Xml.Serialization.XmlArrayItem("property")> Public Property Properties As ReportingDomainObjectProperty()
    <Xml.Serialization.XmlElement("loadquery")> Public Property LoadQuery As Configuration.ConfigQuery
End Class


''' <summary>
''' Each property entry pairs a name attribute with a datasourcename attribute.
''' </summary>
Public Class ReportingDomainObjectProperty
    <Xml.Serialization.XmlAttribute("name")> Public Property Name As String
    <Xml.Serialization.XmlAttribute("datasourcename")> Public Property DataSourceName As String
End Class
End Namespace
