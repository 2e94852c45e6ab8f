Imports System.IO
Imports DocumentFormat.OpenXml.Packaging

''' <summary>
''' One workbook file, opened for writing through the Open XML SDK. The workbook part, the shared
''' strings and the styles are held as XDocuments; Save writes them and the sheets back.
''' </summary>
Public Class Workbook
    Private Const relSchema As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"

    Private mobjOXMLDoc As SpreadsheetDocument
    Private mxdocWB As XDocument
    Private mxdocSharedStrings As XDocument
    Private mxdocStyles As XDocument
    Private mintDateNumFmtId As Integer = -1
    Private mobjSheets As New Dictionary(Of String, Worksheet)
    Private mobjNames As Names
    Private mobjProps As BuiltinDocumentProperties

    Public Sub New(ByVal fileName As String)
        mobjOXMLDoc = SpreadsheetDocument.Open(fileName, True)
        mxdocWB = LoadPart(mobjOXMLDoc.WorkbookPart)
        For Each sheetElement In mxdocWB.Descendants(XName.Get("sheet", worksheetSchema))
            mobjSheets.Add(sheetElement.@name, New Worksheet(Me, sheetElement.Attribute(XName.Get("id", relSchema)).Value, sheetElement.@name))
        Next
    End Sub

    Private Shared Function LoadPart(ByVal part As OpenXmlPart) As XDocument
        Using s As Stream = part.GetStream()
            Return XDocument.Load(s)
        End Using
    End Function

    Private Shared Sub SavePart(ByVal xdoc As XDocument, ByVal part As OpenXmlPart)
        Using s As Stream = part.GetStream(FileMode.Create, FileAccess.Write)
            xdoc.Save(s)
        End Using
    End Sub

    Public ReadOnly Property OXMLDocument As SpreadsheetDocument
        Get
            Return mobjOXMLDoc
        End Get
    End Property

    Public ReadOnly Property WBXDocument As XDocument
        Get
            Return mxdocWB
        End Get
    End Property

    ''' <summary>
    ''' The shared string table; an empty one when the file has none.
    ''' </summary>
    Public ReadOnly Property SharedStringXDocument As XDocument
        Get
            If mxdocSharedStrings Is Nothing Then
                Dim part = mobjOXMLDoc.WorkbookPart.SharedStringTablePart
                mxdocSharedStrings = If(part Is Nothing, New XDocument(New XElement(XName.Get("sst", sharedStringSchema))), LoadPart(part))
            End If
            Return mxdocSharedStrings
        End Get
    End Property

    ''' <summary>
    ''' Index of the first cell format (cellXfs) with a built-in date or time number format (14 to
    ''' 22). When there is none, one with format 14 is added to the styles and its index returned.
    ''' </summary>
    Public ReadOnly Property DateNumFmtId As Integer
        Get
            If mintDateNumFmtId = -1 Then
                If mxdocStyles Is Nothing Then mxdocStyles = LoadPart(mobjOXMLDoc.WorkbookPart.WorkbookStylesPart)
                Dim cellXfs As XElement = mxdocStyles.Root.Element(XName.Get("cellXfs", worksheetSchema))
                Dim xfs As List(Of XElement) = cellXfs.Elements(XName.Get("xf", worksheetSchema)).ToList
                mintDateNumFmtId = xfs.FindIndex(Function(xf) CInt(xf.@numFmtId) >= 14 AndAlso CInt(xf.@numFmtId) <= 22)
                If mintDateNumFmtId = -1 Then
                    cellXfs.Add(New XElement(XName.Get("xf", worksheetSchema), New XAttribute("numFmtId", 14), New XAttribute("fontId", 0),
                                             New XAttribute("fillId", 0), New XAttribute("borderId", 0), New XAttribute("xfId", 0),
                                             New XAttribute("applyNumberFormat", 1)))
                    cellXfs.SetAttributeValue("count", xfs.Count + 1)
                    mintDateNumFmtId = xfs.Count
                End If
            End If
            Return mintDateNumFmtId
        End Get
    End Property

    ''' <summary>
    ''' The sheets by name.
    ''' </summary>
    Public ReadOnly Property Sheets As Dictionary(Of String, Worksheet)
        Get
            Return mobjSheets
        End Get
    End Property

    Public ReadOnly Property Names As Names
        Get
            If mobjNames Is Nothing Then mobjNames = New Names(Me)
            Return mobjNames
        End Get
    End Property

    Public ReadOnly Property BuiltinDocumentProperties As BuiltinDocumentProperties
        Get
            If mobjProps Is Nothing Then mobjProps = New BuiltinDocumentProperties(mobjOXMLDoc)
            Return mobjProps
        End Get
    End Property

    Private Function GetSheetElement(ByVal sheetName As String) As XElement
        Return mxdocWB.Descendants(XName.Get("sheet", worksheetSchema)).First(Function(x) x.@name = sheetName)
    End Function

    ''' <summary>
    ''' A sheet is visible unless its state is hidden or veryHidden.
    ''' </summary>
    Public Function GetWorksheetVisibility(ByVal sheetName As String) As Boolean
        Dim state As String = GetSheetElement(sheetName).@state
        Return state Is Nothing OrElse state = "visible"
    End Function

    Public Sub SetWorksheetVisibility(ByVal sheetName As String, ByVal visible As Boolean)
        GetSheetElement(sheetName).SetAttributeValue("state", If(visible, Nothing, "hidden"))
    End Sub

    ''' <summary>
    ''' Writes the sheets, the workbook part, changed styles and the document properties back into
    ''' the package and saves it.
    ''' </summary>
    Public Sub Save()
        For Each ws In mobjSheets.Values
            ws.Save()
        Next
        SavePart(mxdocWB, mobjOXMLDoc.WorkbookPart)
        If mxdocStyles IsNot Nothing Then SavePart(mxdocStyles, mobjOXMLDoc.WorkbookPart.WorkbookStylesPart)
        If mobjProps IsNot Nothing Then
            mobjProps.Save()
            ' The package keeps its own copy of the core properties and writes it over that part when
            ' it is saved (Mono's packaging does so every time), so the copy gets the same values.
            Dim getValue = Function(localName As String) mobjProps.XDoc.Root.Elements.FirstOrDefault(Function(e) e.Name.LocalName = localName)?.Value
            mobjOXMLDoc.PackageProperties.Title = getValue("title")
            mobjOXMLDoc.PackageProperties.Creator = getValue("creator")
            mobjOXMLDoc.PackageProperties.Description = getValue("description")
        End If
        mobjOXMLDoc.Save()
    End Sub

    Public Sub Close()
        mobjOXMLDoc.Close()
    End Sub

End Class
