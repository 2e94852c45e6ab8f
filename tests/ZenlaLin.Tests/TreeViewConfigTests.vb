Imports System.IO
Imports Evdavia.NET.ReportTreeInterfaces
Imports Evdavia.NET.WinUI.ReportingTrees
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' 010's tree editing form (frmTreeViewConfig) on the trees folder of a workbook's repository (ENG_BI_REPOS_PATH), in
''' the add-in started as ZenlaLinTests starts it.
''' </summary>
Public Class TreeViewConfigTests

    <Fact>
    Public Sub ANewTreeIsEditedInThePanelAndSavedUnderItsName()
        ' The repository folder is only named here, not created. The workbook's ENG_BI_REPOS_PATH
        ' points at it.
        Dim strRepository As String = Path.Combine(Path.GetTempPath(), "trees-" & Guid.NewGuid.ToString("N"))
        Dim strFile As String = strRepository & ".xlsx"
        Dim made = New Excel.Application().Workbooks.Add()
        made.Names.Add("ENG_BI_REPOS_PATH", "=""" & strRepository & """")
        made.SaveAs(strFile)
        made.Close()
        ' The book is opened in the add-in's Excel, so the form reads the repository from it.
        ZenlaLinTests.App.Workbooks.Open(strFile)

        ' With True, the new tree's panel allows edits. Using disposes the form even if an
        ' assertion fails.
        Using form As New frmTreeViewConfig("Regions", True)
            form.Show()
            Dim tree = form.pnlRepTree.Controls.OfType(Of ucReportingTree).Single()
            Assert.True(tree.AllowEdits)
            form.btnSave.PerformClick()
        End Using

        ' The tree is read back from the ReportTrees folder inside the repository, under the name
        ' given to the form.
        Dim saved As ReportTreeEntity = New ReportTreeManager(Path.Combine(strRepository, "ReportTrees")).GetExistingReportingTree("Regions")
        Assert.Equal("Regions", saved.Name)
    End Sub
End Class
