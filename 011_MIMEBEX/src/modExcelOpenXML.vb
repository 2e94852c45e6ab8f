' Helpers over a spreadsheet package's XML: maintaining defined names in the workbook XML, loading
' a worksheet's XML by relationship id or by a sheet attribute, and converting between column
' letters and numbers. The worksheet loaders read through the module-level gMainWorkbook, so it
' must be assigned before they are called. SetNamedRange instead edits the WBXDocument of the
' Workbook it is given, in memory. The column conversions feed GetCellId, which builds addresses
' such as "C7".
Imports DocumentFormat.OpenXml.Packaging
Imports System.Xml.Linq
Imports System.Xml

Module modExcelOpenXML
    Public Const worksheetSchema As String = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
    Public Const sharedStringSchema As String = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"

    ''' <summary>
    ''' Workbook that every worksheet loader reads from; nothing in this module assigns it, so
    ''' callers must set it first.
    ''' </summary>
    Public gMainWorkbook As Workbook

    ''' <summary>
    ''' Updates the text of an existing defined name or inserts a new one. With a sheet given, the
    ''' name is scoped by localSheetId, the zero-based sheet position computed as Index - 1.
    ''' ForceAdd skips the update and always inserts, which can leave two entries with the same
    ''' name.
    ''' </summary>
    Public Sub SetNamedRange(ByVal wb As Workbook, ByVal name As String, ByVal value As String, Optional ByVal sheet As String = "", Optional ByVal Hidden As Boolean = False, Optional ByVal ForceAdd As Boolean = False)
        Const ns As String = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim Schema As XNamespace = XNamespace.Get(ns)
        Dim xnDefinedNames As XName = Schema.GetName("definedNames")
        Dim xnXmlns As XName = XNamespace.Get("").GetName("xmlns")
        Dim xnWorksheet As XName = Schema.GetName("workbook")
        Dim xnDefinedName As XName = Schema.GetName("definedName")
        Dim xnName As XName = XNamespace.Get("").GetName("name")
        Dim xnLocalSheetId As XName = XNamespace.Get("").GetName("localSheetId")
        Dim xnHidden As XName = XNamespace.Get("").GetName("hidden")
        Dim definedNamesElement As XElement

        ' When the workbook has no definedNames element, one is created and placed after the
        ' sheets (and any functionGroups or externalReferences), where the schema orders it.
        definedNamesElement = wb.WBXDocument.Descendants(xnDefinedNames).Select(Function(node) node).FirstOrDefault
        If definedNamesElement Is Nothing Then
            Dim newDefinedNamesElement = New XElement(xnDefinedNames, New XAttribute(xnXmlns, Schema), "")
            definedNamesElement = newDefinedNamesElement
            Dim workbookElement As XElement = wb.WBXDocument.Descendants(xnWorksheet).Select(Function(node) node).FirstOrDefault

            ' Places the new element after the last of sheets, functionGroups or
            ' externalReferences; if none of those exists, Last throws.
            workbookElement.Elements.Last(Function(e) {"sheets", "functionGroups", "externalReferences"}.Contains(e.Name.LocalName)).AddAfterSelf(definedNamesElement)
        End If

        Dim definedNameElement As XElement

        If sheet = "" Then
            ' Without a sheet, the first definedName with this name is taken whether or not it
            ' carries a localSheetId.
            definedNameElement = wb.WBXDocument.Descendants(xnDefinedName).Where(Function(x) x.@name = name).FirstOrDefault
        Else

            ' The attribute string is compared with an integer, so a sheet whose Index is 3
            ' matches localSheetId "2".
            definedNameElement = wb.WBXDocument.Descendants(xnDefinedName).Where(Function(x) x.@name = name _
                                                                               And x.@localSheetId = wb.Sheets(sheet).Index - 1).FirstOrDefault
        End If

        ' On this update path only the reference text changes; existing attributes stay, and the
        ' Hidden argument is not applied.
        If definedNameElement Is Nothing = False And ForceAdd = False Then
            definedNameElement.Value = value
            Return
        End If

        Dim newDefinedNameElement As XElement
        If sheet = "" Then
            newDefinedNameElement = New XElement(xnDefinedName, New XAttribute(xnName, name), New XAttribute(xnXmlns, Schema), value)
        Else
            newDefinedNameElement = New XElement(xnDefinedName,
                                                 New XAttribute(xnName, name),
                                                 New XAttribute(xnLocalSheetId, wb.Sheets(sheet).Index - 1),
                                                 New XAttribute(xnXmlns, Schema),
                                                 value)
        End If
        If Hidden = True Then
            newDefinedNameElement.SetAttributeValue(xnHidden, "1")
        End If

        ' Inserts before the first definedName, in document order, whose name compares greater
        ' than or equal to the new one; with "Alpha" and "Gamma" present, "Beta" lands before
        ' "Gamma". With no such name, the new element is appended.
        Dim newDefinedNameNode As XElement = wb.WBXDocument.Descendants(xnDefinedName).Where(Function(x) x.@name >= name).FirstOrDefault
        If newDefinedNameNode Is Nothing Then
            definedNamesElement.Add(newDefinedNameElement)
        Else
            newDefinedNameNode.AddBeforeSelf(newDefinedNameElement)
        End If

    End Sub

    ''' <summary>
    ''' The number is used only to form the relationship id, so 3 gives "rId3"; the part is picked
    ''' by id, not by sheet order. If no sheet element carries that id, sheetName is left unchanged.
    ''' </summary>
    Public Function GetWorksheetDocument(ByVal sheetNumber As Integer, ByRef sheetRelId As String, ByRef sheetName As String) As Xml.XmlDocument
        Dim sheetIDName = "rId" + CStr(sheetNumber)

        Dim xmlnsm As XmlNamespaceManager
        Dim nt As New Xml.NameTable
        xmlnsm = New XmlNamespaceManager(nt)

        xmlnsm.AddNamespace("d", worksheetSchema)

        Dim worksheetDocument As XmlDocument = Nothing
        worksheetDocument = New XmlDocument(nt)
        worksheetDocument.Load(gMainWorkbook.OXMLDocument.WorkbookPart.GetPartById(sheetIDName).GetStream)
        sheetRelId = sheetIDName

        Dim workbookDocument As XmlDocument = New XmlDocument
        workbookDocument.Load(gMainWorkbook.OXMLDocument.WorkbookPart.GetStream)

        ' Lookup here is by qualified name, so it depends on the workbook XML using no prefix on
        ' sheet and the prefix r on the id attribute.
        Dim sheetNodes As XmlNodeList = workbookDocument.GetElementsByTagName("sheet")
        For Each sheetElement As XmlElement In sheetNodes
            If sheetElement.Attributes("r:id").Value = sheetRelId Then
                sheetName = sheetElement.Attributes("name").Value
                Exit For
            End If
        Next
        Return worksheetDocument
    End Function

    ''' <summary>
    ''' Finds the sheet by its name attribute; when no sheet matches, it returns Nothing with
    ''' sheetRelId set to "".
    ''' </summary>
    Public Function GetWorksheetDocument(ByVal sheetName As String, ByRef sheetRelId As String) As Xml.XmlDocument
        Return _GetWorkSheetDocument("name", sheetName, sheetRelId)
    End Function

    ''' <summary>
    ''' Searches sheet elements by any attribute, such as "name" or "sheetId", and the first match
    ''' wins. sheetRelID is cleared up front so a failed search leaves it as "".
    ''' </summary>
    Private Function _GetWorkSheetDocument(ByVal searchByWhichSheetAttribute As String, ByVal searchAttributeValue As String, ByRef sheetRelID As String) As XmlDocument
        Dim workSheetXmlDoc As XmlDocument = Nothing
        Dim sheetReference As XmlNode = Nothing
        Dim workbookDocument As New XmlDocument
        sheetRelID = ""
        workbookDocument.Load(gMainWorkbook.OXMLDocument.WorkbookPart.GetStream)

        Dim nt As NameTable = New NameTable
        Dim xmlnsm As XmlNamespaceManager = New XmlNamespaceManager(nt)
        xmlnsm.AddNamespace("d", worksheetSchema)
        ' The namespace manager matches sheet elements in the SpreadsheetML namespace whatever
        ' prefix the file uses.
        For Each sheetNode As XmlNode In workbookDocument.SelectNodes("//d:sheet", xmlnsm)
            Dim searchAttr As XmlAttribute = sheetNode.Attributes(searchByWhichSheetAttribute)
            If searchAttr IsNot Nothing AndAlso searchAttr.Value = searchAttributeValue Then
                sheetReference = sheetNode
                Exit For
            End If
        Next
        If sheetReference Is Nothing = False Then
            ' The relationship attribute is read by its qualified name "r:id"; without it, the
            ' method returns Nothing.
            Dim xmlAttr As XmlAttribute = sheetReference.Attributes("r:id")
            If xmlAttr Is Nothing = False Then
                Dim workSheetRelID As String = xmlAttr.Value
                workSheetXmlDoc = New XmlDocument(nt)
                workSheetXmlDoc.Load(gMainWorkbook.OXMLDocument.WorkbookPart.GetPartById(workSheetRelID).GetStream)
                sheetRelID = workSheetRelID
            End If
        End If
        Return workSheetXmlDoc
    End Function

    ''' <summary>
    ''' Same lookup as _GetWorkSheetDocument, but the worksheet part is loaded as an XDocument.
    ''' </summary>
    Private Function _GetWorkSheetXDocument(ByVal searchByWhichSheetAttribute As String, ByVal searchAttributeValue As String, ByRef sheetRelID As String) As XDocument
        Dim workSheetXmlDoc As XDocument = Nothing
        Dim sheetReference As XmlNode = Nothing
        Dim workbookDocument As New Xml.XmlDocument
        sheetRelID = ""
        workbookDocument.Load(gMainWorkbook.OXMLDocument.WorkbookPart.GetStream)

        Dim nt As Xml.NameTable = New Xml.NameTable
        Dim xmlnsm As XmlNamespaceManager = New XmlNamespaceManager(nt)
        xmlnsm.AddNamespace("d", worksheetSchema)
        For Each sheetNode As XmlNode In workbookDocument.SelectNodes("//d:sheet", xmlnsm)
            Dim searchAttr As XmlAttribute = sheetNode.Attributes(searchByWhichSheetAttribute)
            If searchAttr IsNot Nothing AndAlso searchAttr.Value = searchAttributeValue Then
                sheetReference = sheetNode
                Exit For
            End If
        Next
        If sheetReference Is Nothing = False Then
            Dim xmlAttr As XmlAttribute = sheetReference.Attributes("r:id")
            If xmlAttr Is Nothing = False Then
                Dim workSheetRelID As String = xmlAttr.Value
                workSheetXmlDoc = XDocument.Load(gMainWorkbook.OXMLDocument.WorkbookPart.GetPartById(workSheetRelID).GetStream)
                sheetRelID = workSheetRelID
            End If
        End If
        Return workSheetXmlDoc
    End Function

    ''' <summary>
    ''' Handles one- and two-letter names. For example, 28 gives 28 \ 26 = 1 ("A") and 28 Mod 26 = 2
    ''' ("B"), so "AB". Multiples of 26 take the middle branch: 52 gives "AZ" and 702 gives "ZZ".
    ''' </summary>
    Public Function GetColumnNameFromInt(ByVal colIndex As Integer) As String
        If colIndex <= 26 Then
            Return Chr(64 + colIndex)
        ElseIf colIndex Mod 26 = 0 Then
            Return Chr(64 + (colIndex \ 26) - 1) & "Z"
        Else
            Return Chr(64 + colIndex \ 26) & Chr(64 + colIndex Mod 26)
        End If
    End Function

    ''' <summary>
    ''' Returns the column as an integer given an Excel column as a string
    ''' </summary>
    ''' <param name="colAsAlpha">String column identifier (A, AB, BCE)</param>
    Public Function GetIntFromColumnName(ByVal colAsAlpha As String) As Int64
        ' Reads the letters as base 26 with A = 1 through Z = 26, after uppercasing so "ab" works
        ' too. For example, "AB" = 1*26 + 2 = 28 and "BCE" = 2*676 + 3*26 + 5 = 1435.
        Dim intResultCol As Int64 = 0
        Dim lcColArray() As String = Nothing
        colAsAlpha = colAsAlpha.ToUpper
        For lcIndex = 1 To colAsAlpha.Length
            Dim letterVal As String = Mid(colAsAlpha, lcIndex, 1)
            If lcColArray Is Nothing Then
                ReDim lcColArray(0)
            Else
                ReDim Preserve lcColArray(UBound(lcColArray) + 1)
            End If
            lcColArray(UBound(lcColArray)) = Asc(letterVal) - 64

        Next lcIndex
        For lcIndex = LBound(lcColArray) To UBound(lcColArray)
            ' The power yields a Double, which is converted back to Int64 as it is added.
            intResultCol += lcColArray(lcIndex) * 26 ^ (UBound(lcColArray) - lcIndex)
        Next lcIndex
        Return intResultCol
    End Function

    ''' <summary>
    ''' Returns the Alpha portion of an Excel address
    ''' </summary>
    Public Function GetAlphaPart(ByVal str As String) As String
        ' Collects characters up to the first digit, so "AB12" gives "AB"; a string with no digits
        ' is returned whole.
        Dim rtnStr As String = ""
        For i = 1 To str.Length
            Dim lc_ch As String = Mid(str, i, 1)
            If IsNumeric(lc_ch) Then
                Exit For
            End If
            rtnStr &= lc_ch
        Next
        Return rtnStr
    End Function

    ''' <summary>
    ''' Column 3, row 7 gives "C7".
    ''' </summary>
    Public Function GetCellId(ByVal rowNr As Int64, ByVal colNr As Int64) As String
        Return GetColumnNameFromInt(colNr) & rowNr
    End Function

End Module
