Imports Evdavia.NET.ExcelRangeSelector
Imports Xunit

' Part of RangeSelectorTests, so that its windows are made on the same thread as theirs.
Partial Public Class RangeSelectorTests

    ' As 010's distribution instruction form opens the picker: the cell picked comes back as the address it inserts.
    <Fact>
    Public Sub APickThroughTheSelectorGivesTheCellItInserts()
        Dim book = NewBook("Sales")
        Dim made As String = Nothing
        Using sel As New RangeSelector
            AddHandler sel.SelectionMade, Sub(sh, addr, friendly) made = "[CELLVALUE(" & sh & "!" & friendly & ")]"
            sel.UserSelectRange(book)
            book.ActiveSheet.Range("B2:C3").Select()
            Dim frm = System.Windows.Forms.Application.OpenForms.OfType(Of frmRangeSelector)().Last()
            frm.btnSelectionComplete.PerformClick()
            frm.Close()
        End Using
        Assert.Equal("[CELLVALUE(Sales!$B$2)]", made)
    End Sub
End Class
