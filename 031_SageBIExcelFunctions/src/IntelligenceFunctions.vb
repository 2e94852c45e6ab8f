' Gives a list control one blue color scheme and hand cursor, then lets callers fill it with text
' rows, attach a drag payload to a row by its number, clear it, and ask how tall the host must be
' to show every row.
Imports System.Windows.Forms
Imports System.Drawing

Friend Class IntelligenceFunctions

    Private _defaultcolor As Color = Color.FromArgb(38, 118, 234)

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        metlstFunctions.ScrollBarColor = _defaultcolor
        metlstFunctions.RowBorderColor = _defaultcolor
        metlstFunctions.RowTextColor = _defaultcolor
        metlstFunctions.RowCursor = Cursors.Hand

        metlstFunctions.RowMouseHoverColor = Color.FromArgb(45, 136, 239)
        metlstFunctions.BorderColor = _defaultcolor
        metlstFunctions.NoBorder = True

    End Sub

    Public Sub SetFunctionsRowDragData(ByVal rowNumber As Integer, ByVal dragData As String)
        Dim mobjRow As MetroStyleListItem = metlstFunctions.GetRow(rowNumber)
        mobjRow.DragData = dragData
    End Sub

    Friend Function GetHeightRequiredForFullView() As Object
        ' The height is the list's offset from the top of this control plus the height of all its
        ' rows, so a list at Top 12 with rows totalling 180 needs 192.
        Return metlstFunctions.GetTotalRowsHeight() + metlstFunctions.Top
    End Function

    Public Sub AddRow(ByVal listItemText As String)
        ' A new GUID string is generated on every call, so two rows added with identical text
        ' still get different values for that argument.
        metlstFunctions.AddRow(listItemText, Guid.NewGuid.ToString, "", False)
    End Sub

    Friend Sub ClearList()
        metlstFunctions.ClearRows()
    End Sub

End Class
