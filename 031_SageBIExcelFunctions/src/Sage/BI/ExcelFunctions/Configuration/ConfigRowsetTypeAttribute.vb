' Maps a rowsettypeattribute XML element, pairing an attribute name with its display name.
Imports System.Xml.Serialization

Namespace Sage.BI.ExcelFunctions.Configuration
Public Class ConfigRowsetTypeAttribute
    <XmlAttribute("attributename")> Public Property AttributeName As String
    <XmlAttribute("displayname")> Public Property DisplayName As String
End Class
End Namespace
