' Shows a green-styled list of layout names that can also carry drag payloads per row. Selecting a
' row sends that row's text to an RDIPCClient to generate the layout, and any reported error is
' thrown from the selection handler. Both list clicks and successful selections are re-raised as
' this control's own Click, so a container only needs to handle Click on this control.
Imports System.Windows.Forms
Imports System.Drawing
Imports Sage.BI.ExcelFunctions.RDAtoRDBridge

Friend Class IntelligenceLayouts

    Public Enum LayoutRows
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
        metlstLayouts.ScrollBarColor = _defaultcolor
        metlstLayouts.RowBorderColor = _defaultcolor
        metlstLayouts.RowTextColor = _defaultcolor

        metlstLayouts.RowMouseHoverColor = Color.FromArgb(0, 190, 27)
        metlstLayouts.BorderColor = _defaultcolor
        metlstLayouts.RowCursor = Cursors.Hand
        metlstLayouts.NoBorder = True

    End Sub

    Public Sub ClearList()
        metlstLayouts.ClearRows()
    End Sub

    Public Sub AddRow(ByVal listItemText As String)
        metlstLayouts.AddRow(listItemText, Guid.NewGuid.ToString, "", False)
    End Sub

    Public Sub SetLayoutsRowDragData(ByVal rowNumber As Integer, ByVal dragData As String)
        Dim mobjRow As MetroStyleListItem = metlstLayouts.GetRow(rowNumber)
        mobjRow.DragData = dragData
    End Sub

    Public Sub SetMissingAccountsRowDragData(ByVal rowNumber As Integer, ByVal dragData As String)
        ' Sets drag data on a row in the same list and in the same way as SetLayoutsRowDragData.
        Dim mobjRow As MetroStyleListItem = metlstLayouts.GetRow(rowNumber)
        mobjRow.DragData = dragData
    End Sub

    Private Sub metlstLayouts_Click(sender As Object, e As EventArgs) Handles metlstLayouts.Click
        ' Forwards the inner list's click as this control's Click event.
        OnClick(e)
    End Sub

    Private Sub metlstLayouts_ItemSelected(sender As Object, e As EventArgs) Handles metlstLayouts.ItemSelected
        ' The sender is the selected row item rather than the list, which is why its Text can be
        ' read as the layout to generate.
        Dim mobjMetroList As MetroStyleListItem = DirectCast(sender, MetroStyleListItem)
        Dim mRDIPCClient As New RDIPCClient
        mRDIPCClient.GenerateThisLayout(mobjMetroList.Text)
        ' Errors come back on the client's Error property rather than being thrown by
        ' GenerateThisLayout, so they must be checked and rethrown here.
        If mRDIPCClient.Error IsNot Nothing Then
            If TypeOf mRDIPCClient.Error Is TimeoutException Then
                ' A timeout is swapped for the add-in's own bridge timeout exception, while any
                ' other error is rethrown as reported.
                Throw ThisAddIn.GetRDBridgeTimeOutError()
            End If
            Throw mRDIPCClient.Error
        End If
        ' Click is raised only when generation produced no error, since every error path above
        ' throws first.
        OnClick(e)
    End Sub

    Friend Function GetHeightRequiredForFullView() As Object
        Return metlstLayouts.GetTotalRowsHeight() + metlstLayouts.Top
    End Function

End Class
