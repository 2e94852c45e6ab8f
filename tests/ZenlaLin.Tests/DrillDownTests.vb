Imports System.Globalization
Imports System.IO
Imports Microsoft.Office.Core
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' 010's drill tool: the ribbon's Drill Down button and the Cell menu's item that the add-in's start adds both hand the
''' active workbook to the product's drill-down program (its stand-in PLDRILLWrapper.Connect logs what it was asked).
''' </summary>
Public Class DrillDownTests

    ''' <summary>A workbook file with the given names, opened in the add-in's Excel.</summary>
    Private Shared Function Open(ByVal host As Excel.Application, ByVal Name As String, ByVal ParamArray Names() As String) As Excel.Workbook
        Dim strFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & "-" & Name)
        Dim made = New Excel.Application().Workbooks.Add()
        For i As Integer = 0 To Names.Length - 1 Step 2
            made.Names.Add(Names(i), Names(i + 1))
        Next
        made.SaveAs(strFile)
        made.Close()
        Return host.Workbooks.Open(strFile)
    End Function

    <Fact>
    Public Sub TheDrillDownButtonAndTheCellMenuItemReachTheDrillTool()
        Dim log As String = Path.GetTempFileName()
        Dim ui = Threading.Thread.CurrentThread.CurrentUICulture
        Environment.SetEnvironmentVariable("STUB_LOG", log)
        ' Excel's UI language, which the add-in hands to the drill tool.
        Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
        Try
            Dim host = ZenlaLinTests.App
            Dim item = host.CommandBars("Cell").Controls.OfType(Of CommandBarButton).Single(Function(c) c.Caption = "Drill Down")
            Open(host, "plain.xlsx")
            Assert.False(item.Visible)
            ' A workbook of the product (its program and repository paths) shows the item.
            Dim book = Open(host, "drill.xlsx", "ENG_BI_EXE_FULL_PATH", "=""C:\BI\BIGenerator.exe""", "ENG_BI_REPOS_PATH", "=""C:\BI\Repository""")
            Assert.True(item.Visible)

            Dim sheet As Excel.Worksheet = book.Sheets(1)
            sheet.Range("B2").Formula = "=SUM(A1:A2)"
            sheet.Range("B2").Select()
            item.Execute()
            host.Macros("EvdaviaRibbon.btnDrillDown").DynamicInvoke()
            Dim asked = String.Join(vbTab, "en", book.Name, sheet.Name, "B2", "=SUM(A1:A2)")
            Assert.Equal({asked, asked}, File.ReadAllLines(log))
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = ui
            Environment.SetEnvironmentVariable("STUB_LOG", Nothing)
            File.Delete(log)
        End Try
    End Sub
End Class
