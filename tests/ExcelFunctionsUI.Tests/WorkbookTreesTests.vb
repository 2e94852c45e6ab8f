Imports System.IO
Imports Evdavia.NET.ReportTreeInterfaces
Imports Evdavia.NET.WpfUi.Publishing
Imports Sage.BI.ExcelFunctions
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

Public Class WorkbookTreesTests

    ' The tree manager's list for a controller made by name as 031's task pane makes it, with no trees folder: the workbook's trees.
    <Fact>
    Public Sub WithoutATreesFolderTheManagerListsTheWorkbooksTrees()
        Dim app As New Excel.Application()
        app.Workbooks.Add()
        Dim uiDll As String = Path.Combine(Path.GetDirectoryName(GetType(ThisAddIn).Assembly.Location), "SageBIExcelFunctionsUI.dll")
        Dim ctl As Object = Activator.CreateInstance(Reflection.Assembly.LoadFrom(uiDll).GetType("Sage.BI.ExcelFunctions.UI.ReportingTreeUIController", True),
                                                     app, "", "", New List(Of String) From {"C1"}, False, Nothing, Nothing)
        ctl.ReportTreeManager.SaveReportTree(New ReportTreeEntity("1", "Sales"), "Sales")
        ctl.ReportTreeManager.SaveReportTree(New ReportTreeEntity("1", "Costs"), "Costs")

        ' As the manager screen (frmManageReportingTrees through ucManageTrees) loads its list.
        Dim trees As New ManageTreesBackEnd()
        trees.LoadTrees(ctl.ExcelApplication.ActiveWorkbook, ctl.ReportingTreesPath)
        Assert.Equal({"Costs", "Sales"}, trees.Select(Function(t) t.Name).ToArray())
    End Sub
End Class
