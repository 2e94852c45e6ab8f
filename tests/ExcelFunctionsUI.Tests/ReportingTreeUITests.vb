Imports System.IO
Imports Evdavia.NET.ReportTreeInterfaces
Imports Sage.BI.Data.MemoryDB
Imports Sage.BI.ExcelFunctions
Imports Sage.BI.ExcelFunctions.UI
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel
Imports TreeControl = Evdavia.NET.WinUI.ReportingTrees.ucReportingTree

Public Class ReportingTreeUITests
    Implements IDisposable, Sage.BI.Diagnostics.IMemoryInfo

    Private ReadOnly mstrFolder As String = Path.Combine(Path.GetTempPath(), "rtui-" & Guid.NewGuid.ToString)
    Private mintChanged As Integer

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(mstrFolder) Then Directory.Delete(mstrFolder, True)
    End Sub

    Private Function GetPercentageOfMaxRamUsed() As Long Implements Sage.BI.Diagnostics.IMemoryInfo.GetPercentageOfMaxRamUsed
        Return 10
    End Function

    Private Sub TreesChangedHandler()
        mintChanged += 1
    End Sub

    ''' <summary>Departments (company, region, department) in a report database.</summary>
    Private Function ReportDB() As Database
        Dim db As New Database(Me)
        Dim t As ITable = db.AddTable("Departments", {"Company", "Region", "Dept"}, {GetType(String), GetType(String), GetType(String)})
        For Each row In {({"C1", "North", "D1"}), ({"C1", "South", "D2"}), ({"C2", "West", "D3"}), ({"C1", "North", "D4"})}
            t.AddRow(row)
        Next
        Return db
    End Function

    Private Function NewController(ByVal app As Excel.Application, ByVal dimensional As Boolean, ByVal db As Database) As ReportingTreeUIController
        Return New ReportingTreeUIController(app, mstrFolder, Path.Combine(mstrFolder, "dist"), New List(Of String) From {"C1"}, dimensional, Nothing, db)
    End Function

    ' The job through 031's task pane: the controller made by name from SageBIExcelFunctionsUI.dll beside the add-in, with the
    ' pane's arguments, TreesChanged joined by reflection; a tree made in the tree editor (026's control on the controller's
    ' manager), renamed, copied, listed.
    <Fact>
    Public Sub ControllerMadeByNameAsTheTaskPaneDoesKeepsTheFoldersTrees()
        Dim app As New Excel.Application()
        app.Workbooks.Add()
        Dim uiDll As String = Path.Combine(Path.GetDirectoryName(GetType(ThisAddIn).Assembly.Location), "SageBIExcelFunctionsUI.dll")
        Dim ctl As Object = Activator.CreateInstance(Reflection.Assembly.LoadFrom(uiDll).GetType("Sage.BI.ExcelFunctions.UI.ReportingTreeUIController", True),
                                                     app, mstrFolder, Path.Combine(mstrFolder, "dist"), New List(Of String) From {"C1"}, False, Nothing, Nothing)
        ctl.SetAccounts(New List(Of Account) From {New Account With {.AccountNumber = "4100"}})
        Dim evt As Reflection.EventInfo = ctl.GetType().GetEvent("TreesChanged")
        evt.AddEventHandler(ctl, [Delegate].CreateDelegate(evt.EventHandlerType, Me, "TreesChangedHandler"))

        Dim editor As New TreeControl(ctl, "", New ReportTreeEntity("Sales", "Sales"), True, False)
        editor.SaveTree()
        ctl.ReportTreeManager.RenameTree("Sales", "Revenue")
        ctl.ReportTreeManager.CopyReportTree("Revenue", "Copy of Revenue")
        ctl.OnTreesChanged()

        Assert.Equal({"Copy of Revenue", "Revenue"}, CType(ctl.ReportTreeManager.TreeList(), String()).Select(Function(f) Path.GetFileNameWithoutExtension(f)).OrderBy(Function(n) n).ToArray())
        Assert.Equal(1, mintChanged)
        Assert.Equal("4100", ctl.Accounts(0).AccountNumber)
    End Sub

    ' The job of the dimensional preview: the report database rows that a unit and its units pick by "column=value,value" rules,
    ' a row picked twice listed once.
    <Fact>
    Public Sub DimensionalPreviewListsTheRowsTheUnitAndItsUnitsPick()
        Dim ctl = NewController(New Excel.Application(), True, ReportDB())
        Dim region As New ReportTreeEntity("1", "Region", "Region=North")
        region.AddChild(New ReportTreeEntity("2", "Dept", "Dept=D2,D4;Nothing=X"))
        Dim dt As DataTable = ctl.GetDimensionalReportTreeUnitPreview(region)
        Assert.Equal({"Company", "Region", "Dept"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal({"C1|North|D1", "C1|North|D4", "C1|South|D2"}, dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).OrderBy(Function(s) s).ToArray())
        Assert.Empty(ctl.GetDimensionalReportTreeUnitPreview(New ReportTreeEntity("3", "No rule")).Rows)
        Assert.Null(NewController(New Excel.Application(), True, Nothing).GetDimensionalReportTreeUnitPreview(region))
    End Sub

    ' The preview control under the tree editor (the WinForms part of the tree configuration form): picking a unit shows its rows.
    <Fact>
    Public Sub PreviewUnderTheTreeShowsThePickedUnitsRows()
        Dim ctl = NewController(New Excel.Application(), True, ReportDB())
        Dim root As New ReportTreeEntity("1", "Company")
        root.AddChild(New ReportTreeEntity("2", "West", "Region=West"))
        ctl.ReportTreeManager.SaveReportTree(root, "Regions")
        Dim tree As New TreeControl(ctl, "", "Regions", True, False)
        Dim preview As New ucPreviewFilteredData(ctl, tree)
        Using frm As New Form
            frm.Controls.Add(tree)
            frm.Controls.Add(preview)
            frm.Show()
            Dim tv = CType(tree.Controls.Find("tvReportingTree", True).First(), TreeView)
            tv.SelectedNode = tv.Nodes(0).Nodes(0)
            Assert.Equal({"C2|West|D3"}, preview.grdPreview.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value))).ToArray())
        End Using
    End Sub

    ' Deleting a distribution instruction from a unit's list: the "; " before it, else the ";" after it, else the bare name.
    <Theory>
    <InlineData("A; B; C", "B", "A; C")>
    <InlineData("A; B; C", "a", "B; C")>
    <InlineData("A.B; AxB", "A.B", "AxB")>
    <InlineData("Weekly; Monthly Sales; Monthly", "Monthly", "Weekly; Monthly Sales")>
    <InlineData("A", "A", "")>
    Public Sub InstructionIsTakenOutOfAUnitsList(ByVal list As String, ByVal name As String, ByVal expected As String)
        Dim unit As New ReportTreeEntity("1", "Unit") With {.DistributionDirective = list}
        RemoveDistFromTreeEntity(unit, name)
        Assert.Equal(expected, unit.DistributionDirective)
    End Sub

    ' Layouts that use a tree are found by its name with or without .tre in any case, and lose it when the tree is deleted.
    <Fact>
    Public Sub LayoutsUsingATreeAreFoundAndLoseIt()
        Dim app As New Excel.Application()
        Dim wb As Excel.Workbook = app.Workbooks.Add()
        For Each lay In {({"Profit", "sales.tre"}), ({"Costs", "Other.tre"}), ({"Plain", Nothing})}
            Call New Evdavia.XLBI.ReportDefinition With {.Name = lay(0), .ReportingTreeName = lay(1)}.SaveToWorkbook(wb)
        Next
        Dim ctl = NewController(app, False, Nothing)
        Assert.Equal({"Profit"}, GetLayoutsWithReportingTree(ctl, "SALES").ToArray())
        Assert.Equal({"Profit"}, GetLayoutsWithReportingTree(ctl, "Sales.tre").ToArray())
        RemoveReportingTreeFromLayouts(ctl, "Sales")
        Assert.Empty(GetLayoutsWithReportingTree(ctl, "Sales"))
        Assert.Equal("Other.tre", New Evdavia.XLBI.ReportManager(wb).GetExistingReport("Costs").ReportingTreeName)
    End Sub

    ' Distribution instructions exist only as .rul files directly in the controller's folder.
    <Fact>
    Public Sub DistributionInstructionsAreTheFoldersRulFiles()
        Dim ctl = NewController(New Excel.Application(), False, Nothing)
        Assert.False(HasDistributionInstructions(ctl))
        Directory.CreateDirectory(Path.Combine(ctl.PublishingDirectivePath, "sub"))
        File.WriteAllText(Path.Combine(ctl.PublishingDirectivePath, "sub", "Deep.rul"), "")
        Assert.False(HasDistributionInstructions(ctl))
        File.WriteAllText(Path.Combine(ctl.PublishingDirectivePath, "Monthly.rul"), "")
        Assert.True(HasDistributionInstructions(ctl))
    End Sub
End Class
