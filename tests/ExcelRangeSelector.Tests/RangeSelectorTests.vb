Imports Evdavia.NET.ExcelRangeSelector
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The class is also declared partial in CellPickTests, which calls the private NewBook below.
''' </summary>
Public Class RangeSelectorTests

    ''' <summary>
    ''' Each call starts its own Excel Application, and the active sheet's name is what the selector
    ''' reports back as the sheet. Quoting in the addresses is derived from that name.
    ''' </summary>
    Private Shared Function NewBook(ByVal sheetName As String) As Excel.Workbook
        Dim book = New Excel.Application().Workbooks.Add()
        book.ActiveSheet.Name = sheetName
        Return book
    End Function

    ' The job: the user picks a block in Excel, the selector shows its address, the insert button hands it on.
    <Fact>
    Public Sub PickingARangeFillsTheAddressAndHandsItOn()
        Dim book = NewBook("Sheet1")
        Dim made As String = Nothing
        Using frm As New frmRangeSelector(book)
            ' SelectionMade hands over the sheet, the address and the friendly address, joined
            ' here with "|" so a single string can be compared.
            AddHandler frm.SelectionMade, Sub(sh, addr, friendly) made = sh & "|" & addr & "|" & friendly
            frm.SelectRangeType = eRangeSelectType.eBlock
            frm.Show()
            ' A selection made in the workbook after Show updates the form through the workbook's
            ' selection event, with no button pressed. That is why RangeAddressFriendly is already
            ' filled on the next line.
            book.ActiveSheet.Range("B2:C3").Select()
            Assert.Equal("$B$2:$C$3", frm.RangeAddressFriendly)
            frm.btnSelectionComplete.PerformClick()
        End Using
        Assert.Equal("Sheet1|$B$2:$C$3|$B$2:$C$3", made)
    End Sub

    ' Typed address, friendly text, quoting of a sheet name with a space, and the re-selection of the typed range.
    <Theory>
    <InlineData(eRangeSelectType.eColumn, "My Sheet", "'My Sheet'!$C:$C", "'My Sheet'!C", "$C:$C")>
    <InlineData(eRangeSelectType.eRow, "Data", "Data!$5:$5", "Data!5", "$5:$5")>
    <InlineData(eRangeSelectType.eCell, "Data", "Data!$C$5", "Data!$C$5", "$C$5")>
    <InlineData(eRangeSelectType.eCell, "Q1-Sales", "'Q1-Sales'!$C$5", "'Q1-Sales'!$C$5", "$C$5")>
    <InlineData(eRangeSelectType.eCell, "Tom's Data", "'Tom''s Data'!$C$5", "'Tom''s Data'!$C$5", "$C$5")>
    Public Sub SelectionIsTypedNamedAndReselected(ByVal kind As eRangeSelectType, ByVal sheet As String, ByVal tag As String, ByVal text As String, ByVal reselected As String)
        Dim book = NewBook(sheet)
        Dim picks As New List(Of String)
        ' Every selection change is recorded. The expected list shows the user's block first, then
        ' the range the form selects again for its type: C5:D6 becomes $C:$C for a column, $5:$5
        ' for a row and $C$5 for a cell.
        AddHandler book.SheetSelectionChange, Sub(sh, target) picks.Add(target.Address)
        Using frm As New frmRangeSelector(book)
            frm.SelectRangeType = kind
            frm.DisplayFriendlyNames = True
            frm.WorkSheetName = sheet
            frm.Show()
            book.ActiveSheet.Range("C5:D6").Select()
            ' A sheet name with a space, a hyphen or an apostrophe is quoted, and an apostrophe
            ' inside it is doubled: "Tom's Data" gives 'Tom''s Data'!$C$5. "Data" stays unquoted.
            Assert.Equal(tag, frm.RangeAddress)
            Assert.Equal(text, frm.RangeAddressFriendly)
        End Using
        Assert.Equal({"$C$5:$D$6", reselected}, picks.ToArray())
    End Sub

    <Fact>
    Public Sub AnInactiveSelectorIgnoresSelections()
        Dim book = NewBook("Sheet1")
        Using frm As New frmRangeSelector(book)
            frm.SelectRangeType = eRangeSelectType.eBlock
            frm.Show()
            book.ActiveSheet.Range("A1").Select()
            ' cmdActive stops the form from following selections, so the later B2 pick is ignored
            ' and the address stays $A$1.
            frm.cmdActive.PerformClick()
            book.ActiveSheet.Range("B2").Select()
            Assert.Equal("$A$1", frm.RangeAddressFriendly)
        End Using
    End Sub

    ' Closing the selector is a cancel only while no selection has been handed on.
    <Theory>
    <InlineData(False, "cancelled")>
    <InlineData(True, "made Sheet1")>
    Public Sub ClosingCancelsOnlyBeforeASelection(ByVal complete As Boolean, ByVal expected As String)
        Dim book = NewBook("Sheet1")
        Dim seen As New List(Of String)
        Using sel As New RangeSelector
            AddHandler sel.SelectionMade, Sub(sh, addr, friendly) seen.Add("made " & sh)
            AddHandler sel.UserCancelled, Sub() seen.Add("cancelled")
            sel.UserSelectRange(book)
            ' UserSelectRange opens the form itself, so the test finds it as the last open
            ' frmRangeSelector.
            Dim frm = System.Windows.Forms.Application.OpenForms.OfType(Of frmRangeSelector)().Last()
            If complete Then frm.btnSelectionComplete.PerformClick()
            frm.Close()
        End Using
        ' Exactly one event is expected. Closing without completing raises UserCancelled, while
        ' closing after the insert button raises only SelectionMade.
        Assert.Equal({expected}, seen.ToArray())
    End Sub
End Class
