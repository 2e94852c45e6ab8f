Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Evdavia.NET.ExcelPublishingUtilities
Imports Xunit

Public Class WorkbookPublisherTests

    ''' <summary>
    ''' Builds a new workbook whose "Sales" sheet holds a text, the number 120.5 and a formula
    ''' doubling it, then adds a "Costs" sheet after it. The formula lets a test tell whether a copy
    ''' kept the formula or only its value of 241.
    ''' </summary>
    Private Shared Function TwoSheetBook() As Object
        Dim app As Object = CreateObject("Excel.Application")
        Dim wb As Object = app.Workbooks.Add()
        wb.Sheets(1).Name = "Sales"
        wb.Sheets(1).Range("A1").Value = "Region"
        wb.Sheets(1).Range("B1").Value = 120.5
        wb.Sheets(1).Range("C1").Formula = "=B1*2"
        Dim costs As Object = wb.Sheets.Add(After:=wb.Sheets(1))
        costs.Name = "Costs"
        costs.Range("A1").Value = "Rent"
        Return wb
    End Function

    ''' <summary>
    ''' Lists the temp-folder files named as a 36-character GUID with one of the publisher's output
    ''' extensions. Comparing this list before and after a test shows whether any scratch file was
    ''' left behind.
    ''' </summary>
    Private Shared Function TempFiles() As String()
        Return Directory.GetFiles(Path.GetTempPath()).Where(Function(f) Regex.IsMatch(Path.GetFileName(f), "^[0-9a-f-]{36}\.(html|pdf|xlsx?|mht)$")).ToArray()
    End Function

    <Fact>
    Public Sub EveryStreamHoldsItsFormatAndLeavesNoTempFile()
        Dim before = TempFiles()
        Dim wb As Object = TwoSheetBook()
        Dim sheets As New List(Of Object) From {wb.Sheets(1), wb.Sheets(2)}

        Dim html = Encoding.UTF8.GetString(WorkbookPublisher.GetHTMLStream(wb.Sheets(1)))
        Assert.Contains("<td>Region</td>", html)
        Assert.StartsWith("%PDF", Encoding.ASCII.GetString(WorkbookPublisher.GetPDFStream(wb.Sheets(2))))
        Dim mht = Encoding.ASCII.GetString(WorkbookPublisher.GetMHTStream(sheets))
        Assert.Contains("multipart/related", mht)
        ' The XLS stream is checked only by its first four bytes against a fixed signature. The
        ' XLSX stream must start with "PK", the ZIP package header.
        Assert.Equal(New Byte() {&HD0, &HCF, &H11, &HE0}, WorkbookPublisher.GetXLSStream(sheets).Take(4).ToArray())
        Assert.Equal("PK", Encoding.ASCII.GetString(WorkbookPublisher.GetXLSXStream(sheets), 0, 2))

        ' After all five streams, the publisher must have removed its scratch files, closed any
        ' extra workbook it opened and left calculation set to automatic.
        Assert.Equal(before, TempFiles())
        Assert.Equal(1, wb.Application.Workbooks.Count)
        Assert.Equal(Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationAutomatic, wb.Application.Calculation)
    End Sub

    <Theory>
    <InlineData(True, False)>
    <InlineData(False, True)>
    Public Sub ChangeFormulaeToValuesDecidesWhatTheCopyKeeps(change As Boolean, keepsFormula As Boolean)
        Dim wb As Object = TwoSheetBook()
        Dim target As String = Path.Combine(Path.GetTempPath(), "publish-" & Guid.NewGuid().ToString() & ".xlsx")
        ' ChangeFormulaeToValues is shared across tests, so it is set back to True in Finally.
        ' When it is True, the copied C1 holds the value 241 instead of "=B1*2". The number in B1
        ' survives either way.
        WorkbookPublisher.ChangeFormulaeToValues = change
        Try
            File.WriteAllBytes(target, WorkbookPublisher.GetXLSXStream(New List(Of Object) From {wb.Sheets(1)}))
            Dim copy As Object = wb.Application.Workbooks.Open(target)
            Assert.Equal(1, copy.Sheets.Count)
            Assert.Equal(keepsFormula, CStr(copy.Sheets("Sales").Range("C1").Formula) = "=B1*2")
            Assert.Equal(120.5, copy.Sheets("Sales").Range("B1").Value)
            ' The source sheet keeps its formula whatever the setting, so the change applies only
            ' to the copy.
            Assert.Equal("=B1*2", wb.Sheets(1).Range("C1").Formula)
        Finally
            WorkbookPublisher.ChangeFormulaeToValues = True
            File.Delete(target)
        End Try
    End Sub

End Class
