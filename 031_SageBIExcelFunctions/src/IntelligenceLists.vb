' Shows a green-styled list of text rows, with per-row drag payloads, clearing, and a height that
' fits all rows. Clicks and item selections on the inner list are both re-raised as this control's
' Click, so a host handles one event for either. Selecting a row triggers nothing beyond that
' Click.
Imports System.Windows.Forms
Imports System.Drawing

Friend Class IntelligenceLists

    Public Enum ListsRows
        AccountCategories
        AccountGroups
        AccountTypes
        BudgetCodes
        MainAccounts
        Accounts
    End Enum

    Private _defaultcolor As Color = Color.FromArgb(0, 157, 24)

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        metlstLists.ScrollBarColor = _defaultcolor
        metlstLists.RowBorderColor = _defaultcolor
        metlstLists.RowTextColor = _defaultcolor

        metlstLists.RowMouseHoverColor = Color.FromArgb(0, 190, 27)
        metlstLists.BorderColor = _defaultcolor
        metlstLists.RowCursor = Cursors.Hand
        metlstLists.NoBorder = True

    End Sub

    Public Sub ClearList()
        metlstLists.ClearRows()
    End Sub

    Public Sub AddRow(ByVal listItemText As String)
        metlstLists.AddRow(listItemText, Guid.NewGuid.ToString, "", False)
    End Sub

    Public Sub SetListsRowDragData(ByVal rowNumber As Integer, ByVal dragData As String)
        Dim mobjRow As MetroStyleListItem = metlstLists.GetRow(rowNumber)
        mobjRow.DragData = dragData
    End Sub

    Public Sub SetMissingAccountsRowDragData(ByVal rowNumber As Integer, ByVal dragData As String)
        ' Sets a row's drag data in the same list and in the same way as SetListsRowDragData.
        Dim mobjRow As MetroStyleListItem = metlstLists.GetRow(rowNumber)
        mobjRow.DragData = dragData
    End Sub

    Private Sub metlstLists_Click(sender As Object, e As EventArgs) Handles metlstLists.Click
        ' Re-raises the inner list's click as this control's own Click.
        OnClick(e)
    End Sub

    Private Sub metlstLists_ItemSelected(sender As Object, e As EventArgs) Handles metlstLists.ItemSelected
        ' A selection is reported to the host as a plain Click, with the original event arguments
        ' passed through.
        OnClick(e)
    End Sub

    Friend Function GetHeightRequiredForFullView() As Object
        ' Adds the list's Top offset to its total row height, so the host can size itself without
        ' clipping the last row.
        Return metlstLists.GetTotalRowsHeight() + metlstLists.Top
    End Function

End Class
