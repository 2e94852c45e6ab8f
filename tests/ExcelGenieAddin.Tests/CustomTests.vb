Imports System.IO
Imports ExcelGenieEvdaviaAddin
Imports System.Windows.Forms
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

' 028 is the plug-in that the layout add-in (010) makes with New Custom and calls late-bound; these tests call it
' the same way on workbook files written and read back through the Excel stand-in.
Public Class CustomTests
    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ExcelGenieAddinTests")

    ''' <summary>Sheet1 from rows of cells, a name for each column (rows 1 to 50), the extra parts, saved and opened again.</summary>
    Private Shared Function Book(ByVal file As String, ByVal rows As Object()(), ByVal columnSetXml As String, ParamArray props As String()) As Object
        Dim app As New Excel.Application()
        Dim wb = app.Workbooks.Add()
        Dim ws = CType(wb.Worksheets(1), Excel.Worksheet)
        ws.Name = "Sheet1"
        For r = 0 To rows.Length - 1
            For c = 0 To rows(r).Length - 1
                ws.Cells(r + 1, c + 1).Value = rows(r)(c)
            Next
        Next
        For c = 0 To rows(0).Length - 1
            Dim col = ChrW(65 + c)
            wb.Names.Add(rows(0)(c), "=Sheet1!$" & col & "$1:$" & col & "$50")
        Next
        If columnSetXml IsNot Nothing Then wb.CustomXMLParts.Add(columnSetXml)
        For i = 0 To props.Length - 1 Step 2
            wb.CustomDocumentProperties.Add(props(i), False, 4, props(i + 1))
        Next
        Directory.CreateDirectory(Folder)
        Dim full = Path.Combine(Folder, file)
        wb.SaveAs(full)
        wb.Close()
        Return app.Workbooks.Open(full)
    End Function

    Private Shared Function Column(ByVal wb As Object, ByVal letter As String, ByVal last As Integer) As String()
        Return Enumerable.Range(1, last).Select(Function(r) CStr(wb.Worksheets(1).Range(letter & r).Formula)).ToArray()
    End Function

    Private Shared ReadOnly Ledger As Object()() = {
        New Object() {"Account", "Type", "Amount", "Company"},
        New Object() {"1000", "A", 100, "X"},
        New Object() {"2000", "R", 50, "X"},
        New Object() {"3000", "R", 70, "Y"},
        New Object() {"4000", "E", 20, "Y"}}

    Private Shared Function RetincRules(ByVal grouping As String) As String
        Return "<ColumnSet><identifiercolumns><column name=""Account""/></identifiercolumns>" &
            "<datacolumns><column name=""Amount""/></datacolumns>" &
            "<commonreportvariables><variable name=""@@PROFIT"" calculation=""SUM(Amount)""/></commonreportvariables>" &
            "<virtualrows><row newrowforeverydistinctvalueincolumn=""" & grouping & """><cells>" &
            "<cell columnname=""Account"" value=""RETINC""/><cell columnname=""AM*"" valuecalc=""-@@PROFIT""/></cells></row></virtualrows>" &
            "<modifycells><cell updatecolumnname=""amount"" setvalue=""Sheet1!C4-@@PROFIT""/></modifycells></ColumnSet>"
    End Function

    ' The job: one retained income row goes in above the first "R" row, a copy of it holding the virtual row's
    ' values and formulas; the original row below gets the cell change, its sheet prefix taken off.
    <Fact>
    Public Sub FinaliseRETINCInsertsTheRetainedIncomeRowOnce()
        Dim wb = Book("retinc.xlsx", Ledger, RetincRules(""))
        Dim plugin As Object = New Custom()
        Assert.Equal("", plugin.FinaliseRETINC(wb, Nothing))
        Assert.Equal({"Account", "1000", "RETINC", "2000", "3000", "4000"}, Column(wb, "A", 6))
        Assert.Equal({"Type", "A", "R", "R", "R", "E"}, Column(wb, "B", 6))
        Assert.Equal({"Amount", "100", "=-SUM(Amount)", "=C4-SUM(Amount)", "70", "20"}, Column(wb, "C", 6))
        ' a second run finds RETINC and leaves the sheet as it is
        Assert.Equal("", plugin.FinaliseRETINC(wb, Nothing))
        Assert.Equal("4000", CStr(wb.Worksheets(1).Range("A6").Value))
        Assert.Null(wb.Worksheets(1).Range("A7").Value)
    End Sub

    ' With a grouping column, the first "R" row of each group gets its own row; later rows move down as rows go in.
    <Fact>
    Public Sub FinaliseRETINCAddsOneRowPerGroup()
        Dim wb = Book("retincgroups.xlsx", Ledger, RetincRules("Company"))
        Assert.Equal("", New Custom().FinaliseRETINC(wb, Nothing))
        Assert.Equal({"Account", "1000", "RETINC", "2000", "RETINC", "3000", "4000"}, Column(wb, "A", 7))
        Assert.Equal({"Company", "X", "X", "X", "Y", "Y", "Y"}, Column(wb, "D", 7))
    End Sub

    ' No column set (no virtual rows) or no "R" row: nothing changes; no "Type" name: the failure comes back as text.
    <Fact>
    Public Sub FinaliseRETINCLeavesOrRefusesSheetsItCannotUse()
        Dim plain = Book("plain.xlsx", Ledger, Nothing)
        Assert.Equal("", New Custom().FinaliseRETINC(plain, Nothing))
        Dim noR = Book("nor.xlsx", Ledger.Take(2).ToArray(), RetincRules(""))
        Assert.Equal("", New Custom().FinaliseRETINC(noR, Nothing))
        Assert.Equal({"Account", "1000", ""}, Column(noR, "A", 3))
    End Sub

    ' Texts come from BIRES\<language>\Designer.dat beside the program that the workbook names (a CSV file of type,
    ' key, text); the failure without a "Type" name comes back in that language.
    <Fact>
    Public Sub TextsComeFromTheWorkbooksLanguageFile()
        Dim res = Path.Combine(Folder, "BIRES", "fr")
        Directory.CreateDirectory(res)
        File.WriteAllText(Path.Combine(res, "Designer.dat"),
            "STRING,EXCELGENIEEVDAVIAADDIN_CUSTOM_FINALISERETINC_NAMED_RANGE_DOESNT_EXIST,""La plage nommée """"Type"""" n'existe pas""" & vbCrLf)
        Dim noType = Book("notype.xlsx", Ledger.Select(Function(r) New Object() {r(0), r(2), r(3)}).ToArray(), RetincRules(""))
        noType.Names.Add("ENG_BI_EXE_FULL_PATH", "=""" & Folder & "\bi.exe""")
        noType.Names.Add("ENG_BI_LANG_CODE", "=""fr""")
        Assert.Equal("[FAIL]: La plage nommée ""Type"" n'existe pas", New Custom().FinaliseRETINC(noType, Nothing))
    End Sub

    Private Shared ReadOnly Categories As Object()() = {
        New Object() {"Account", "Category"},
        New Object() {"1000", "Sales"},
        New Object() {"2000", "Sales"},
        New Object() {"3000", "Wages"}}

    Private Const Mappings As String = "g1<-!----!---!-->Sales" & vbCrLf & "g2<-!----!---!-->Wages"

    Private Shared Function MappedBook(ByVal file As String, ByVal rows As Object()()) As Object
        Dim wb = Book(file, rows, Nothing, "EvdaviaMapper_CategoryItem1", "g1<|>Income", "EvdaviaMapper_CategoryItem2", "g2<|>Expenses",
                      "ExcelGenieAccountCategories0", Mappings)
        wb.Names.Add("RawData", "=Sheet1!$A$1:$B$" & rows.Length)
        Return wb
    End Function

    ' The job (both entries): every category is mapped, so no screen shows; the new column beside the data gets
    ' each row's group, and the mapping is written back into the document properties.
    <Theory>
    <InlineData("MapAccountCategories")>
    <InlineData("MapAccountCategoriesCust")>
    Public Sub MappedCategoriesFillTheGroupColumn(ByVal entry As String)
        Dim wb = MappedBook(entry & ".xlsx", Categories)
        Assert.Equal("", CallByName(New Custom(), entry, CallType.Method, wb, Nothing, "Category", "ReportGroup", 1))
        Assert.Equal({"ReportGroup", "Income", "Income", "Expenses"}, Column(wb, "C", 4))
        Assert.Equal("Sheet1!ReportGroup", wb.Worksheets(1).Names(1).Name)
        wb.Save()
        Dim props = wb.Application.Workbooks.Open(wb.FullName).CustomDocumentProperties
        Assert.Equal("Category", props("EvdaviaMapper_MapColumnName").Value)
        Assert.Equal("ReportGroup", props("EvdaviaMapper_NewColumnMappedName").Value)
        Assert.Equal("g2<|>Expenses", props("EvdaviaMapper_CategoryItem2").Value)
        Assert.Equal(Mappings, props("ExcelGenieAccountCategories0").Value)
    End Sub

    ' A category not yet mapped brings up the mapping screen, listing it as unmapped; Cancel leaves the groups and
    ' the properties as they were.
    <Fact>
    Public Sub AnUnmappedCategoryShowsTheScreenAndCancelKeepsAll()
        Dim wb = MappedBook("unmapped.xlsx", Categories.Concat({New Object() {"4000", "Travel"}}).ToArray())
        Dim listed As String() = Nothing
        Dim cancel As EventHandler = Sub(s, e)
                                         For Each f In Application.OpenForms.OfType(Of frmMAPDATA).ToArray()
                                             listed = f.lvwUnmapped.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray()
                                             f.cmdCancel.PerformClick()
                                         Next
                                     End Sub
        AddHandler Application.Idle, cancel
        Try
            Assert.Equal("", New Custom().MapAccountCategories(wb, Nothing, "Category", "ReportGroup", 1))
        Finally
            RemoveHandler Application.Idle, cancel
        End Try
        Assert.Equal({"Travel"}, listed)
        Assert.Equal({"ReportGroup", "", ""}, Column(wb, "C", 3))
        Assert.Equal(3, wb.CustomDocumentProperties.Count)
    End Sub
End Class
