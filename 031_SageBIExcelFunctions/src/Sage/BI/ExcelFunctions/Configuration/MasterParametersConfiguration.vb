' Maps the masterparameters section, deserializing its parameters and datasources wrapper elements
' into arrays of parameter and datasource items.
Imports System.Xml.Serialization

Namespace Sage.BI.ExcelFunctions.Configuration
Public Class MasterParametersConfiguration
    <XmlArray("parameters"), XmlArrayItem("parameter")> _
    Public Property Parameters As Configuration.ConfigParameter()
    <XmlArrayItem("datasource"), XmlArray("datasources")> _
    Public Property DataSources As Configuration.ConfigDataSource()
End Class

End Namespace
