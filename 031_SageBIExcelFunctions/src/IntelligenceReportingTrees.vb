' Lists the names of the available report trees and raises ReportTreeSelected with a name when its
' row is clicked. LoadTrees reads the names from a folder when a path is given, or otherwise from
' the workbook. It then sorts them and adds one row per name. The height functions report how much
' of the list is hidden or needed.
Imports Evdavia.NET.ReportTreeInterfaces
Imports Microsoft.Office.Interop

Friend Class IntelligenceReportingTrees
    Inherits System.Windows.Forms.UserControl

    Friend Event ReportTreeSelected(ByVal treeName As String)
    Private mstrReportingTreeFilesPath As String
    Private mobjReportingTreeConfigInstance As IReportingTreeConfiguration
    Private _defaultcolor As Color = Color.Black

    Friend Sub LoadTrees(ByVal treesPath As String, ByVal workbook As Excel.Workbook)
        lblNoTrees.Text = StringResourceTable.GetStringByResourceID("LABEL_TASKPANE_REPORTTREES_NOREPORTTREESCREATED")       'Bug 11681

        ' Rows are cleared first so that calling LoadTrees again replaces the list instead of
        ' appending to it.
        metlstReportingTrees.ClearRows()


        Dim treeNames As New List(Of String)()

        mstrReportingTreeFilesPath = treesPath

        Dim treeManager As ReportTreeManager

        If Not String.IsNullOrEmpty(treesPath) Then
            ' A path to a folder that does not exist returns early. The list stays empty, and the
            ' no-trees label keeps its previous visibility.
            If Not IO.Directory.Exists(treesPath) Then Return
            treeManager = New ReportTreeManager(treesPath)
        Else
            treeManager = New ReportTreeManager(workbook)
        End If

        treeNames = treeManager.GetTreeList.ToList
        treeNames.Sort()
        For Each treeName As String In treeNames
            ' Each row gets a fresh GUID as its key, so the key differs on every load. The click
            ' handler uses the row text instead.
            metlstReportingTrees.AddRow(treeName, Guid.NewGuid.ToString, "", True)
        Next

        ' The no-trees message is shown only when the source held no tree names.
        lblNoTrees.Visible = treeNames.Count = 0

    End Sub


    Friend Sub SetReportingTreeConfigInstance(ByVal reportingTreeConfigInstance As IReportingTreeConfiguration)
        mobjReportingTreeConfigInstance = reportingTreeConfigInstance
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' These are set after InitializeComponent, so they override any colours set in the
        ' designer.
        metlstReportingTrees.ScrollBarColor = _defaultcolor
        metlstReportingTrees.RowBorderColor = _defaultcolor
        metlstReportingTrees.RowTextColor = _defaultcolor
        metlstReportingTrees.RowMouseHoverColor = Color.Black
        metlstReportingTrees.BorderColor = _defaultcolor
        metlstReportingTrees.RowCursor = Cursors.Hand
        metlstReportingTrees.NoBorder = True

    End Sub

    Private Sub metlstReportingTrees_ItemSelected(ByVal sender As Object, ByVal e As System.EventArgs) Handles metlstReportingTrees.ItemSelected
        ' The sender is the clicked list item rather than the list itself, and its text is the
        ' tree name that was added in LoadTrees.
        Dim oItem As MetroStyleListItem = CType(sender, MetroStyleListItem)
        Dim treeName As String = oItem.Text
        RaiseEvent ReportTreeSelected(treeName)
    End Sub

    Friend Function GetTotalItemHeightOutOfView()
        Dim totalHeight As Integer = metlstReportingTrees.GetTotalRowsHeight() - metlstReportingTrees.Height
        ' Clamped at zero, so a list shorter than the control reports nothing out of view.
        If totalHeight < 0 Then totalHeight = 0
        Return totalHeight
    End Function

    Friend Function GetHeightRequiredForFullView()
        ' The list's top offset is added so the result covers the space above the list inside this
        ' control.
        Return metlstReportingTrees.GetTotalRowsHeight() + metlstReportingTrees.Top
    End Function

End Class
