Imports Evdavia.NET.ReportTreeInterfaces

''' <summary>
''' A reporting tree as a tree of units (tvReportingTree, each node's Tag its ReportTreeEntity).
''' Below it the selected unit's child units are listed; with AllowEdits they are added, edited
''' and deleted there, with AllowReArrange units are dragged under another unit, with CheckBoxes
''' units are ticked (UserSelections). SaveTree stores the tree under the name it was opened by.
''' </summary>
Public Class ucReportingTree
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Raised after a node is selected, once the grid already lists that unit's child units.
    ''' </summary>
    Public Event TreeEntitySelected(ByRef Entity As ReportTreeEntity)
    ''' <summary>
    ''' Raised after the rule cell of a unit row is edited and the unit's BusinessRule already holds
    ''' the new value.
    ''' </summary>
    Public Event RuleChange(ByRef Entity As ReportTreeEntity)
    ''' <summary>The unit row's ID, name, code, company, rule, distribution instructions and row index.</summary>
    Public Event ButtonCellClicked(ByVal e() As String)

    ''' <summary>
    ''' Grid column indexes in the order InitializeControls adds them: 0 hidden ID, 1 name, 2 code,
    ''' 3 company, 4 rule, 5 distribution, 6 button. FillGrid's Rows.Add and the Select Case in
    ''' CellValueChanged both rely on this order.
    ''' </summary>
    Private Const COL_RULE As Integer = 4
    Private Const COL_DISTRIBUTION As Integer = 5
    Private Const COL_BUTTON As Integer = 6

    Private WithEvents tvReportingTree As New TreeView
    Private WithEvents grdUnits As New DataGridView
    Private splMain As New SplitContainer
    ''' <summary>
    ''' Set only by Open, so it stays Nothing when the control is built from the root-only
    ''' constructor.
    ''' </summary>
    Private mobjManager As ReportTreeManager
    ''' <summary>
    ''' The tree name without its folder or .tre extension; SaveTree stores the tree under this
    ''' name.
    ''' </summary>
    Private mstrTreeName As String
    Private mobjRoot As ReportTreeEntity
    ''' <summary>
    ''' True while code writes into the grid, so that CellValueChanged ignores those writes and only
    ''' user edits change units.
    ''' </summary>
    Private mblnFilling As Boolean

    ''' <summary>Shows the units under RootUnit, for picking one.</summary>
    Public Sub New(ByVal RootUnit As ReportTreeEntity)
        ' The controls must exist before the root's nodes are added to the tree view.
        InitializeControls()
        mobjRoot = RootUnit
        tvReportingTree.Nodes.Add(NewNode(mobjRoot))
        tvReportingTree.ExpandAll()
    End Sub

    ''' <summary>The tree TreeName ("Sales", "Sales.tre" or a path to it) of the .tre folder TreesPath.</summary>
    Public Sub New(ByVal TreesPath As String, ByVal TreeName As String, ByVal EditMode As Boolean, ByVal SelectMode As Boolean)
        ' Passes no controller, so the trees come from the TreesPath folder.
        Me.New(Nothing, TreesPath, TreeName, EditMode, SelectMode)
    End Sub

    ''' <summary>
    ''' As above; with no TreesPath the trees are those of the Controller's ReportTreeManager.
    ''' A tree that is not stored yet starts as a single unit named after it.
    ''' </summary>
    Public Sub New(ByVal Controller As Object, ByVal TreesPath As String, ByVal TreeName As String, ByVal EditMode As Boolean, ByVal SelectMode As Boolean)
        Open(Controller, TreesPath, TreeName, Nothing, EditMode, SelectMode)
    End Sub

    ''' <summary>A new tree, stored under NewTree's name.</summary>
    Public Sub New(ByVal Controller As Object, ByVal TreesPath As String, ByVal NewTree As ReportTreeEntity, ByVal EditMode As Boolean, ByVal SelectMode As Boolean)
        ' NewTree is used as the root as given, instead of being read from the manager.
        Open(Controller, TreesPath, NewTree.Name, NewTree, EditMode, SelectMode)
    End Sub

    Private Sub Open(ByVal controller As Object, ByVal treesPath As String, ByVal treeName As String, ByVal root As ReportTreeEntity, ByVal editMode As Boolean, ByVal selectMode As Boolean)
        InitializeControls()
        If String.IsNullOrEmpty(treesPath) Then
            ' The controller is typed as Object, so its ReportTreeManager property is reached by
            ' late binding.
            mobjManager = controller.ReportTreeManager
        Else
            mobjManager = New ReportTreeManager(treesPath)
        End If
        ' Keeps the text after the last \ or /. For example, "C:\Trees\Sales.tre" gives
        ' "Sales.tre". With neither separator, both LastIndexOf calls give -1, and -1 + 1 = 0
        ' keeps the whole name.
        mstrTreeName = treeName.Substring(Math.Max(treeName.LastIndexOf("\"c), treeName.LastIndexOf("/"c)) + 1)
        ' "Sales.TRE" becomes "Sales"; the case of the extension does not matter.
        If mstrTreeName.EndsWith(".tre", StringComparison.OrdinalIgnoreCase) Then mstrTreeName = mstrTreeName.Substring(0, mstrTreeName.Length - 4)
        ' A root passed in comes first, then a stored tree of that name, and otherwise a new unit
        ' whose ID and name are both the tree name.
        If root Is Nothing Then root = mobjManager.GetExistingReportingTree(mstrTreeName)
        If root Is Nothing Then root = New ReportTreeEntity(mstrTreeName, mstrTreeName)
        mobjRoot = root
        tvReportingTree.Nodes.Add(NewNode(mobjRoot))
        tvReportingTree.ExpandAll()
        ' Edit mode turns on both editing and rearranging together; select mode only adds the tick
        ' boxes.
        AllowEdits = editMode
        AllowReArrange = editMode
        CheckBoxes = selectMode
        ' Selecting the root raises AfterSelect, which fills the grid with the top-level units.
        If editMode Then tvReportingTree.SelectedNode = tvReportingTree.Nodes(0)
    End Sub

    ''' <summary>
    ''' The tree goes in the upper pane and the unit grid in the lower one, split horizontally.
    ''' </summary>
    Private Sub InitializeControls()
        tvReportingTree.Name = "tvReportingTree"
        tvReportingTree.Dock = DockStyle.Fill
        tvReportingTree.HideSelection = False
        grdUnits.Name = "grdUnits"
        grdUnits.Dock = DockStyle.Fill
        grdUnits.Columns.Add("colID", "ID")
        grdUnits.Columns.Add("colName", GetResValue("WINUIREPTREE_UNIT_NAME", "Unit"))
        grdUnits.Columns.Add("colCode", GetResValue("WINUIREPTREE_UNIT_CODE", "Code"))
        grdUnits.Columns.Add("colCompany", GetResValue("WINUIREPTREE_UNIT_COMPANY", "Company"))
        grdUnits.Columns.Add("colRule", GetResValue("WINUIREPTREE_UNIT_RULE", "Rule"))
        grdUnits.Columns.Add("colDistribution", GetResValue("WINUIREPTREE_UNIT_DISTRIBUTION", "Distribution Instructions"))
        ' A button column that shows "..." in every row, at index COL_BUTTON.
        grdUnits.Columns.Add(New DataGridViewButtonColumn With {.Name = "colDistributionSelect", .Text = "...", .UseColumnTextForButtonValue = True, .Width = 30})
        ' The ID column stays in the grid while hidden, so that ButtonCellClicked can still pass
        ' the ID and a new row can take the ID of its new unit.
        grdUnits.Columns(0).Visible = False
        splMain.Dock = DockStyle.Fill
        splMain.Orientation = Orientation.Horizontal
        splMain.Panel1.Controls.Add(tvReportingTree)
        splMain.Panel2.Controls.Add(grdUnits)
        Me.Controls.Add(splMain)
        Me.Size = New Size(400, 400)
    End Sub

    ''' <summary>
    ''' Builds the node and all its descendants recursively. Each node's text is the unit's name and
    ''' its Tag is the unit itself.
    ''' </summary>
    Private Function NewNode(ByVal unit As ReportTreeEntity) As TreeNode
        Dim node As New TreeNode(unit.Name)
        node.Tag = unit
        If unit.Children IsNot Nothing Then
            For Each child As ReportTreeEntity In unit.Children
                node.Nodes.Add(NewNode(child))
            Next
        End If
        Return node
    End Function

    ''' <summary>
    ''' The getter reports whether the grid pane is shown. The setter switches read-only, adding
    ''' rows, deleting rows and the pane's visibility together, so a control that cannot edit shows
    ''' the tree alone.
    ''' </summary>
    Public Property AllowEdits As Boolean
        Get
            Return Not splMain.Panel2Collapsed
        End Get
        Set(ByVal value As Boolean)
            grdUnits.ReadOnly = Not value
            grdUnits.AllowUserToAddRows = value
            grdUnits.AllowUserToDeleteRows = value
            splMain.Panel2Collapsed = Not value
        End Set
    End Property

    ''' <summary>
    ''' ItemDrag also checks this before a drag starts.
    ''' </summary>
    Public Property AllowReArrange As Boolean
        Get
            Return tvReportingTree.AllowDrop
        End Get
        Set(ByVal value As Boolean)
            tvReportingTree.AllowDrop = value
        End Set
    End Property

    Public Property CheckBoxes As Boolean
        Get
            Return tvReportingTree.CheckBoxes
        End Get
        Set(ByVal value As Boolean)
            tvReportingTree.CheckBoxes = value
        End Set
    End Property

    ''' <summary>The ticked units (ReportTreeEntity), parents before their units.</summary>
    Public ReadOnly Property UserSelections As ArrayList
        Get
            ' Walks every root node depth first, so the result is in pre-order.
            Dim list As New ArrayList
            For Each node As TreeNode In tvReportingTree.Nodes
                AddChecked(node, list)
            Next
            Return list
        End Get
    End Property

    ''' <summary>
    ''' Adds the node before its descendants. For example, a ticked root with a ticked child gives
    ''' [root, child]; an unticked parent is left out while its ticked children are still added.
    ''' </summary>
    Private Sub AddChecked(ByVal node As TreeNode, ByVal list As ArrayList)
        If node.Checked Then list.Add(node.Tag)
        For Each child As TreeNode In node.Nodes
            AddChecked(child, list)
        Next
    End Sub

    Public Sub SaveTree()
        ' Commits a cell that is still being edited, so CellValueChanged updates its unit before
        ' the tree is stored.
        grdUnits.EndEdit()
        mobjManager.SaveReportTree(mobjRoot, mstrTreeName)
    End Sub

    ''' <summary>Sets the distribution instructions of the unit in row RowIndex (as ButtonCellClicked gave it).</summary>
    Public Sub UpdateDistributionListCell(ByVal RowIndex As Integer, ByVal Value As String)
        ' The row index holds only while the grid still lists the same parent's units. Because
        ' mblnFilling is false here, the write raises CellValueChanged, which also sets the unit's
        ' DistributionDirective.
        grdUnits.Rows(RowIndex).Cells(COL_DISTRIBUTION).Value = Value
    End Sub

    Private Sub tvReportingTree_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles tvReportingTree.AfterSelect
        ' Each node's Tag is the ReportTreeEntity that NewNode put there.
        Dim unit As ReportTreeEntity = CType(e.Node.Tag, ReportTreeEntity)
        FillGrid()
        RaiseEvent TreeEntitySelected(unit)
    End Sub

    Private Sub FillGrid()
        ' The flag stops Rows.Clear and Rows.Add from feeding values back into the units.
        mblnFilling = True
        grdUnits.Rows.Clear()
        ' A node must be selected here. FillGrid runs only from AfterSelect and after a drop that
        ' sets SelectedNode.
        Dim parent As ReportTreeEntity = CType(tvReportingTree.SelectedNode.Tag, ReportTreeEntity)
        If parent.Children IsNot Nothing Then
            For Each unit As ReportTreeEntity In parent.Children
                ' Each row keeps its unit in Tag. The grid's empty new-row placeholder has no Tag,
                ' and CellValueChanged and CellContentClick check for that.
                grdUnits.Rows(grdUnits.Rows.Add(unit.ID, unit.Name, unit.Code, unit.CompanyCode, unit.BusinessRule, unit.DistributionDirective)).Tag = unit
            Next
        End If
        mblnFilling = False
    End Sub

    ''' <summary>
    ''' Searches only the direct children of parent, which are the units the grid lists for the
    ''' selected node.
    ''' </summary>
    Private Function FindNode(ByVal parent As TreeNode, ByVal unit As ReportTreeEntity) As TreeNode
        For Each node As TreeNode In parent.Nodes
            If node.Tag Is unit Then Return node
        Next
        Return Nothing
    End Function

    ''' <summary>An edited row changes its unit; the first value typed in the new row makes a new unit under the selected one.</summary>
    Private Sub grdUnits_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdUnits.CellValueChanged
        ' Ignores writes made by code and header cells, whose RowIndex is -1.
        If mblnFilling OrElse e.RowIndex < 0 Then Return
        Dim row As DataGridViewRow = grdUnits.Rows(e.RowIndex)
        Dim parentNode As TreeNode = tvReportingTree.SelectedNode
        Dim unit As ReportTreeEntity = CType(row.Tag, ReportTreeEntity)
        ' A row with no unit is the new row. It gets a unit with a fresh GUID ID and an empty
        ' name, under the selected unit and with its own node. The ID is then written back with
        ' the flag set, so that write does not enter this handler again.
        If unit Is Nothing Then
            unit = New ReportTreeEntity(Guid.NewGuid.ToString, "")
            CType(parentNode.Tag, ReportTreeEntity).AddChild(unit)
            row.Tag = unit
            parentNode.Nodes.Add(New TreeNode("") With {.Tag = unit})
            parentNode.Expand()
            mblnFilling = True
            row.Cells(0).Value = unit.ID
            mblnFilling = False
        End If
        ' A cleared cell holds DBNull: the unit's value becomes Nothing.
        Dim text As String = Nothing
        ' Only a non-empty string counts as text. An empty string or DBNull leaves it Nothing, and
        ' the name then falls back to "".
        If TypeOf row.Cells(e.ColumnIndex).Value Is String AndAlso CStr(row.Cells(e.ColumnIndex).Value) <> "" Then text = CStr(row.Cells(e.ColumnIndex).Value)
        Select Case e.ColumnIndex
            Case 1
                unit.Name = If(text, "")
                ' The tree node's text follows the unit's name.
                FindNode(parentNode, unit).Text = unit.Name
            Case 2
                unit.Code = text
            Case 3
                unit.CompanyCode = text
            Case COL_RULE
                unit.BusinessRule = text
                RaiseEvent RuleChange(unit)
            Case COL_DISTRIBUTION
                unit.DistributionDirective = text
        End Select
    End Sub

    Private Sub grdUnits_UserDeletingRow(ByVal sender As Object, ByVal e As DataGridViewRowCancelEventArgs) Handles grdUnits.UserDeletingRow
        Dim unit As ReportTreeEntity = CType(e.Row.Tag, ReportTreeEntity)
        ' The new-row placeholder has no unit, so there is nothing to remove.
        If unit Is Nothing Then Return
        FindNode(tvReportingTree.SelectedNode, unit).Remove()
        ' The node and the unit are both removed, which keeps the tree view and the unit tree
        ' matching.
        unit.ClearParent()
    End Sub

    Private Sub grdUnits_CellContentClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdUnits.CellContentClick
        ' Reacts only to the button column, and only on rows that already have a unit.
        If e.RowIndex < 0 OrElse e.ColumnIndex <> COL_BUTTON OrElse grdUnits.Rows(e.RowIndex).Tag Is Nothing Then Return
        ' Seven slots, 0 to COL_BUTTON. Slots 0 to 5 hold the cell values as strings, and an empty
        ' cell gives "". Slot 6 holds the row index; for example, row 2 gives "2", which
        ' UpdateDistributionListCell expects back.
        Dim values(COL_BUTTON) As String
        For i As Integer = 0 To COL_DISTRIBUTION
            values(i) = Convert.ToString(grdUnits.Rows(e.RowIndex).Cells(i).Value)
        Next
        values(COL_BUTTON) = e.RowIndex.ToString
        RaiseEvent ButtonCellClicked(values)
    End Sub

    Private Sub tvReportingTree_ItemDrag(ByVal sender As Object, ByVal e As ItemDragEventArgs) Handles tvReportingTree.ItemDrag
        ' A node with no parent is a root, so a root can never be dragged.
        If AllowReArrange AndAlso CType(e.Item, TreeNode).Parent IsNot Nothing Then DoDragDrop(e.Item, DragDropEffects.Move)
    End Sub

    Private Sub tvReportingTree_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles tvReportingTree.DragOver
        ' Accepts only data that carries a TreeNode.
        e.Effect = If(e.Data.GetDataPresent(GetType(TreeNode)), DragDropEffects.Move, DragDropEffects.None)
    End Sub

    ''' <summary>The dragged unit goes under the unit it is dropped on, unless that is the unit itself or one of its own.</summary>
    Private Sub tvReportingTree_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles tvReportingTree.DragDrop
        Dim node As TreeNode = CType(e.Data.GetData(GetType(TreeNode)), TreeNode)
        ' The drop point comes in screen coordinates and is converted to the tree view's
        ' coordinates before the hit test.
        Dim target As TreeNode = tvReportingTree.GetNodeAt(tvReportingTree.PointToClient(New Point(e.X, e.Y)))
        ' Dropping on empty space or on the node's current parent changes nothing.
        If target Is Nothing OrElse node.Parent Is target Then Return
        ' Walks up from the target. Meeting the dragged node means the target is that node or one
        ' of its descendants, and the move would put a unit under itself.
        Dim up As TreeNode = target
        Do While up IsNot Nothing
            If up Is node Then Return
            up = up.Parent
        Loop
        Dim unit As ReportTreeEntity = CType(node.Tag, ReportTreeEntity)
        ' The unit leaves its old parent before it joins the target, and the node moves the same
        ' way, so both trees stay in step.
        unit.ClearParent()
        CType(target.Tag, ReportTreeEntity).AddChild(unit)
        node.Remove()
        target.Nodes.Add(node)
        target.Expand()
        ' When the target is already selected, setting SelectedNode raises no AfterSelect, so
        ' FillGrid is called directly to refresh the grid.
        tvReportingTree.SelectedNode = target
        FillGrid()
    End Sub

End Class
