''' <summary>
''' What-if analysis of a report sheet: its numeric columns (named by their heading, the text
''' above the first number) and its row groups (the rows sharing a label in the first column).
''' Moving a group (or one of its columns) by a percentage sets those cells to their values at the
''' start of the analysis times (1 + percentage / 100), so 0 puts them back.
''' </summary>
Public Class WhatIFAnalyzer
    Private ReadOnly mobjSheet As Object
    ''' <summary>
    ''' The value of each analyzed cell at construction, keyed "row,column" (e.g. "5,3"); every
    ''' change is worked out from this snapshot.
    ''' </summary>
    Private ReadOnly mdicOriginal As New Dictionary(Of String, Double)

    Public ReadOnly Property AnalyzableColumns As New List(Of WhatIFColumn)
    Public ReadOnly Property AnalyzableGroups As New List(Of WhatIFGrouping)

    Public Sub New(ByVal sheet As Object)
        mobjSheet = sheet
        Dim objUsed As Object = sheet.UsedRange
        Dim intFirstRow As Integer = objUsed.Row, intFirstCol As Integer = objUsed.Column
        Dim intLastRow As Integer = intFirstRow + objUsed.Rows.Count - 1, intLastCol As Integer = intFirstCol + objUsed.Columns.Count - 1
        ' The first used column holds the group labels, so scanning starts one column to its
        ' right.
        For intCol As Integer = intFirstCol + 1 To intLastCol
            Dim strHeading As String = Nothing
            For intRow As Integer = intFirstRow To intLastRow
                Dim objValue As Object = sheet.Cells(intRow, intCol).Value
                ' The scan stops at the first number; a column with no text above that number is
                ' not added.
                If TypeOf objValue Is Double Then
                    If strHeading IsNot Nothing Then AnalyzableColumns.Add(New WhatIFColumn(strHeading, intCol))
                    Exit For
                ElseIf objValue IsNot Nothing AndAlso CStr(objValue).Length > 0 Then
                    ' Later text overwrites earlier text, so the heading is the nearest text above
                    ' the first number.
                    strHeading = CStr(objValue)
                End If
            Next
        Next
        For intRow As Integer = intFirstRow To intLastRow
            Dim strLabel As String = Convert.ToString(sheet.Cells(intRow, intFirstCol).Value)
            ' Rows with an empty first-column label belong to no group.
            If strLabel.Length = 0 Then Continue For
            For Each objColumn In AnalyzableColumns
                Dim objValue As Object = sheet.Cells(intRow, objColumn.ColumnNumber).Value
                If Not TypeOf objValue Is Double Then Continue For
                ' Groups match on exact label text, so "Sales" in rows 5 and 9 makes one group
                ' with Rows {5, 9}.
                Dim objGroup As WhatIFGrouping = AnalyzableGroups.Find(Function(g) g.Description = strLabel)
                If objGroup Is Nothing Then
                    objGroup = New WhatIFGrouping(strLabel)
                    AnalyzableGroups.Add(objGroup)
                End If
                ' The loop runs once per column, so the check keeps each row listed only once.
                If Not objGroup.Rows.Contains(intRow) Then objGroup.Rows.Add(intRow)
                mdicOriginal(intRow & "," & objColumn.ColumnNumber) = CDbl(objValue)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Moves the group in every analyzable column by the same percentage.
    ''' </summary>
    Public Sub WhatIFAnalyzeGroup(ByVal grouping As WhatIFGrouping, ByVal percentage As Long)
        For Each objColumn In AnalyzableColumns
            WhatIFAnalyzeGroupColumn(grouping, objColumn, percentage)
        Next
    End Sub

    Public Sub WhatIFAnalyzeGroupColumn(ByVal grouping As WhatIFGrouping, ByVal column As WhatIFColumn, ByVal percentage As Long)
        For Each intRow In grouping.Rows
            Dim dblOriginal As Double
            ' Cells that did not hold a number at the start have no entry and are left untouched.
            If mdicOriginal.TryGetValue(intRow & "," & column.ColumnNumber, dblOriginal) Then
                ' Changes do not build on each other: a cell that started at 200 becomes 150 with
                ' -25 and 220 with 10, never 165.
                mobjSheet.Cells(intRow, column.ColumnNumber).Value = dblOriginal * (1 + percentage / 100)
            End If
        Next
    End Sub
End Class

Public Class WhatIFColumn
    Public Sub New(ByVal description As String, ByVal columnNumber As Integer)
        Me.Description = description
        Me.ColumnNumber = columnNumber
    End Sub
    Public ReadOnly Property Description As String
    Public ReadOnly Property ColumnNumber As Integer
End Class

Public Class WhatIFGrouping
    Public Sub New(ByVal description As String)
        Me.Description = description
    End Sub
    Public ReadOnly Property Description As String
    Public ReadOnly Property Rows As New List(Of Integer)
End Class
