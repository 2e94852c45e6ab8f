Imports System.Xml.Serialization

''' <summary>
''' A cell style as text: Font and Border hold "key:value;" entries (e.g. "Name:Arial;Size:10",
''' "TOPWEIGHT:THICK"), Color (of the text) and BackColor are "#RRGGBB".
''' </summary>
Public Class StyleInfo
    <XmlAttribute("font")>
    Public Property Font As String
    <XmlAttribute("color")>
    Public Property Color As String
    <XmlAttribute("backcolor")>
    Public Property BackColor As String
    <XmlAttribute("border")>
    Public Property Border As String
    <XmlAttribute("halign")>
    Public Property HAlign As String
    <XmlAttribute("valign")>
    Public Property VAlign As String
    <XmlAttribute("width")>
    Public Property Width As String
    <XmlAttribute("format")>
    Public Property Format As String
End Class
