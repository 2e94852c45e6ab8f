' Deserializes the whole configuration XML, rooted at a configuration element, into an object tree
' through XmlSerializer. LoadFromFile reads the file as text and hands it to LoadFromString, which
' builds a serializer for RDAConfiguration and deserializes in one pass. Each child section is
' typed by the class it maps to. The reportingtrees and layoutgenerator sections fall back to
' defaults when absent, so callers can read them without null checks.
Imports System.Xml.Serialization
Imports System.IO

Namespace Sage.BI.ExcelFunctions.Configuration
''' <summary>
''' Represents the structure of the RDA Configuration XML file
''' </summary>
<XmlRoot("configuration")> Public Class RDAConfiguration

    <XmlElement("datamodel")> Public Property DataModel As Configuration.IMDBDataModelConfiguration

    <XmlElement("reportingdomainmodel")> Public Property ReportingDomainModel As ReportingDomainConfig
    <XmlArrayItem("list"), XmlArray("lists")> Public Property Lists As Configuration.ConfigList()

    <XmlArray("functionlist"), XmlArrayItem("functionlistitem")> Public Property FunctionListItems As ConfigFunctionListItem()

    <XmlElement("masterparameters")> Public Property MasterParameters As Configuration.MasterParametersConfiguration

    <XmlElement("reportingtrees")> Public Property ReportingTrees As ReportingTreeConfig
        Get
            ' When no reportingtrees element was read, or Nothing was assigned, a segmented tree
            ' config is created and kept, so this getter never returns Nothing.
            If _ReportingTreeConfig Is Nothing Then
                _ReportingTreeConfig = New ReportingTreeConfig With {.Type = ReportingTreeConfig.ReportingTreeType.segmented}
            End If
            Return _ReportingTreeConfig
        End Get
        Set(ByVal value As ReportingTreeConfig)
            _ReportingTreeConfig = value
        End Set
    End Property
    Private _ReportingTreeConfig As ReportingTreeConfig

    <XmlElement("layoutgenerator")> Public Property LayoutGenerator As LayoutGeneratorConfig
        Get
            ' A missing layoutgenerator element yields SupportShowDetail True, whereas a present
            ' element without the supportshowdetail attribute deserializes to False.
            If _LayoutGeneratorConfig Is Nothing Then
                _LayoutGeneratorConfig = New LayoutGeneratorConfig With {.SupportShowDetail = True}
            End If
            Return _LayoutGeneratorConfig
        End Get
        Set(ByVal value As LayoutGeneratorConfig)
            _LayoutGeneratorConfig = value
        End Set
    End Property
    Private _LayoutGeneratorConfig As LayoutGeneratorConfig

    <XmlArrayItem("rowsettypeattribute"), XmlArray("rowsettypeattributes")> Public Property RowSetTypeAttributes As Configuration.ConfigRowsetTypeAttribute()


    Public Shared Function LoadFromFile(fullXMLFilePath As String) As Configuration.RDAConfiguration
        ' File.ReadAllText loads the entire file into memory, and any I/O exception it raises
        ' propagates to the caller.
        Return LoadFromString(File.ReadAllText(fullXMLFilePath))
    End Function


    Public Shared Function LoadFromString(xml As String) As Configuration.RDAConfiguration
        Dim xmlReader As StringReader
        Dim serializer As XmlSerializer
        Dim result As RDAConfiguration = Nothing

        xmlReader = New StringReader(xml)
        serializer = New XmlSerializer(GetType(RDAConfiguration))
        ' Deserialize throws InvalidOperationException if the XML is malformed or its root element
        ' is not configuration.
        result = CType(serializer.Deserialize(xmlReader), Configuration.RDAConfiguration)

        Return result
    End Function

End Class
End Namespace

Public Class LayoutGeneratorConfig

    ''' <summary>
    ''' toggles whether to show the show detail button
    ''' </summary>
    <XmlAttribute("supportshowdetail")> Public Property SupportShowDetail As Boolean

End Class

''' <summary>
''' Type of reporting Trees.
''' </summary>
Public Class ReportingTreeConfig
    <XmlAttribute("type")> Public Property Type As ReportingTreeType
    Public Enum ReportingTreeType
        ''' <summary>
        ''' Type attribute values must match these member names exactly, such as type="dimensional".
        ''' </summary>
        segmented = 1
        dimensional = 2
    End Enum
End Class
