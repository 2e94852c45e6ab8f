Imports System.Xml.Serialization

Namespace Sage.BI.ExcelFunctions.Configuration

    ''' <summary>
    ''' Describes a parameter by name and display name, along with its lookup text, default display
    ''' value and two Boolean flags.
    ''' </summary>
    Public Class ConfigParameter

        <XmlAttribute("name")> _
        Public Property Name As String

        <XmlAttribute("displayname")> _
        Public Property DisplayName As String

        ''' <summary>
        ''' The lookup attribute is stored as raw text in LookupDefinition.
        ''' </summary>
        <XmlAttribute("lookup")> _
        Public Property LookupDefinition As String

        <XmlAttribute("defaultdisplayvalue")> _
        Public Property DefaultDisplayValue As String

        ''' <summary>
        ''' The False initializer matches the Boolean default, so an absent mandatory attribute
        ''' leaves Mandatory False either way.
        ''' </summary>
        <XmlAttribute("mandatory")> _
        Public Property Mandatory As Boolean = False

        <XmlAttribute("iscompany")> _
        Public Property IsCompany As Boolean

    End Class

End Namespace
