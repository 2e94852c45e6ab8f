Imports Evdavia.NET.ReportTreeInterfaces
Imports Evdavia.NET.WinUI.ReportingTrees
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

Public Class PreviewFilteredDataTests

    ''' <summary>Company, account and description columns, a heading row and six accounts.</summary>
    Private Shared Function AccountsSheet() As Excel.Worksheet
        ' Each call starts its own Excel instance and workbook, and the preview receives the sheet
        ' without saving it.
        Dim sheet As Excel.Worksheet = New Excel.Application().Workbooks.Add().ActiveSheet
        ' Row 1 holds the headings and rows 2 to 7 the six accounts. Two rows matter most: 4300
        ' belongs to company C2, so Sales' C1 rule drops it; 41000 has five digits, so 4??? misses
        ' it but North's 41* takes it.
        sheet.Range("A1:C7").Value = New Object(,) {{"Company", "Account", "Description"},
            {"C1", "4100", "Sales north"}, {"C2", "4300", "Other company"}, {"C1", "4200", "Sales south"},
            {"C1", "5000", "Wages"}, {"C1", "41000", "Five digits"}, {"C1", "5500", "Rent"}}
        Return sheet
    End Function

    ''' <summary>
    ''' Reads the preview's grid, found by name at any depth among its child controls, as one
    ''' "company|account|description" string per row. The grid's blank new-entry row is skipped.
    ''' </summary>
    Private Shared Function Rows(ByVal preview As ucPreviewFilteredData) As String()
        Dim grid = CType(preview.Controls.Find("grdPreview", True).First(), DataGridView)
        Return grid.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value))).ToArray()
    End Function

    ' The job: the sheet's accounts that the unit picked in the tree takes in (its own rule for its company, its units' rules),
    ' and those of a unit whose rule is edited in the tree.
    <Fact>
    Public Sub AccountsOfTheSelectedUnitAndOfAnEditedRuleAreShown()
        Dim root As New ReportTreeEntity("1", "Company")
        Dim sales As New ReportTreeEntity("2", "Sales", "4???") With {.CompanyCode = "C1"}
        root.AddChild(sales)
        sales.AddChild(New ReportTreeEntity("3", "North", "41*"))
        ' Each address names the heading cell of the company, account or description column laid
        ' out by AccountsSheet.
        Dim info As New Evdavia.XLBI.ReportTreeInfo With {.ColumnToSimpleFilterForValue = "A1", .ColumnToApplyMatchRuleTo = "B1", .ColumnToDescribeAccount = "C1"}
        Dim tree As New ucReportingTree(root)
        Dim preview As New ucPreviewFilteredData(tree, AccountsSheet(), info)
        Using frm As New Form
            frm.Controls.Add(tree)
            frm.Controls.Add(preview)
            frm.Show()
            Dim tv = CType(tree.Controls.Find("tvReportingTree", True).First(), TreeView)
            ' Selecting Sales (4???, company C1) shows its own matches 4100 and 4200 and North's
            ' 41* matches 4100 and 41000. Each account appears once, in sheet order.
            tv.SelectedNode = tv.Nodes(0).Nodes(0)
            Assert.Equal({"C1|4100|Sales north", "C1|4200|Sales south", "C1|41000|Five digits"}, Rows(preview))

            ' Row 0 of the units grid is North, Sales' only unit, and column 4 holds its rule.
            ' After the edit the preview shows only the accounts of the new range, 5000 and 5500.
            CType(tree.Controls.Find("grdUnits", True).First(), DataGridView).Rows(0).Cells(4).Value = "5000 TO 5999"
            Assert.Equal({"C1|5000|Wages", "C1|5500|Rent"}, Rows(preview))
        End Using
    End Sub
End Class
