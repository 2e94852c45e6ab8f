''' <summary>
''' The rows of a rendered report's groups, read from the sheet's row outline: a row at outline
''' level n (1 = not grouped) is a coordinate of level n. Rows inserted above the report later are
''' followed with ShiftCoords.
''' </summary>
Public Class RowGroupCoordinates
    Private ReadOnly mobjSheet As Object
    Private ReadOnly mlngDataStartRow As Long
    Private ReadOnly mblnSubtotalsAtBottom As Boolean
    Private ReadOnly mintLevels As Integer
    Private mlstCoordinates As New List(Of RowGroupCoordinate)

    ''' <summary>levels is the number of group levels; their detail rows are level levels + 1.</summary>
    Public Sub New(sheet As Object, dataStartRow As Long, subtotalsAtBottom As Boolean, levels As Integer)
        mobjSheet = sheet
        mlngDataStartRow = dataStartRow
        mblnSubtotalsAtBottom = subtotalsAtBottom
        mintLevels = levels
    End Sub

    ''' <summary>Reads the coordinates of the rows from the data start row to the last used row.</summary>
    Public Sub RefreshCoordinates()
        mlstCoordinates = New List(Of RowGroupCoordinate)
        Dim lngLastRow As Long = modExcelUtilities.GetUsedRowsIncludingUnusedFirstRows(mobjSheet)
        For lngRow As Long = mlngDataStartRow To lngLastRow
            Dim intLevel As Integer = CInt(mobjSheet.Rows(lngRow).OutlineLevel)
            mlstCoordinates.Add(New RowGroupCoordinate With {.Level = Math.Min(intLevel, mintLevels + 1), .StartRow = lngRow, .EndRow = lngRow})
        Next
    End Sub

    Public Sub ShiftCoords(rows As Long)
        For Each objCoord In mlstCoordinates
            objCoord.StartRow += rows
            objCoord.EndRow += rows
        Next
    End Sub

    Public ReadOnly Property CoordinateList As List(Of RowGroupCoordinate)
        Get
            Return mlstCoordinates
        End Get
    End Property

    ''' <summary>The coordinates of one level, top to bottom.</summary>
    Default Public ReadOnly Property Item(level As Integer) As List(Of RowGroupCoordinate)
        Get
            Return mlstCoordinates.Where(Function(c) c.Level = level).ToList
        End Get
    End Property

    ''' <summary>
    ''' The group's own row with the rows of deeper levels next to it (below it, or above it with
    ''' subtotals at the bottom), top to bottom.
    ''' </summary>
    Public Function CoordInnerCoordinateList(coord As RowGroupCoordinate) As List(Of RowGroupCoordinate)
        Dim lst As New List(Of RowGroupCoordinate) From {coord}
        Dim intIndex As Integer = mlstCoordinates.IndexOf(coord)
        Dim intStep As Integer = If(mblnSubtotalsAtBottom, -1, 1)
        Dim i As Integer = intIndex + intStep
        Do While i >= 0 AndAlso i < mlstCoordinates.Count AndAlso mlstCoordinates(i).Level > coord.Level
            lst.Add(mlstCoordinates(i))
            i += intStep
        Loop
        Return lst.OrderBy(Function(c) c.StartRow).ToList
    End Function

    ''' <summary>
    ''' The rows of a level as A1 addresses of runs of rows ("#5:#9") with columnToken (set to
    ''' "&lt;COL&gt;" when empty) in place of the column letters, batched with ExcelSafeRangeBatcher.
    ''' </summary>
    Public Function GetLevelCoordinateColumnRangeAddressesBatchesWithCOLToken(level As Integer, ByRef columnToken As String) As List(Of String)
        If String.IsNullOrEmpty(columnToken) Then columnToken = "<COL>"
        Dim objBatcher As New ExcelSafeRangeBatcher
        Dim lstRows As List(Of RowGroupCoordinate) = Item(level)
        Dim i As Integer = 0
        Do While i < lstRows.Count
            Dim j As Integer = i
            Do While j + 1 < lstRows.Count AndAlso lstRows(j + 1).StartRow = lstRows(j).EndRow + 1
                j += 1
            Loop
            objBatcher.AddRange(columnToken & lstRows(i).StartRow & ":" & columnToken & lstRows(j).EndRow)
            i = j + 1
        Loop
        Return objBatcher.RangeBatchesList
    End Function
End Class

Public Class RowGroupCoordinate
    Public Property Level As Integer
    Public Property StartRow As Long
    Public Property EndRow As Long
    ''' <summary>The row set row the coordinate shows, where the renderer knows it.</summary>
    Public Property TempTag As Object
End Class
