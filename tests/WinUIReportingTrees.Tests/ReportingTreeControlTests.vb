Imports System.IO
Imports Evdavia.NET.ReportTreeInterfaces
Imports Evdavia.NET.WinUI.ReportingTrees
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

Public Class ReportingTreeControlTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path through the Guid, so tests do not
    ''' share saved trees. Dispose removes the folder.
    ''' </summary>
    Private ReadOnly mstrFolder As String = Path.Combine(Path.GetTempPath(), "uctrees-" & Guid.NewGuid.ToString)
    ''' <summary>
    ''' One host form serves each test instance. The control under test is shown in it so that its
    ''' handles exist and its events fire.
    ''' </summary>
    Private ReadOnly mfrmHost As New Form

    ''' <summary>Company > Sales (4???, company C1) > North (41*); Company > Costs (5000 TO 5999).</summary>
    Private Shared Function SampleTree() As ReportTreeEntity
        Dim root As New ReportTreeEntity("1", "Company")
        Dim sales As New ReportTreeEntity("2", "Sales", "4???") With {.CompanyCode = "C1"}
        root.AddChild(sales)
        sales.AddChild(New ReportTreeEntity("4", "North", "41*"))
        root.AddChild(New ReportTreeEntity("3", "Costs", "5000 TO 5999"))
        Return root
    End Function

    ''' <summary>
    ''' Adds the control to the shared host form and shows it. The tests call this before they reach
    ''' any inner control.
    ''' </summary>
    Private Function Show(ByVal tree As ucReportingTree) As ucReportingTree
        mfrmHost.Controls.Add(tree)
        mfrmHost.Show()
        Return tree
    End Function

    ''' <summary>
    ''' Inner controls are found by name through all child levels, and First throws if the name is
    ''' absent.
    ''' </summary>
    Private Shared Function TreeView(ByVal tree As ucReportingTree) As TreeView
        Return CType(tree.Controls.Find("tvReportingTree", True).First(), TreeView)
    End Function

    Private Shared Function Units(ByVal tree As ucReportingTree) As DataGridView
        Return CType(tree.Controls.Find("grdUnits", True).First(), DataGridView)
    End Function

    ''' <summary>
    ''' Writes SampleTree as Budget into this instance's folder and returns the manager it used, so
    ''' a test can read the saved result back.
    ''' </summary>
    Private Function SavedTree() As ReportTreeManager
        Dim manager As New ReportTreeManager(mstrFolder)
        manager.SaveReportTree(SampleTree(), "Budget")
        Return manager
    End Function

    ' The job: a tree of a .tre folder shown for picking units; the ticked units are the selections.
    <Fact>
    Public Sub TreeOfATreFolderIsShownAndTickedUnitsAreTheSelections()
        SavedTree()
        ' With False and True the tree shows check boxes and allows no edits. The path names the
        ' .tre file that SavedTree wrote.
        Dim tree = Show(New ucReportingTree(mstrFolder, Path.Combine(mstrFolder, "Budget.tre"), False, True))
        Dim tv = TreeView(tree)
        Assert.True(tv.CheckBoxes)
        Assert.False(tree.AllowEdits)
        Assert.Equal("Company", tv.Nodes(0).Text)
        Assert.Equal({"Sales", "Costs"}, tv.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        tv.Nodes(0).Nodes(1).Checked = True
        tv.Nodes(0).Nodes(0).Nodes(0).Checked = True
        ' Costs was ticked before North, yet North comes first, so here the selections follow the
        ' tree's order rather than the order of ticking.
        Assert.Equal({"North", "Costs"}, tree.UserSelections.Cast(Of ReportTreeEntity).Select(Function(u) u.Name))
    End Sub

    ' The job: editing units in the grid (the selected unit's units) and saving the tree under its name.
    <Fact>
    Public Sub EditedAndAddedUnitsAreSavedWithTheTree()
        Dim manager = SavedTree()
        ' With no controller the tree is loaded from the folder by the name Budget, without the
        ' .tre ending. True and False allow edits without check boxes.
        Dim tree = Show(New ucReportingTree(Nothing, mstrFolder, "Budget", True, False))
        Dim changed As New List(Of String)
        AddHandler tree.RuleChange, Sub(ByRef unit As ReportTreeEntity) changed.Add(unit.Name & "=" & unit.BusinessRule)
        Dim grid = Units(tree)
        ' The grid starts on the root's units. Column 1 holds a unit's name and column 4 its rule.
        Assert.Equal({"Sales", "Costs"}, grid.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells(1).Value)))

        grid.Rows(1).Cells(4).Value = "5???"
        ' Clearing the rule to DBNull raises RuleChange with an empty rule, and the unit is saved
        ' with no rule at all (Nothing).
        grid.Rows(1).Cells(4).Value = DBNull.Value
        ' A row added to the grid becomes a new unit under the root. It gets a Guid in column 0 as
        ' its ID and a node appended to the tree.
        Dim added = grid.Rows.Add()
        grid.Rows(added).Cells(1).Value = "Admin"
        grid.Rows(added).Cells(4).Value = "6*"
        Assert.Equal({"Costs=5???", "Costs=", "Admin=6*"}, changed)
        Assert.Equal("Admin", TreeView(tree).Nodes(0).Nodes(2).Text)
        tree.SaveTree()

        Dim saved = manager.GetExistingReportingTree("Budget")
        Assert.Equal({"Sales", "Costs", "Admin"}, saved.Children.Cast(Of ReportTreeEntity).Select(Function(u) u.Name))
        Assert.Null(CType(saved.Children("3"), ReportTreeEntity).BusinessRule)
        ' The root's combined rule joins its units' rules with OR and skips Costs, whose rule was
        ' cleared. North's 41* sits one level lower and is not included.
        Assert.Equal("4??? OR 6*", saved.BusinessRules())
        Assert.Equal(Guid.Parse(grid.Rows(added).Cells(0).Value).ToString, saved.Children.Last().ID)
    End Sub

    ' The distribution button hands on the unit's row; the list picked comes back into the unit.
    <Fact>
    Public Sub DistributionButtonGivesTheRowAndTheListPickedIsKept()
        Dim manager = SavedTree()
        ' Here the name carries its .tre ending, and the tree is still saved and read back as
        ' Budget.
        Dim tree = Show(New ucReportingTree(Nothing, mstrFolder, "Budget.tre", True, False))
        Dim clicked As String() = Nothing
        AddHandler tree.ButtonCellClicked, Sub(e) clicked = e
        Dim grid = Units(tree)
        ' OnCellContentClick is protected, so it is called through Invoke. Column 6 of row 0 is
        ' Sales' distribution button.
        Invoke(grid, "OnCellContentClick", New DataGridViewCellEventArgs(6, 0))
        ' The event hands over the row's cells as strings: ID, name, company at index 3 and rule
        ' at index 4, with 2 and 5 empty. The last item is the number passed back to
        ' UpdateDistributionListCell.
        Assert.Equal({"2", "Sales", "", "C1", "4???", "", "0"}, clicked)
        tree.UpdateDistributionListCell(CInt(clicked(6)), "Monthly; Board")
        tree.SaveTree()
        Assert.Equal("Monthly; Board", CType(manager.GetExistingReportingTree("Budget").Children("2"), ReportTreeEntity).DistributionDirective)
    End Sub

    ' With no folder the trees are the controller's (here kept in a workbook); a tree not stored yet starts as one unit.
    <Fact>
    Public Sub WithoutAFolderTheControllersManagerKeepsTheTree()
        Dim book = New Excel.Application().Workbooks.Add()
        Dim controller As New Controller With {.ReportTreeManager = New ReportTreeManager(book)}
        ' An empty folder makes the tree use the controller's manager. Regions is not stored yet,
        ' so the tree starts as a single root named Regions.
        Dim tree = Show(New ucReportingTree(controller, "", "Regions", True, False))
        Assert.Equal("Regions", TreeView(tree).Nodes(0).Text)
        Units(tree).Rows(Units(tree).Rows.Add()).Cells(1).Value = "East"
        tree.SaveTree()
        ' A fresh manager over the same workbook finds the saved tree, which shows it was written
        ' into the workbook.
        Dim saved = New ReportTreeManager(book).GetExistingReportingTree("Regions")
        Assert.Equal("East", saved.Children.Cast(Of ReportTreeEntity).Single().Name)
    End Sub

    ' A unit dragged onto another goes under it, never under itself or one of its own units; a deleted row's unit leaves the tree.
    <Fact>
    Public Sub UnitsAreMovedByDraggingAndRemovedWithTheirRow()
        Dim manager = SavedTree()
        Dim tree = Show(New ucReportingTree(Nothing, mstrFolder, "Budget", True, False))
        Dim tv = TreeView(tree)
        Dim drop = Sub(node As TreeNode, target As TreeNode)
                       ' DragEventArgs carries screen coordinates, so a point two pixels inside
                       ' the target's bounds is converted from tree view coordinates.
                       Dim at = tv.PointToScreen(New Drawing.Point(target.Bounds.X + 2, target.Bounds.Y + 2))
                       Invoke(tv, "OnDragDrop", New DragEventArgs(New DataObject(node), 0, at.X, at.Y, DragDropEffects.Move, DragDropEffects.Move))
                   End Sub
        Dim sales = tv.Nodes(0).Nodes(0), costs = tv.Nodes(0).Nodes(1)
        ' Dropping Sales onto its own unit North is refused. The next drop moves North under
        ' Costs, which leaves Sales without units.
        drop(sales, sales.Nodes(0))
        drop(sales.Nodes(0), costs)
        Assert.Equal({"Costs"}, tv.Nodes(0).Nodes.Cast(Of TreeNode).Where(Function(n) n.Nodes.Count > 0).Select(Function(n) n.Text))
        Assert.Same(costs, tv.SelectedNode)
        tv.SelectedNode = tv.Nodes(0)
        ' With the root selected the grid lists Sales and then Costs, so deleting row 0 takes
        ' Sales out of the tree.
        Invoke(Units(tree), "OnUserDeletingRow", New DataGridViewRowCancelEventArgs(Units(tree).Rows(0)))
        tree.SaveTree()
        Dim saved = manager.GetExistingReportingTree("Budget")
        Dim onlyCosts = CType(saved.Children.Single(), ReportTreeEntity)
        Assert.Equal("North", onlyCosts.Children.Cast(Of ReportTreeEntity).Single().Name)
    End Sub

    ''' <summary>
    ''' Calls a non-public instance method by name. The lookup matches the exact runtime type of the
    ''' single argument, which picks the right overload.
    ''' </summary>
    Private Shared Sub Invoke(ByVal target As Control, ByVal method As String, ByVal e As EventArgs)
        target.GetType().GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(target, {e})
    End Sub

    ''' <summary>
    ''' Minimal controller object. The test shows that when no folder is given, the tree's trees are
    ''' kept by this object's ReportTreeManager.
    ''' </summary>
    Public Class Controller
        Public Property ReportTreeManager As ReportTreeManager
    End Class

    ''' <summary>
    ''' xUnit calls Dispose after each test on that test's own instance. It closes the host form and
    ''' deletes the folder together with its trees.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mfrmHost.Dispose()
        If Directory.Exists(mstrFolder) Then Directory.Delete(mstrFolder, True)
    End Sub
End Class
