Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Evdavia.NET.ReportTreeInterfaces
Imports Sage.BI.ExcelFunctions
Imports Xunit

Public Class TaskPaneTreeTests

    Private Shared Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>
    ''' The workbook's task pane lists the trees of its folder (given to the pane as the add-in does once the licence check
    ''' has passed); a click on one shows that tree's units.
    ''' </summary>
    <Fact>
    Public Sub PickingATreeInThePaneShowsItsUnits()
        Dim folder = Path.Combine(Path.GetTempPath(), "eftrees" & Guid.NewGuid().ToString("N"))
        Dim root As New ReportTreeEntity("1", "Company")
        root.AddChild(New ReportTreeEntity("2", "Sales", "4000"))
        Call New ReportTreeManager(folder).SaveReportTree(root, "Budget")
        Dim wb = Host.NewWorkbook()
        ThisAddIn.EnsureWBLoaded()
        Dim pane = CType(GetType(ThisAddIn).GetField("_itp", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), IntelligenceTaskPaneWinPhoneStyle)
        Dim errors As New List(Of Exception)
        AddHandler pane.ErrorOccurred, Sub(ex) errors.Add(ex)
        pane.SetExcelInstance(wb.Application)
        pane.SetReportingTreesPath(folder)

        Dim list = pane.ReportingTrees.metlstReportingTrees
        list.Row_Click(AllControls(list).OfType(Of MetroStyleListItem).Single(Function(row) row.Text = "Budget"), EventArgs.Empty)
        Assert.Empty(errors)
        Dim view = pane.Controls.OfType(Of IntelligenceReportingTreeViewClassic).Single()
        Assert.Equal({"Sales"}, view.tvwReportingTree.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray())
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' On a window placed 600 px down the screen, a click on the picker opens its list (header and three items) as
    ''' tall as the items need.
    ''' </summary>
    <Fact>
    Public Sub APickerOnAWindowLowOnTheScreenOpensItsWholeList()
        Using form As New Form With {.StartPosition = FormStartPosition.Manual, .Top = 600, .Height = 400}
            Dim picker As New MetroStyleDropDownPicker With {.Top = 10}
            picker.Items.AddRange({"North", "South", "East"})
            form.Controls.Add(picker)
            Dim intHeight As Integer = picker.Height
            GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(picker.lblSelectedText, {EventArgs.Empty})
            Assert.Equal(intHeight + 30 * 4 - 2, picker.Height)
        End Using
    End Sub
End Class
