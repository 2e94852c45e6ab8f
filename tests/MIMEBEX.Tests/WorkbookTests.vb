Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports S = DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Validation
Imports Xunit

''' <summary>
''' xUnit builds a new instance per test, so each test gets its own folder and Excel helper, and
''' Dispose removes the folder afterwards.
''' </summary>
Public Class WorkbookTests
    Implements IDisposable

    ''' <summary>
    ''' A Guid suffix keeps concurrent test runs from sharing or deleting one another's files.
    ''' </summary>
    Private ReadOnly mstrDir As String = Path.Combine(Path.GetTempPath(), "mimebex-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mobjXL As New MIMEBEX.ExcelOpenXML()

    Public Sub New()
        Directory.CreateDirectory(mstrDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the workbooks and templates the test created.
        Directory.Delete(mstrDir, True)
    End Sub

    ''' <summary>A template with sheets Sheet1 and Sheet2 (rId1, rId2), calcPr, one plain cell format and empty title and author.</summary>
    Private Function MakeTemplate(ByVal fileName As String, ByVal type As SpreadsheetDocumentType) As String
        ' Builds the template with the Open XML SDK: two worksheet parts whose relationship ids
        ' rId1 and rId2 match the Sheet entries, a stylesheet holding one font, fill, border and
        ' cell format, and core properties with empty title and creator elements.
        Dim fullName As String = Path.Combine(mstrDir, fileName)
        Using doc = SpreadsheetDocument.Create(fullName, type)
            Dim wbPart = doc.AddWorkbookPart()
            Dim sheets As New S.Sheets()
            For i = 1 To 2
                ' The part is added under an explicit relationship id so the Sheet element can
                ' point at it, and CellOf can later fetch it by the same id.
                doc.WorkbookPart.AddNewPart(Of WorksheetPart)("rId" & i).Worksheet = New S.Worksheet(New S.SheetData())
                sheets.Append(New S.Sheet() With {.Name = "Sheet" & i, .SheetId = CUInt(i), .Id = "rId" & i})
            Next
            wbPart.Workbook = New S.Workbook(sheets, New S.CalculationProperties() With {.CalculationId = 191029UI})
            wbPart.AddNewPart(Of WorkbookStylesPart)().Stylesheet = New S.Stylesheet(
                New S.Fonts(New S.Font()) With {.Count = 1}, New S.Fills(New S.Fill()) With {.Count = 1},
                New S.Borders(New S.Border()) With {.Count = 1},
                New S.CellStyleFormats(New S.CellFormat()) With {.Count = 1}, New S.CellFormats(New S.CellFormat()) With {.Count = 1})
            ' Core properties are written as raw XML so that the title and creator elements exist
            ' but are empty.
            Using w As New StreamWriter(doc.AddCoreFilePropertiesPart().GetStream(FileMode.Create))
                w.Write("<cp:coreProperties xmlns:cp=""http://schemas.openxmlformats.org/package/2006/metadata/core-properties"" " &
                        "xmlns:dc=""http://purl.org/dc/elements/1.1/""><dc:title></dc:title><dc:creator></dc:creator></cp:coreProperties>")
            End Using
        End Using
        Return fullName
    End Function

    ''' <summary>
    ''' Returns the first cell whose reference matches exactly, or Nothing when the sheet has no
    ''' such cell element, which lets a test prove that a cleared cell was removed.
    ''' </summary>
    Private Shared Function CellOf(ByVal doc As SpreadsheetDocument, ByVal sheetRelId As String, ByVal reference As String) As S.Cell
        Dim part = CType(doc.WorkbookPart.GetPartById(sheetRelId), WorksheetPart)
        Return part.Worksheet.Descendants(Of S.Cell)().FirstOrDefault(Function(c) c.CellReference.Value = reference)
    End Function

    <Fact>
    Public Sub WorkbookFromTemplate_WritesCellsNamesPropertiesAndVisibility()
        Dim template = MakeTemplate("Report.xltx", SpreadsheetDocumentType.Template)
        ' The extension follows the template's document type: a .xltx template yields "xlsx", and
        ' the macro template in a later test yields "xlsm".
        Assert.Equal("xlsx", mobjXL.GetWorkbookExtensionFromTemplate(template))
        ' The target is given without an extension; the method appends the one matching the
        ' template and returns the full path.
        Dim bookName = mobjXL.MakeWorkbookFromTemplate(template, Path.Combine(mstrDir, "Report"))
        Assert.Equal(Path.Combine(mstrDir, "Report.xlsx"), bookName)
        ' a formula with the value Excel keeps beside it
        Using doc = SpreadsheetDocument.Open(bookName, True)
            ' Writes a formula with its cached value straight through the SDK, so the read below
            ' shows MIMEBEX returning the stored value "6" as text rather than evaluating the
            ' formula.
            CType(doc.WorkbookPart.GetPartById("rId2"), WorksheetPart).Worksheet.GetFirstChild(Of S.SheetData)().Append(
                New S.Row(New S.Cell(New S.CellFormula("2*3"), New S.CellValue("6")) With {.CellReference = "A1"}) With {.RowIndex = 1UI})
        End Using

        Dim wb = mobjXL.OpenWorkbook(bookName)
        Assert.Equal("6", wb.Sheets("Sheet2").Cells(1, 1).Value)
        Dim ws = wb.Sheets("Sheet1")
        ' on a machine whose decimal separator is a comma
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' Under a culture whose decimal separator is a comma, the number must still be stored as
        ' "12.5" and noon on the date as 45366.5, which is checked after saving.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ws.Cells(1, 2).Value = 12.5
            ws.Cells(3, 2).Value = New Date(2024, 3, 15, 12, 0, 0)
            Assert.Equal(New Date(2024, 3, 15, 12, 0, 0), ws.Cells(3, 2).Value)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ws.Cells(1, 1).Value = "Total"
        ws.Cells(2, 1).Value = "gone"
        ' Assigning Nothing removes the cell: it reads back as Nothing here, and the saved sheet
        ' has no A2 element.
        ws.Cells(2, 1).Value = Nothing
        Assert.Null(ws.Cells(2, 1).Value)
        ws.Cells(3, 1).Value = New Date(2024, 3, 15)
        ' A string beginning with "=" becomes a formula, stored without the leading "=" as "B1*2".
        ws.Cells(2, 2).Value = "=B1*2"
        Assert.Equal("Total", ws.Cells(1, 1).Value)
        Assert.Equal(New Date(2024, 3, 15), ws.Cells(3, 1).Value)
        ' A2 was cleared, yet the range still spans A1:B3 because A3 and B3 hold values.
        Assert.Equal("$A$1:$B$3", ws.UsedRange.Address)

        ' The "Sheet1!" prefix scopes the name to Sheet1: only that sheet's Names counts it, and
        ' it is saved with LocalSheetId 0, the sheet's position.
        ws.SetRangeDotName(ws.Range("A1", "B2"), "Sheet1!Block")
        Dim app As New MIMEBEX.Application() With {.ActiveWorkbook = wb}
        Assert.Equal("$A$1:$B$2", app("Block").Address)
        Assert.Equal("Sheet1", app("Block").Worksheet.Name)
        Assert.Equal(1, ws.Names.Count)
        Assert.Equal(0, wb.Sheets("Sheet2").Names.Count)
        ' Looking up a name that was never defined throws rather than returning Nothing.
        Assert.Throws(Of Exception)(Function() app("Missing"))

        wb.BuiltinDocumentProperties("Title").Value = "Quarter"
        ' Property names match without regard to case, so "author" and "title" reach Author and
        ' Title.
        wb.BuiltinDocumentProperties("author").Value = "Ann"
        Assert.Equal("Quarter", wb.BuiltinDocumentProperties("title").Value)
        ' "Subject" has no element in the template's core properties, and asking for it throws.
        Assert.Throws(Of Exception)(Function() wb.BuiltinDocumentProperties("Subject"))
        ' Hiding saves the sheet with state Hidden; the visible sheet is saved with no State
        ' attribute at all.
        wb.Sheets("Sheet2").Visible = False
        Assert.False(wb.Sheets("Sheet2").Visible)
        Assert.True(ws.Visible)
        wb.Save()
        wb.Close()

        Using doc = SpreadsheetDocument.Open(bookName, False)
            ' An empty list of validator messages means the saved package passes schema
            ' validation.
            Assert.Empty(New OpenXmlValidator().Validate(doc).Select(Function(e) e.Description))
            ' The workbook's document type is a plain workbook, not the template type it was made
            ' from.
            Assert.Equal(SpreadsheetDocumentType.Workbook, doc.DocumentType)
            ' Text is stored as an inline string, so it is read from InlineString, not from a
            ' shared string table.
            Assert.Equal("Total", CellOf(doc, "rId1", "A1").InlineString.Text.Text)
            Assert.Equal("12.5", CellOf(doc, "rId1", "B1").CellValue.Text)
            ' 45366.5 is the OLE Automation serial for the date written above: 45366 for the day,
            ' plus 0.5 for noon.
            Assert.Equal("45366.5", CellOf(doc, "rId1", "B3").CellValue.Text)
            Assert.Null(CellOf(doc, "rId1", "A2"))
            Assert.Equal("B1*2", CellOf(doc, "rId1", "B2").CellFormula.Text)
            Dim dateCell = CellOf(doc, "rId1", "A3")
            Assert.Equal(New Date(2024, 3, 15).ToOADate().ToString(), dateCell.CellValue.Text)
            ' StyleIndex is a position in CellFormats; for the date cell that format must carry
            ' number format id 14.
            Dim fmt = CType(doc.WorkbookPart.WorkbookStylesPart.Stylesheet.CellFormats.ChildElements(CInt(dateCell.StyleIndex.Value)), S.CellFormat)
            Assert.Equal(14UI, fmt.NumberFormatId.Value)
            Dim definedName = doc.WorkbookPart.Workbook.DefinedNames.Elements(Of S.DefinedName)().Single()
            Assert.Equal("Block", definedName.Name.Value)
            Assert.Equal(0UI, definedName.LocalSheetId.Value)
            Assert.Equal("'Sheet1'!$A$1:$B$2", definedName.Text)
            Assert.Equal("Quarter", doc.PackageProperties.Title)
            Assert.Equal("Ann", doc.PackageProperties.Creator)
            Dim sheets = doc.WorkbookPart.Workbook.Sheets.Elements(Of S.Sheet)().ToList()
            Assert.Null(sheets(0).State)
            Assert.Equal(S.SheetStateValues.Hidden, sheets(1).State.Value)
        End Using
    End Sub

    <Fact>
    Public Sub CopyFromDataHolder_DataTable_ReplacesRowsFromStartRow()
        Dim bookName = mobjXL.MakeWorkbookFromTemplate(MakeTemplate("Dump.xltx", SpreadsheetDocumentType.Template), Path.Combine(mstrDir, "Dump"))
        Dim wb = mobjXL.OpenWorkbook(bookName)
        Dim ws = wb.Sheets("Sheet1")
        ws.Cells(1, 1).Value = "Name"
        ' Row 5 lies below the table's rows 2–4; it is gone after the copy at row 2, so that copy
        ' clears rows from its start row on, not only the rows it writes.
        ws.Cells(5, 1).Value = "old"
        Dim dt As New DataTable()
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Amount", GetType(Double))
        dt.Columns.Add("Paid", GetType(Boolean))
        dt.Columns.Add("Due", GetType(Date))
        dt.Rows.Add("Ann", 12.5, True, New Date(2024, 1, 31))
        dt.Rows.Add("Bob", 7.0, False, New Date(2024, 2, 29))
        ' A DBNull name is written as an empty inline string at A4, not left out.
        dt.Rows.Add(DBNull.Value, -3.25, True, New Date(2024, 3, 31))
        ws.CopyFromDataHolder(dt, 2)
        ' Only rows 7 and 8 are written here, and rows 1–4 are kept, giving the used range A1:D8.
        ws.CopyFromDataHolder(dt, 7, 2)
        Assert.Equal("$A$1:$D$8", ws.UsedRange.Address)
        wb.Save()
        wb.Close()

        Using doc = SpreadsheetDocument.Open(bookName, False)
            Assert.Empty(New OpenXmlValidator().Validate(doc).Select(Function(e) e.Description))
            Dim rows = CType(doc.WorkbookPart.GetPartById("rId1"), WorksheetPart).Worksheet.Descendants(Of S.Row)()
            ' Rows 5 and 6 have no elements at all, so nothing remains of the old row-5 value.
            Assert.Equal({1UI, 2UI, 3UI, 4UI, 7UI, 8UI}, rows.Select(Function(r) r.RowIndex.Value))
            Assert.Equal("Name", CellOf(doc, "rId1", "A1").InlineString.Text.Text)
            Assert.Equal("Bob", CellOf(doc, "rId1", "A3").InlineString.Text.Text)
            Assert.Equal("", CellOf(doc, "rId1", "A4").InlineString.Text.Text)
            Assert.Equal("-3.25", CellOf(doc, "rId1", "B4").CellValue.Text)
            ' A Boolean is stored with the Boolean data type, and False is stored as "0".
            Assert.Equal(S.CellValues.Boolean, CellOf(doc, "rId1", "C3").DataType.Value)
            Assert.Equal("0", CellOf(doc, "rId1", "C3").CellValue.Text)
            Assert.Equal(New Date(2024, 2, 29).ToOADate().ToString(), CellOf(doc, "rId1", "D3").CellValue.Text)
            ' Dates are written as OLE Automation serials and get a style index so they display as
            ' dates.
            Assert.NotNull(CellOf(doc, "rId1", "D3").StyleIndex)
            Assert.Equal("Ann", CellOf(doc, "rId1", "A7").InlineString.Text.Text)
        End Using
    End Sub

    <Fact>
    Public Sub WorkbookType_FollowsTemplate_AndChanges()
        Dim macroTemplate = MakeTemplate("Macro.xltm", SpreadsheetDocumentType.MacroEnabledTemplate)
        ' A macro-enabled template (.xltm) maps to the "xlsm" extension.
        Assert.Equal("xlsm", mobjXL.GetWorkbookExtensionFromTemplate(macroTemplate))
        Dim macroBook = mobjXL.MakeWorkbookFromTemplate(macroTemplate, Path.Combine(mstrDir, "Macro"))
        Assert.Equal(Path.Combine(mstrDir, "Macro.xlsm"), macroBook)
        ' Making a workbook a second time onto an existing file throws IOException instead of
        ' overwriting it.
        Assert.Throws(Of IOException)(Function() mobjXL.MakeWorkbookFromTemplate(macroTemplate, Path.Combine(mstrDir, "Macro")))

        Dim plainBook = mobjXL.MakeWorkbookFromTemplate(MakeTemplate("Plain.xltx", SpreadsheetDocumentType.Template), Path.Combine(mstrDir, "Plain"))
        ' Changing to a macro-enabled type renames the file to .xlsm and deletes the .xlsx
        ' original.
        Dim changed = mobjXL.ChangeWorkbookType(plainBook, SpreadsheetDocumentType.MacroEnabledWorkbook)
        Assert.Equal(Path.Combine(mstrDir, "Plain.xlsm"), changed)
        Assert.False(File.Exists(plainBook))
        Using doc = SpreadsheetDocument.Open(changed, False)
            Assert.Equal(SpreadsheetDocumentType.MacroEnabledWorkbook, doc.DocumentType)
        End Using
        ' a type whose extension the file already has keeps its name
        Assert.Equal(macroBook, mobjXL.ChangeWorkbookType(macroBook, SpreadsheetDocumentType.MacroEnabledWorkbook))
        Using doc = SpreadsheetDocument.Open(macroBook, False)
            Assert.Equal(SpreadsheetDocumentType.MacroEnabledWorkbook, doc.DocumentType)
        End Using
    End Sub

    <Fact>
    Public Sub GetNewAppDomainInstance_WorksThroughAProxy()
        ' The returned instance lives in another AppDomain and is reached only through a
        ' transparent proxy, so calls work until its domain is unloaded.
        Dim other = mobjXL.GetNewAppDomainInstance()
        Assert.True(System.Runtime.Remoting.RemotingServices.IsTransparentProxy(other))
        Assert.Equal("xlsx", other.GetWorkbookExtensionFromTemplate(MakeTemplate("Other.xltx", SpreadsheetDocumentType.Template)))
        ' Close unloads the domain, so the proxy no longer reaches an instance.
        mobjXL.Close()
        Assert.Throws(Of AppDomainUnloadedException)(Sub() other.GetWorkbookExtensionFromTemplate(MakeTemplate("Third.xltx", SpreadsheetDocumentType.Template)))
    End Sub

End Class
