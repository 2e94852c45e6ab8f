Imports System.IO
Imports Xunit
Imports XL = Microsoft.Office.Interop.Excel

Public Class ExcelFileTests

    ' A workbook saved by Excel (its stand-in) opened here: a name on its second sheet belongs to that sheet, and its author is read and written.
    <Fact>
    Public Sub WorkbookSavedByExcelTakesSheetNamesAndProperties()
        Dim file As String = Path.Combine(Path.GetTempPath(), "mimebex-xl-" & Guid.NewGuid().ToString("N") & ".xlsx")
        Dim xlBook As XL.Workbook = New XL.Application().Workbooks.Add()
        xlBook.Worksheets.Add(After:=xlBook.Worksheets(1))
        xlBook.Worksheets(2).Name = "Data"
        xlBook.Worksheets(2).Range("A1").Value = "Total"
        xlBook.CustomXMLParts.Add("<rows/>")
        xlBook.SaveAs(file)
        Try
            Dim wb = New MIMEBEX.ExcelOpenXML().OpenWorkbook(file)
            Dim ws = wb.Sheets("Data")
            ws.SetRangeDotName(ws.Range("A1", "B2"), "Data!Block")
            Assert.Equal(1, ws.Names.Count)
            Assert.Equal("Data", New MIMEBEX.Application() With {.ActiveWorkbook = wb}("Block").Worksheet.Name)
            Assert.Equal(Environment.UserName, wb.BuiltinDocumentProperties("Author").Value)
            wb.BuiltinDocumentProperties("Author").Value = "Ann"
            ' Excel's file has no title element yet
            wb.BuiltinDocumentProperties("Title").Value = "Quarter"
            wb.Save()
            wb.Close()
            Dim reopened = New MIMEBEX.ExcelOpenXML().OpenWorkbook(file)
            Assert.Equal({"Ann", "Quarter"}, {reopened.BuiltinDocumentProperties("Author").Value, reopened.BuiltinDocumentProperties("Title").Value})
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class
