' Wraps one worksheet part of an Open XML spreadsheet package, loading its XML once into an
' XDocument through SheetXDoc and writing it back to the part in Save. Single-cell reads and
' writes go through the Cell object handed out by Cells: its ValueGet and ValueSet events are
' handled here, where the matching c element is found by its r reference, shared strings and date
' styles are resolved through the parent Workbook, and replacements are inserted in row and column
' order. The CopyFromDataHolder overloads drop every row from a start row on and append freshly
' built rows. GetCorrectXLColumnElement chooses inline string, formula, boolean, date or plain
' value markup by runtime type. Built elements carry an explicit xmlns attribute that Save strips
' before serializing, and edits stay in memory until Save runs.
Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Public Class Worksheet
    ''' <summary>
    ''' Cached sheet XML; stays Nothing until SheetXDoc first loads it, after which all reads and
    ''' edits work on this one in-memory copy.
    ''' </summary>
    Private mxdocSheet As XDocument
    ''' <summary>
    ''' Relationship id of the sheet part within the workbook part; used both to fetch the part
    ''' stream and to derive Index.
    ''' </summary>
    Private mstrSheetRelID As String
    Private mstrName As String
    Private mobjWB As Workbook
    Private mobjNames As Names
    'need to catch change event and change cells
    Private WithEvents mobjCell As Cell

    Public ReadOnly Property Index() As Integer
        Get
            ' Relies on the relationship id being "rId" followed by digits, converted implicitly
            ' to Integer; for example "rId3" gives 3, and any other form fails the conversion.
            Return (Replace(mstrSheetRelID, "rId", ""))
        End Get
    End Property

    Public ReadOnly Property Name() As String 'reference to mstrName set in constructor
        Get
            Return mstrName
        End Get
    End Property

    ''' <summary>
    ''' Smallest r value among the row elements of sheetData, or 0 when there are no rows; every row
    ''' must carry an r attribute, since CLng of a missing attribute throws.
    ''' </summary>
    Private Function GetFirstRowIndex() As Long
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim nm_Worksheet As XName = ns.GetName("worksheet")
        Dim nm_SheetData As XName = ns.GetName("sheetData")
        Dim nm_Row As XName = ns.GetName("row")

        Dim ns_r As XNamespace = ""
        Dim nm_RowNumAttribute As XName = ns_r.GetName("r")

        Dim lngVal As Long = 0
        ' Projects each row with its numeric r, sorts ascending and takes the first;
        ' FirstOrDefault yields Nothing on an empty sheet, which leaves lngVal at 0.
        Dim sRowInfo = SheetXDoc.Elements(nm_Worksheet).Elements(nm_SheetData).Elements(nm_Row).Select(Function(node) New With {.node = node, .iRowNr = CLng(node.Attribute(nm_RowNumAttribute).Value)}).
                                               OrderBy(Function(e) e.iRowNr).FirstOrDefault

        If Not sRowInfo Is Nothing Then 'if found info 
            lngVal = sRowInfo.iRowNr
        End If

        Return lngVal
    End Function

    ''' <summary>
    ''' Smallest column number over all cells of all rows, got by passing each cell's r reference
    ''' through GetAlphaPart and GetIntFromColumnName; 0 when the sheet has no cells.
    ''' </summary>
    Private Function GetFirstColIndex() As Long
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim nm_Worksheet As XName = ns.GetName("worksheet")
        Dim nm_SheetData As XName = ns.GetName("sheetData")
        Dim nm_Row As XName = ns.GetName("row")
        Dim nm_Cell As XName = ns.GetName("c")

        Dim ns_r As XNamespace = ""
        Dim nm_CellAttribute As XName = ns_r.GetName("r")


        Dim lngVal As Long = 0
        Dim sColInfo = SheetXDoc.Elements(nm_Worksheet).Elements(nm_SheetData).Elements(nm_Row).Elements(nm_Cell).
                            Select(Function(node) New With {.node = node, .iCellNr = GetIntFromColumnName(GetAlphaPart(node.Attribute(nm_CellAttribute).Value))}).
                            OrderBy(Function(e) e.iCellNr).FirstOrDefault

        If Not sColInfo Is Nothing Then 'if found info 
            Dim sColName As String = GetAlphaPart(sColInfo.node.Attribute(nm_CellAttribute).Value)
            lngVal = GetIntFromColumnName(sColName)
        End If

        Return lngVal
    End Function

    ''' <summary>
    ''' Mirror of GetFirstRowIndex using a descending sort, so it returns the largest row r, or 0
    ''' when there are no rows.
    ''' </summary>
    Private Function GetLastRowIndex() As Long
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim nm_Worksheet As XName = ns.GetName("worksheet")
        Dim nm_SheetData As XName = ns.GetName("sheetData")
        Dim nm_Row As XName = ns.GetName("row")

        Dim ns_r As XNamespace = ""
        Dim nm_RowNumAttribute As XName = ns_r.GetName("r")

        Dim lngVal As Long = 0
        Dim sRowInfo = SheetXDoc.Elements(nm_Worksheet).Elements(nm_SheetData).Elements(nm_Row).Select(Function(node) New With {.node = node, .iRowNr = CLng(node.Attribute(nm_RowNumAttribute).Value)}).
                                               OrderByDescending(Function(e) e.iRowNr).FirstOrDefault

        If Not sRowInfo Is Nothing Then 'if found info 
            lngVal = sRowInfo.iRowNr
        End If

        Return lngVal
    End Function

    ''' <summary>
    ''' Mirror of GetFirstColIndex using a descending sort, so it returns the largest column number
    ''' across all cells, or 0 when there are none.
    ''' </summary>
    Private Function GetLastColIndex() As Long
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim nm_Worksheet As XName = ns.GetName("worksheet")
        Dim nm_SheetData As XName = ns.GetName("sheetData")
        Dim nm_Row As XName = ns.GetName("row")
        Dim nm_Cell As XName = ns.GetName("c")

        Dim ns_r As XNamespace = ""
        Dim nm_CellAttribute As XName = ns_r.GetName("r")


        Dim lngVal As Long = 0
        Dim sRowInfo = SheetXDoc.Elements(nm_Worksheet).Elements(nm_SheetData).Elements(nm_Row).Elements(nm_Cell).
                            Select(Function(node) New With {.node = node, .iCellNr = GetIntFromColumnName(GetAlphaPart(node.Attribute(nm_CellAttribute).Value))}).
                            OrderByDescending(Function(e) e.iCellNr).FirstOrDefault

        If Not sRowInfo Is Nothing Then 'if found info 
            Dim sColName As String = GetAlphaPart(sRowInfo.node.Attribute(nm_CellAttribute).Value)
            lngVal = GetIntFromColumnName(sColName)
        End If

        Return lngVal
    End Function

    ''' <summary>
    ''' The four bounds are computed independently, so the corners need not be occupied cells: cells
    ''' at D2 and B5 give Cell(2,2) to Cell(5,4); an empty sheet gives Cell(0,0) at both ends.
    ''' </summary>
    Public ReadOnly Property UsedRange As Range    '-matching VBA
        Get
            'get first row and col and last row and col
            Return Range(New Cell(GetFirstRowIndex, GetFirstColIndex), New Cell(GetLastRowIndex, GetLastColIndex))
        End Get
    End Property

    Public Property Visible As Boolean
        Get
            ' Visibility is held by the workbook and looked up by this sheet's name, so it follows
            ' the name given at construction.
            Return mobjWB.GetWorksheetVisibility(Me.Name)
        End Get
        Set(value As Boolean)
            mobjWB.SetWorksheetVisibility(Me.Name, value)
        End Set
    End Property

    Friend ReadOnly Property SheetXDoc As XDocument
        Get
            ' Lazy load: the part stream is read only on first access, and later accesses return
            ' the cached document even after Save.
            If mxdocSheet Is Nothing Then
                Using sr As New StreamReader(mobjWB.OXMLDocument.WorkbookPart.GetPartById(mstrSheetRelID).GetStream)
                    mxdocSheet = XDocument.Load(sr)
                End Using

            End If
            Return mxdocSheet
        End Get
    End Property

    ''' <summary>
    ''' Stores references only; no XML is read until SheetXDoc is first used.
    ''' </summary>
    Friend Sub New(ByVal wb As Workbook, ByVal relID As String, ByVal sheetName As String)
        mobjWB = wb
        mstrSheetRelID = relID
        mstrName = sheetName
    End Sub

    Public ReadOnly Property Parent() As Workbook
        Get
            Return mobjWB
        End Get
    End Property

    Private Function DoesCellExist(iRowNr As Long, colNr As Long) As Boolean
    End Function
    ''need to create new obj and store setters at cell level
    Default Public ReadOnly Property Cells(rowNr As Long, colNr As Long) As Cell
        Get
            ' A new Cell replaces mobjCell on every access, so a Cell kept from an earlier call no
            ' longer reaches the handlers below; read or write through the returned object before
            ' asking for another cell.
            mobjCell = New Cell(rowNr, colNr)
            Return mobjCell
        End Get
    End Property

    Public ReadOnly Property Range(rangeStart As Object, Optional rangeEnd As Object = Nothing) As Range
        Get
            ' Passes this sheet with both arguments through unchanged, so interpretation of
            ' rangeStart and rangeEnd is left to the Range constructor.
            Return New Range(Me, rangeStart, rangeEnd)
        End Get
    End Property

    Public ReadOnly Property Columns(colNum As Long) As Range
        Get
            ' Builds an absolute whole-column address of the form "$X:$X", using the same
            ' GetColumnNameFromInt text on both sides.
            Dim strColName As String = "$" & GetColumnNameFromInt(colNum) & ":" & "$" & GetColumnNameFromInt(colNum)
            Return New Range(Me, strColName)
        End Get
    End Property

    Public ReadOnly Property Names() As Names
        Get
            ' Created on first request and reused, so all callers share one Names object per
            ' worksheet.
            If mobjNames Is Nothing Then mobjNames = New Names(Me)
            Return mobjNames
        End Get
    End Property

    Public Sub SetRangeDotName(rng As Range, nameValue As String)
        Dim strRangeAddress As String = ""
        Dim strName As String = ""
        ' InStr gives 0 when there is no "!", so Mid then starts at position 1 and keeps the whole
        ' text; "Data!Total" becomes "Total" while "Total" stays as is.
        Dim idx As Integer = InStr(nameValue, "!")
        strName = Mid(nameValue, idx + 1)
        ' The address is qualified with the quoted sheet name, as in 'Sheet1'! followed by
        ' rng.Address, so the name points at this sheet whatever prefix nameValue carried.
        SetNamedRange(mobjWB, strName, "'" & Me.Name & "'!" & rng.Address, Me.Name, False, False)
    End Sub
    Private Function IsDateFmtID(fmtID As Long) As Boolean
        Return fmtID = mobjWB.DateNumFmtId
    End Function

    ''' <summary>
    ''' Answers a Cell's read request by finding the c element whose r text equals the built
    ''' reference, then hands the value, or Nothing when no such cell exists, back through
    ''' SetReadValue.
    ''' </summary>
    Private Sub mobjCell_ValueGet(rowNr As Long, colNr As Long) Handles mobjCell.ValueGet
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim nm_Worksheet As XName = ns.GetName("worksheet")
        Dim nm_SheetData As XName = ns.GetName("sheetData")
        Dim nm_Row As XName = ns.GetName("row")
        Dim nm_Cell As XName = ns.GetName("c")
        Dim ns_r As XNamespace = ""
        Dim nm_CellAttribute As XName = ns_r.GetName("r")
        Dim nm_CellTypeAttribute As XName = ns_r.GetName("t")
        Dim nm_CellSharedStringValue As XName = ns.GetName("si")
        Dim nm_CellStyleAttr As XName = ns_r.GetName("s")  '2012.12.21.added
        Dim objVal As Object = Nothing
        Dim strCellID As String = ""
        ' The reference is column letters followed by the row number, and the later match is an
        ' exact string comparison, so stored references must use the same form with no "$" signs.
        strCellID = GetColumnNameFromInt(CInt(colNr)) & rowNr
        Dim xValCell = SheetXDoc.Elements(nm_Worksheet).Elements(nm_SheetData).Elements(nm_Row).Elements(nm_Cell).
                            Select(Function(node) New With {.node = node, .iCellNr = GetIntFromColumnName(GetAlphaPart(node.Attribute(nm_CellAttribute).Value))}).
                            Where(Function(e) e.node.Attribute(nm_CellAttribute).Value = strCellID).FirstOrDefault
        If Not xValCell Is Nothing Then
            ' Prefers the v child; a cell without v yields the text of the whole element, which
            ' picks up an inline string's text. Either way the value is a String, so numbers come
            ' back as text.
            objVal = If(xValCell.node.Element(ns.GetName("v")) IsNot Nothing, xValCell.node.Element(ns.GetName("v")).Value, xValCell.node.Value)
            If xValCell.node.Attribute(nm_CellTypeAttribute) IsNot Nothing Then 'if is existing value is shared string. Get that.
                ' With t="s" the text is an index into the shared string table: Skip over the si
                ' elements, so v "4" takes the fifth entry. A t other than "s" leaves the raw text
                ' unchanged.
                If xValCell.node.Attribute(nm_CellTypeAttribute).Value = "s" Then
                    Dim strIndex As Long = CLng(objVal)
                    Dim sharedNode = mobjWB.SharedStringXDocument.Descendants(nm_CellSharedStringValue).Skip(CInt(strIndex)).FirstOrDefault
                    objVal = sharedNode.Value
                End If
            ElseIf xValCell.node.Attribute(nm_CellStyleAttr) IsNot Nothing Then 'if s attribute and = formatting ID for date cell type convert float to date
                '2012.12.21: had to fix s fmtID to be the Workbook Object date Format ID not range dateformatID
                If CDbl(xValCell.node.Attribute(nm_CellStyleAttr).Value) = mobjWB.DateNumFmtId Then
                    objVal = Date.FromOADate(Convert.ToDouble(objVal, System.Globalization.CultureInfo.InvariantCulture))
                End If
            End If
        End If
        ' Always called, even when no cell matched, so the Cell receives Nothing for an absent
        ' cell.
        mobjCell.SetReadValue(objVal)
    End Sub

    ''' <summary>
    ''' Removes every row whose r is greater than startRowNum; passing 0 clears all rows.
    ''' </summary>
    Private Sub RemoveRowsAfter(startRowNum As Long)
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim nm_Worksheet As XName = ns.GetName("worksheet")
        Dim nm_SheetData As XName = ns.GetName("sheetData")
        Dim nm_Row As XName = ns.GetName("row")
        Dim ns_r As XNamespace = ""
        Dim nm_RowNumAttribute As XName = ns_r.GetName("r")
        ' The matches are copied into an array before removal so that removing nodes does not
        ' change the sequence being enumerated.
        Dim rowsToRemove() As XElement = (From e In SheetXDoc.Elements(nm_Worksheet).Elements(nm_SheetData).Elements(nm_Row) Where CLng(e.Attribute(nm_RowNumAttribute).Value) > startRowNum).ToArray
        For Each node As XElement In rowsToRemove
            node.Remove()
        Next
    End Sub

    Private Sub RemoveRowsAfter_OLD(startRowNum As Long)
    End Sub

    'not MS purpose made
    Private Function Inc(ByRef num As Long) As Long
        num += 1
        Return num
    End Function
    ''' <summary>
    ''' Returns the XML text of one row element per table row, numbered from startRow upward, each
    ''' with spans "1:" plus the column count; the query is lazy and runs only in the loop below.
    ''' </summary>
    Private Function DataTableToXML(ByVal dt As DataTable, ByVal startRow As Long) As String
        Dim strVal As String = ""
        Dim iColCount As Integer = dt.Columns.Count
        Dim lngRowNum As Long = startRow - 1
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim nm_Row As XName = ns.GetName("row")
        Dim ns_r As XNamespace = ""
        Dim nm_RowNumAttribute As XName = ns_r.GetName("r")
        Dim nm_rowspans As XName = ns_r.GetName("spans")
        Dim nm_XMLAttribute As XName = ns_r.GetName("xmlns")
        ' Enumerating newRows a second time would call Inc again and continue the numbering past
        ' the last row.
        Dim newRows = From rd In dt.Rows
                      Let irownum = Inc(lngRowNum)
                      Select New XElement(nm_Row,
                                          New XAttribute(nm_RowNumAttribute, irownum),
                                          New XAttribute(nm_rowspans, "1:" & iColCount),
                                          New XAttribute(nm_XMLAttribute, ns),
                                          From cd In dt.Columns
                                          Let colname = cd.ColumnName
                                          Let cn = cd.ColumnName
                                          Let colIndex = cd.Ordinal
                                          Select GetCorrectXLColumnElement(rd(colIndex), CShort(colIndex), irownum))

        For Each e As XElement In newRows
            strVal &= e.ToString  'faster than appending to XDocument?
        Next
        Return strVal

    End Function
    ''' <summary>
    ''' Builds one c element for val at the given position; colIndex goes straight into
    ''' GetColumnNameFromInt, the same mapping ValueGet uses, so callers pass the column numbering
    ''' used by Cells.
    ''' </summary>
    Public Function GetCorrectXLColumnElement(val As Object, colIndex As Short, rowNum As Long) As XElement
        'if string save value as inline string
        'resets anything like formulas
        Dim readyCell As XElement = Nothing
        Dim cellTextValue As XElement
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim nm_Cell As XName = ns.GetName("c")
        Dim ns_r As XNamespace = ""
        Dim nm_CellName As XName = ns_r.GetName("r")
        Dim nm_CellTypeAttribute As XName = ns_r.GetName("t")
        Dim nm_XMLAttribute As XName = ns_r.GetName("xmlns")
        Dim nm_CellInlineStrElement As XName = ns.GetName("is")
        Dim nm_CellInlineStringVal As XName = ns.GetName("t")
        Dim nm_CellStyleAttr As XName = ns_r.GetName("s")
        Dim nm_CellFormulaValue As XName = ns.GetName("f")
        Dim nm_CellValue As XName = ns.GetName("v")

        ' val must not be Nothing, since GetType is called on it; DBNull is accepted and follows
        ' the string branch.
        Select Case Type.GetTypeCode(val.GetType)
            Case TypeCode.String, TypeCode.Char, TypeCode.DBNull
                ' A DBNull is tested as an empty string and is written as an empty inline string;
                ' any text starting with "=" is taken as a formula.
                If Not If(IsDBNull(val), "", val) Like "=*" Then  'treat non-formula string
                    readyCell = New XElement(nm_Cell)
                    readyCell.Add(New XAttribute(nm_CellName, GetColumnNameFromInt(colIndex) & rowNum))

                    ' Text is stored inline under is/t rather than in the shared string table, so
                    ' writing never changes the workbook's shared strings.
                    readyCell.Add(New XAttribute(nm_CellTypeAttribute, "inlineStr"))
                    readyCell.Add(New XAttribute(nm_XMLAttribute, ns))
                    readyCell.Add(New XElement(nm_CellInlineStrElement,
                                            New XElement(nm_CellInlineStringVal, val.ToString)))

                Else
                    cellTextValue = New XElement(nm_Cell)
                    cellTextValue.Add(New XAttribute(nm_CellName, GetColumnNameFromInt(colIndex) & rowNum))  'add r attribute to row
                    cellTextValue.Add(New XAttribute(nm_CellStyleAttr, "0")) 'setting s is for 0
                    cellTextValue.Add(New XAttribute(nm_XMLAttribute, ns))
                    ' "=SUM(A1:A3)" is stored as f "SUM(A1:A3)" with style "0" and no v, so the
                    ' cell carries no cached result.
                    cellTextValue.Add(New XElement(nm_CellFormulaValue, Mid(val.ToString, 2))) 'set as formula, without its leading "="
                    readyCell = cellTextValue
                End If

            Case TypeCode.Boolean
                Dim nm_CellValueTypeBoolean As XElement
                Const nm_CellValueTypeBoolean_Attr_val As String = "b"

                nm_CellValueTypeBoolean = New XElement(nm_Cell)
                nm_CellValueTypeBoolean.Add(New XAttribute(nm_CellName, GetColumnNameFromInt(colIndex) & rowNum))  'add r attribute to row

                nm_CellValueTypeBoolean.Add(New XAttribute(nm_CellTypeAttribute, nm_CellValueTypeBoolean_Attr_val))
                nm_CellValueTypeBoolean.Add(New XAttribute(nm_XMLAttribute, ns))

                ' Booleans are written as t="b" with v 1 for True and 0 for False.
                nm_CellValueTypeBoolean.Add(New XElement(nm_CellValue, IIf(CBool(val) = True, 1, 0)))
                readyCell = nm_CellValueTypeBoolean
            Case TypeCode.DateTime
                Dim ndte As Date = CDate(val)
                ' Dates become OLE Automation serials in invariant culture, styled with the
                ' workbook's DateNumFmtId and no t attribute, which is the combination ValueGet
                ' converts back to a Date.
                Dim odte As Double = ndte.ToOADate
                val = odte.ToString(System.Globalization.CultureInfo.InvariantCulture)
                cellTextValue = New XElement(nm_Cell)
                cellTextValue.Add(New XAttribute(nm_CellName, GetColumnNameFromInt(colIndex) & rowNum))  'add r attribute to row

                cellTextValue.Add(New XAttribute(nm_CellStyleAttr, mobjWB.DateNumFmtId))

                cellTextValue.Add(New XAttribute(nm_XMLAttribute, ns))
                cellTextValue.Add(New XElement(nm_CellValue, val))
                readyCell = cellTextValue

            Case Else
                cellTextValue = New XElement(nm_Cell)
                cellTextValue.Add(New XAttribute(nm_CellName, GetColumnNameFromInt(colIndex) & rowNum))  'add r attribute to row

                cellTextValue.Add(New XAttribute(nm_XMLAttribute, ns))
                ' Numbers and other values are written as invariant-culture text in v with no t
                ' attribute, so a decimal point is always "." whatever the thread culture.
                cellTextValue.Add(New XElement(nm_CellValue, Convert.ToString(val, System.Globalization.CultureInfo.InvariantCulture)))
                readyCell = cellTextValue
        End Select
        Return readyCell
    End Function

    ''' <summary>
    ''' Replaces the sheet's rows from startRowNum on with one row per record, columns in field
    ''' order starting at column 1; LimitRows -1 copies all records.
    ''' </summary>
    Public Sub CopyFromDataHolder(adoRS As ADODB.Recordset, startRowNum As Long, Optional LimitRows As Long = -1)
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim nm_Worksheet As XName = ns.GetName("worksheet")
        Dim nm_SheetData As XName = ns.GetName("sheetData")
        Dim nm_Row As XName = ns.GetName("row")
        Dim ns_r As XNamespace = ""
        Dim nm_RowNumAttribute As XName = ns_r.GetName("r")
        Dim nm_XMLAttribute As XName = ns_r.GetName("xmlns")
        Dim strXML As New System.Text.StringBuilder 'faster than |strXML &=|
        Dim lngRowNum As Long = startRowNum - 1
        Dim iColCount As Integer
        Dim lngCurRowNum As Long = 0
        ' First throws when the sheet has no sheetData element.
        Dim xSheetDataNode = SheetXDoc.Elements(nm_Worksheet).Elements(nm_SheetData).First
        ' Removing rows numbered startRowNum and up leaves only lower rows, so appending the new
        ' rows at the end keeps rows in ascending order, provided the remaining rows already were.
        RemoveRowsAfter(startRowNum - 1)

        iColCount = adoRS.Fields.Count

        Do Until adoRS.EOF = True
            Dim lngColNum As Long = -1
            lngRowNum += 1
            ' Inc starts the field counter at -1, so the first field gets index 0 and, after the
            ' +1, column 1.
            Dim newRow = New XElement(nm_Row,
                                  New XAttribute(nm_RowNumAttribute, lngRowNum),
                                  New XAttribute(nm_XMLAttribute, ns),
                                  From cd As ADODB.Field In adoRS.Fields
                                  Let colIndex = Inc(lngColNum)
                                  Select GetCorrectXLColumnElement(cd.Value, CShort(colIndex + 1), lngRowNum))
            xSheetDataNode.Add(newRow)
            lngCurRowNum += 1
            ' The check runs before MoveNext, so the recordset stays on the last copied record;
            ' LimitRows 0 never matches the counter, which is already 1 by the first check, so 0
            ' copies everything like -1.
            If LimitRows <> -1 AndAlso lngCurRowNum = LimitRows Then Exit Do
            adoRS.MoveNext()
        Loop
    End Sub

    Public Sub CopyFromDataHolder(dt As DataTable, startRowNum As Long, Optional LimitRows As Long = -1)
        ' A DataTable goes through its data reader, so it follows the IDataReader rules for
        ' columns, row numbering and LimitRows.
        CopyFromDataHolder(dt.CreateDataReader, startRowNum, LimitRows)
    End Sub


    ''' <summary>
    ''' Same row replacement as the recordset overload, reading with dr.Read; field i goes to column
    ''' i+1, and the reader is left positioned, not closed.
    ''' </summary>
    Public Sub CopyFromDataHolder(dr As IDataReader, startRowNum As Long, Optional LimitRows As Long = -1)
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim nm_Worksheet As XName = ns.GetName("worksheet")
        Dim nm_SheetData As XName = ns.GetName("sheetData")
        Dim nm_Row As XName = ns.GetName("row")
        Dim ns_r As XNamespace = ""
        Dim nm_RowNumAttribute As XName = ns_r.GetName("r")
        Dim nm_XMLAttribute As XName = ns_r.GetName("xmlns")
        Dim iColCount As Integer
        Dim lngRowNum As Long = startRowNum - 1
        Dim lngCurRowNum As Long = 0
        Dim xSheetDataNode = SheetXDoc.Elements(nm_Worksheet).Elements(nm_SheetData).First
        RemoveRowsAfter(startRowNum - 1)
        iColCount = dr.FieldCount
        Do While dr.Read()
            Dim iColNr As Long = 0
            lngRowNum += 1
            Dim newRow = New XElement(nm_Row,
                                      New XAttribute(nm_RowNumAttribute, lngRowNum),
                                        New XAttribute(nm_XMLAttribute, ns),
                                        "")
            'faster than enumeration?
            Dim origRow As XElement = newRow
            For iColIndex As Short = 0 To iColCount - 1
                origRow.Add(GetCorrectXLColumnElement(dr(iColIndex), iColIndex + 1, lngRowNum))
            Next
            ' Appends to the first sheetData element, the same node as xSheetDataNode, so each new
            ' row follows the previous one.
            SheetXDoc.Elements(nm_Worksheet).Elements(nm_SheetData).First.Add(origRow)
            lngCurRowNum += 1
            ' Exits after LimitRows rows have been read and written; LimitRows 0 never matches
            ' here either, so all rows are copied.
            If LimitRows <> -1 AndAlso lngCurRowNum = LimitRows Then Exit Do
        Loop
    End Sub
    ''' <summary>
    ''' Answers a Cell's write request by removing any existing cell at that reference, making sure
    ''' its row exists, and inserting the new element so cells in the row stay in column order.
    ''' </summary>
    Private Sub mobjCell_ValueSet(rowNr As Long, colNr As Long, value As Object) Handles mobjCell.ValueSet
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim nm_Worksheet As XName = ns.GetName("worksheet")
        Dim nm_SheetData As XName = ns.GetName("sheetData")
        Dim nm_Row As XName = ns.GetName("row")
        Dim nm_Cell As XName = ns.GetName("c")
        Dim ns_r As XNamespace = ""
        Dim nm_RowNumAttribute As XName = ns_r.GetName("r")
        Dim nm_XMLAttribute As XName = ns_r.GetName("xmlns")
        Dim nm_CellStyleAttr As XName = ns_r.GetName("s")
        Dim strCellID As String = GetCellId(rowNr, colNr)
        Dim xValCell = SheetXDoc.Elements(nm_Worksheet).Elements(nm_SheetData).Elements(nm_Row).Elements(nm_Cell).
                        Select(Function(node) New With {.node = node, .iCellNr = GetIntFromColumnName(GetAlphaPart(node.Attribute(nm_RowNumAttribute).Value))}).
                        Where(Function(e) e.node.Attribute(nm_RowNumAttribute).Value = strCellID).FirstOrDefault


        Dim xRow As XElement = Nothing
        'update if found
        Dim strStyleAttr As String = Nothing
        ' With no existing cell, the row is looked up by number, or created when absent.
        If xValCell Is Nothing Then
            Dim xRowNode = SheetXDoc.Elements(nm_Worksheet).Elements(nm_SheetData).Elements(nm_Row).Where(Function(node) CDbl(node.Attribute(nm_RowNumAttribute).Value) = rowNr).FirstOrDefault
            If xRowNode Is Nothing Then
                xRow = New XElement(nm_Row,
                                      New XAttribute(nm_RowNumAttribute, rowNr),
                                        New XAttribute(nm_XMLAttribute, ns),
                                        "")
                ' The new row goes before the first row in document order whose number is greater,
                ' or at the end when none is, which keeps ascending rows when they were already
                ' ascending.
                Dim xToAddAfter As XElement = SheetXDoc.Elements(nm_Worksheet).Elements(nm_SheetData).Elements(nm_Row).Where(Function(node) CLng(node.Attribute(nm_RowNumAttribute).Value) > rowNr).FirstOrDefault
                If xToAddAfter Is Nothing Then
                    SheetXDoc.Descendants(nm_SheetData).First.Add(xRow)
                Else
                    xToAddAfter.AddBeforeSelf(xRow)
                End If
            Else
                xRow = xRowNode
            End If
        Else
            ' An existing cell is removed outright, but its style s is kept so the replacement
            ' keeps the cell's formatting.
            xRow = xValCell.node.Parent
            If xValCell.node.Attribute(nm_CellStyleAttr) IsNot Nothing Then
                strStyleAttr = xValCell.node.Attribute(nm_CellStyleAttr).Value
            End If
            xValCell.node.Remove()
        End If
        ' Nothing clears the cell: the old element is already gone, and a row created above for
        ' this write stays, empty.
        If value Is Nothing Then Return

        Dim xValue As XElement = GetCorrectXLColumnElement(value, colNr, rowNr)
        ' The kept style overrides the style the builder chose; a Date written into a cell that
        ' had another style keeps the old style, so ValueGet converts it back only if that style
        ' equals DateNumFmtId.
        If strStyleAttr IsNot Nothing Then
            xValue.SetAttributeValue(nm_CellStyleAttr, strStyleAttr)
        End If

        ' Finds the cell in the same row with the smallest column greater than colNr; the row
        ' number is parsed from r by stripping the letters. Setting C5 in a row holding A5, D5 and
        ' F5 picks D5.
        Dim xCellAfter = SheetXDoc.Elements(nm_Worksheet).Elements(nm_SheetData).Elements(nm_Row).Elements(nm_Cell).
                            Where(Function(e) GetIntFromColumnName(GetAlphaPart(e.Attribute(nm_RowNumAttribute).Value)) > colNr And CDbl(Replace(e.Attribute(nm_RowNumAttribute).Value, GetAlphaPart(e.Attribute(nm_RowNumAttribute).Value), "")) = rowNr).
                            OrderBy(Function(e) GetIntFromColumnName(GetAlphaPart(e.Attribute(nm_RowNumAttribute).Value))).FirstOrDefault

        If Not xCellAfter Is Nothing Then 'need to put before
            xCellAfter.AddBeforeSelf(xValue)
        Else
            ' No later cell in the row, so the new cell goes last.
            xRow.Add(xValue)
        End If
    End Sub

    Private Sub mobjCell_ValueSet_OLD(rowNr As Long, colNr As Long, value As Object)
    End Sub

    ''' <summary>
    ''' DataRow variant of the builder: takes the value by column name, and colIndex is 0-based
    ''' since 1 is added before GetColumnNameFromInt.
    ''' </summary>
    Public Function GetCorrectXLColumnElement(rowItem As DataRow, colName As String, colIndex As Short, rowNum As Long) As XElement
        'if string save value as inline string
        'resets anything like formulas -this could be issue with existing functioning sheets
        Dim readyCell As XElement
        Dim cellTextValue As XElement
        Dim val As Object = rowItem(colName)
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"

        Dim nm_Cell As XName = ns.GetName("c")

        Dim ns_r As XNamespace = ""
        Dim nm_CellName As XName = ns_r.GetName("r")
        Dim nm_CellTypeAttribute As XName = ns_r.GetName("t")
        Dim nm_XMLAttribute As XName = ns_r.GetName("xmlns")
        Dim nm_CellInlineStrElement As XName = ns.GetName("is")
        Dim nm_CellInlineStringVal As XName = ns.GetName("t")

        Dim nm_CellStyleAttr As XName = ns_r.GetName("s")
        Dim nm_CellFormulaValue As XName = ns.GetName("f")
        Dim nm_CellValue As XName = ns.GetName("v")

        ' The row value must not be Nothing, since GetType is called on it; there is no Boolean
        ' case here, so a Boolean reaches Case Else and is written as the text "True" or "False"
        ' in v.
        Select Case Type.GetTypeCode(val.GetType)
            Case TypeCode.String, TypeCode.Char, TypeCode.DBNull
                ' As in the other builder, DBNull becomes an empty inline string and text starting
                ' with "=" becomes a formula with style "0".
                If Not If(IsDBNull(val), "", val) Like "=*" Then  'treat non-formula string
                    readyCell = New XElement(nm_Cell)
                    readyCell.Add(New XAttribute(nm_CellName, GetColumnNameFromInt(colIndex + 1) & rowNum))
                    readyCell.Add(New XAttribute(nm_CellTypeAttribute, "inlineStr"))

                    readyCell.Add(New XAttribute(nm_XMLAttribute, ns))

                    readyCell.Add(New XElement(nm_CellInlineStrElement,
                                            New XElement(nm_CellInlineStringVal, val.ToString)))

                Else
                    cellTextValue = New XElement(nm_Cell)
                    cellTextValue.Add(New XAttribute(nm_CellName, GetColumnNameFromInt(colIndex + 1) & rowNum))  'add r attribute to row

                    cellTextValue.Add(New XAttribute(nm_CellStyleAttr, "0"))

                    cellTextValue.Add(New XAttribute(nm_XMLAttribute, ns))
                    cellTextValue.Add(New XElement(nm_CellFormulaValue, Mid(val.ToString, 2))) 'set as formula, without its leading "="
                    readyCell = cellTextValue
                End If

            Case TypeCode.DateTime
                Dim ndte As Date = CDate(val)
                ' Stored as an invariant-culture serial with style DateNumFmtId, the same markup
                ' the other builder writes for dates.
                Dim odte As Double = ndte.ToOADate
                val = odte.ToString(System.Globalization.CultureInfo.InvariantCulture)
                cellTextValue = New XElement(nm_Cell)
                cellTextValue.Add(New XAttribute(nm_CellName, GetColumnNameFromInt(colIndex + 1) & rowNum))  'add r attribute to row

                '2012.12.21: had to fix s fmtID to be the Workbook Object date Format ID not range dateformatID
                cellTextValue.Add(New XAttribute(nm_CellStyleAttr, mobjWB.DateNumFmtId))

                cellTextValue.Add(New XAttribute(nm_XMLAttribute, ns))
                cellTextValue.Add(New XElement(nm_CellValue, val))
                readyCell = cellTextValue

            Case Else
                cellTextValue = New XElement(nm_Cell)
                cellTextValue.Add(New XAttribute(nm_CellName, GetColumnNameFromInt(colIndex + 1) & rowNum))  'add r attribute to row

                cellTextValue.Add(New XAttribute(nm_XMLAttribute, ns))
                ' Other values are written as invariant-culture text in v with no t attribute.
                cellTextValue.Add(New XElement(nm_CellValue, Convert.ToString(val, System.Globalization.CultureInfo.InvariantCulture)))
                readyCell = cellTextValue
        End Select
        Return readyCell
    End Function
    ''' <summary>
    ''' saves writeable sheet xml to openxml pkgpart stream
    ''' </summary>
    Friend Sub Save()
        ' Removes the xmlns attributes added to every built row and cell; only descendants are
        ' visited, so the root keeps its own namespace declaration.
        For Each e In SheetXDoc.Root.Descendants
            e.Attributes("xmlns").Remove()
        Next

        ' FileMode.Create replaces the part's previous content with the whole cached document.
        Using sw As New StreamWriter(mobjWB.OXMLDocument.WorkbookPart.GetPartById(mstrSheetRelID).GetStream(System.IO.FileMode.Create, System.IO.FileAccess.Write))
            SheetXDoc.Save(sw)
        End Using
    End Sub
End Class
