' Reads and writes the title, author and comments of a spreadsheet package through an XDocument
' loaded from its core properties part at construction. Item returns a BuiltinDocumentProperty
' wired to this object through the WithEvents field. Reading its Value raises ValueGet, which is
' answered by finding the element and pushing its text back with SetReadValue. Setting it raises
' ValueSet, which is answered by updating or creating the element. Edits stay in memory until Save
' rewrites the part.
Imports System.Xml.Linq

Public Class BuiltinDocumentProperties
    Inherits Object

    Private mobjOXMLDoc As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument
    Private mxdocCore As XDocument
    ''' <summary>
    ''' Only the most recently returned property is handled, since assigning this field moves the
    ''' event hookup to the new object.
    ''' </summary>
    Private WithEvents mobjDocCurrProp As BuiltinDocumentProperty

    Friend Sub New(ByVal OXMLDoc As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument)
        mobjOXMLDoc = OXMLDoc
        Using coreReader As New System.IO.StreamReader(mobjOXMLDoc.CoreFilePropertiesPart.GetStream)
            mxdocCore = XDocument.Load(coreReader)
        End Using
    End Sub

    Friend ReadOnly Property XDoc() As XDocument
        Get
            Return mxdocCore
        End Get
    End Property

    Private Function GetBuiltInPropTagName(ByVal propertyName As String) As String
        Dim elementTagName As String
        Dim propertyNameLower As String = propertyName
        elementTagName = ""
        propertyNameLower = LCase(propertyNameLower)
        ' Matching is case-insensitive, so "Title" and "TITLE" map alike; any other name throws.
        Select Case propertyNameLower
            Case "title"
                elementTagName = "dc:title"
            Case "author"
                elementTagName = "dc:creator"
            Case "comments" 'also known as 'Description'
                elementTagName = "dc:description"
            Case Else
                Throw New Exception("Unknown BuiltinDocumentProperty " & propertyNameLower)
        End Select
        Return elementTagName
    End Function

    Public Default ReadOnly Property Item(ByVal Index As Object) As BuiltinDocumentProperty
        Get
            mobjDocCurrProp = New BuiltinDocumentProperty(GetBuiltInPropTagName(Index))
            Return mobjDocCurrProp
        End Get
    End Property

    Private Sub mobjDocCurrProp_ValueGet(ByVal elementTagName As String) Handles mobjDocCurrProp.ValueGet
        Dim localElementName As String
        ' Drops the prefix, so "dc:creator" becomes "creator"; the element is then matched by
        ' local name only, in any namespace.
        localElementName = Mid(elementTagName, InStr(elementTagName, ":") + 1)
        Dim foundElement As XElement
        foundElement = XDoc.Descendants.Where(Function(x) x.Name.LocalName = localElementName).FirstOrDefault
        mobjDocCurrProp.SetReadValue(foundElement.Value)
    End Sub

    Private Sub mobjDocCurrProp_ValueSet(ByVal elementTagName As String, ByVal value As String) Handles mobjDocCurrProp.ValueSet
        Dim localElementName As String
        localElementName = Mid(elementTagName, InStr(elementTagName, ":") + 1)
        Dim foundElement As XElement
        foundElement = XDoc.Root.Descendants.Where(Function(x) x.Name.LocalName = localElementName).FirstOrDefault
        If foundElement Is Nothing Then
            ' The prefix, such as "dc", is resolved against namespaces declared on the root, and
            ' the new element is appended at the root's end.
            foundElement = New XElement(XDoc.Root.GetNamespaceOfPrefix(Left(elementTagName, InStr(elementTagName, ":") - 1)).GetName(localElementName))
            XDoc.Root.Add(foundElement)
        End If
        foundElement.Value = value
        mobjDocCurrProp.SetReadValue(foundElement.Value)
    End Sub

    Friend Sub Save()
        ' FileMode.Create truncates the part first, so shorter XML leaves no old bytes behind.
        Using coreWriter As New System.IO.StreamWriter(mobjOXMLDoc.CoreFilePropertiesPart.GetStream(IO.FileMode.Create, IO.FileAccess.Write))
            XDoc.Save(coreWriter)
        End Using
    End Sub

End Class
