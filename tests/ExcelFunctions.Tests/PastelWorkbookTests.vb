Imports System.Reflection
Imports Sage.BI.ExcelFunctions
Imports Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration
Imports Sage.Pastel.ExcelFunctions
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' A Pastel workbook of two companies that share account numbers, as the add-in holds it once its licence check has
''' passed: the add-in meets the workbook when a function first runs in it (and refuses it: the check stays in force),
''' then the state a licensed activation leaves is set and the load steps after the store's own check read the sheets.
''' </summary>
Friend Module PastelBook
    ''' <summary>
    ''' The datasourcename and datasourcecolumn values match the sheet names and headings that
    ''' AddTable writes below. FinancialCategory and FinancialCategoryDescription both read the
    ''' Category heading. The Accounts and Companies data objects load by query from the Accounts
    ''' and Settings dimension tables.
    ''' </summary>
    Private ReadOnly Config As RDAConfiguration = RDAConfiguration.LoadFromString(
        "<configuration><datamodel><dimensiontables>" &
        "<dimensiontable name=""Accounts"" datasourcename=""Accounts""><columns><column name=""CompanyName"" datasourcecolumn=""Company"" datatype=""text"" />" &
        "<column name=""GLAccountNumber"" datasourcecolumn=""Account"" datatype=""text"" /><column name=""GLAccountDescription"" datasourcecolumn=""Description"" datatype=""text"" />" &
        "<column name=""FinancialCategory"" datasourcecolumn=""Category"" datatype=""text"" /><column name=""FinancialCategoryDescription"" datasourcecolumn=""Category"" datatype=""text"" /></columns></dimensiontable>" &
        "<dimensiontable name=""Settings"" datasourcename=""Settings""><columns><column name=""CompanyName"" datasourcecolumn=""Company"" datatype=""text"" />" &
        "<column name=""TenantCode"" datasourcecolumn=""Tenant"" datatype=""text"" /></columns></dimensiontable></dimensiontables>" &
        "<measuretables><measuretable name=""Actuals_Fin"" datasourcename=""Actuals""><dimensioncolumns><column name=""CompanyName"" datasourcecolumn=""Company"" />" &
        "<column name=""GLAccountNumber"" datasourcecolumn=""Account"" /><column name=""FiscalYear"" datasourcecolumn=""Year"" /><column name=""FiscalPeriod"" datasourcecolumn=""Period"" /></dimensioncolumns>" &
        "<measurecolumns><column name=""LedgerAmount"" datasourcecolumn=""Actual"" /><column name=""BudgetAmount"" datasourcecolumn=""Budget"" />" &
        "<column name=""OpeningBalances"" datasourcecolumn=""Opening"" /></measurecolumns></measuretable></measuretables></datamodel>" &
        "<reportingdomainmodel name=""Financials""><dataobjects><dataobject name=""Accounts""><setproperties><property name=""Company"" datasourcename=""CompanyName"" />" &
        "<property name=""AccountKey"" datasourcename=""GLAccountNumber"" /><property name=""AccountNumber"" datasourcename=""GLAccountNumber"" /></setproperties>" &
        "<loadquery><select /><columns><column name=""CompanyName"" /><column name=""GLAccountNumber"" /></columns><from table=""Accounts"" /></loadquery></dataobject>" &
        "<dataobject name=""Companies""><setproperties><property name=""Code"" datasourcename=""CompanyName"" /></setproperties>" &
        "<loadquery><select /><columns><column name=""CompanyName"" /></columns><from table=""Settings"" /></loadquery></dataobject></dataobjects></reportingdomainmodel></configuration>")

    ''' <summary>The workbook with its data sheets (one table each) and a first sheet Report holding these A1 formulas.</summary>
    Friend Function Open(ByVal ParamArray reportFormulas() As String) As Excel.Workbook
        ' Events stay off while the sheets are built, so Excel raises none for these edits. They
        ' are turned back on only after Report is active again.
        Dim wb = Host.NewWorkbook()
        Host.App.EnableEvents = False
        Dim report As Excel.Worksheet = wb.Sheets(1)
        report.Name = "Report"
        ' Formula strings go to A1, A2 and so on in argument order. With no arguments, Report
        ' stays empty.
        For i = 0 To reportFormulas.Length - 1
            report.Range("A" & (i + 1)).Value = reportFormulas(i)
        Next
        ' Both companies carry accounts 1000, 4000 and 4100. A lookup by account number alone
        ' would therefore mix them, and the tests check that each company's own description comes
        ' back.
        AddTable(wb, "Accounts", {"Company", "Account", "Description", "Category"},
                 {"C1", "1000", "Bank C1", "B"}, {"C1", "4000", "Sales C1", "I"}, {"C1", "4100", "Services C1", "I"},
                 {"C2", "1000", "Bank C2", "B"}, {"C2", "4000", "Sales C2", "I"}, {"C2", "4100", "Services C2", "I"})
        ' Worked figures: C1 account 4000 over periods 1 to 2 is 100 + 150 actual and 90 + 95 =
        ' 185 budget. C1 account 1000 carries an opening of 500 on both of its rows.
        AddTable(wb, "Actuals", {"Company", "Account", "Year", "Period", "Actual", "Budget", "Opening"},
                 {"C1", "4000", 2024, 1, 100, 90, 0}, {"C1", "4000", 2024, 2, 150, 95, 0}, {"C2", "4000", 2024, 1, 70, 60, 0},
                 {"C1", "1000", 2024, 1, 10, 0, 500}, {"C1", "1000", 2024, 2, 20, 0, 500}, {"C2", "1000", 2024, 1, 5, 0, 300})
        AddTable(wb, "Settings", {"Company", "Tenant"}, {"C1", "T1"}, {"C2", "T2"})
        ' Each Sheets.Add made the new sheet active, so Report is activated again for the tests
        ' that select its cells.
        report.Activate()
        Host.App.EnableEvents = True

        ' The store is added to the add-in's private static dictionary under the workbook's name.
        Dim store As New MemStore(wb.Name, Config)
        Dim addIn = GetType(ThisAddIn)
        CType(addIn.GetField("mdictMemStores", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Dictionary(Of String, MemStore)).Add(wb.Name, store)
        Assert.False(ThisAddIn.CurrentWorkbookIsValidForSageExcelFunctions)
        ' These private statics are written through reflection. The second holds the type that
        ' MissingAccountDetailsAreTheMissingCompanysAccountsOnly instantiates by its full name to
        ' get the missing-accounts configuration.
        addIn.GetField("_currwbisvalidforfunctions", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, True)
        addIn.GetField("_currwbrdamissingaccountsconfigtype", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, GetType(PastelFunctions))
        ' Calls a private instance method of the store by name. A misspelt name makes GetMethod
        ' return Nothing, and the call then fails with a NullReferenceException.
        Dim run = Sub(name As String, args() As Object) GetType(MemStore).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(store, args)
        ' The memory database is set up first. The loads then follow in this order: dimension
        ' tables, measure tables, then the data objects, whose load queries read the Accounts and
        ' Settings dimension tables.
        run("SetupMemDBFromDWDataModel", Nothing)
        For Each table In Config.DataModel.DimensionTables
            run("LoadDimensionTableFromExcel", {wb, table})
        Next
        For Each table In Config.DataModel.MeasureTables
            run("LoadMeasureTableFromExcel", {wb, table})
        Next
        For Each dataObject In Config.ReportingDomainModel.DomainObjects
            run("LoadDomainObjectFromExcel", {Config.ReportingDomainModel.Name, dataObject})
        Next
        store.Loaded = True
        Return wb
    End Function

    ''' <summary>
    ''' Appends a sheet named after the table at the end, writes the headings in row 1 and one row
    ''' per data array below, then makes the block an Excel table whose first row is the header.
    ''' Each data row needs at least as many entries as there are headings, or rows(r)(c) goes out
    ''' of range.
    ''' </summary>
    Friend Sub AddTable(ByVal wb As Excel.Workbook, ByVal name As String, ByVal headings() As Object, ByVal ParamArray rows()() As Object)
        Dim ws As Excel.Worksheet = wb.Sheets.Add(After:=wb.Sheets(wb.Sheets.Count))
        ws.Name = name
        ' VB array bounds are upper bounds, so this holds rows.Length + 1 rows (heading plus data)
        ' by headings.Length columns; for Settings that is 3 by 2. Assigning a 0-based array to
        ' Range.Value fills the range from its top-left cell.
        Dim cells(rows.Length, headings.Length - 1) As Object
        For c = 0 To headings.Length - 1
            cells(0, c) = headings(c)
            For r = 0 To rows.Length - 1
                cells(r + 1, c) = rows(r)(c)
            Next
        Next
        ' The range runs from A1 to the last data row and heading column, matching the array's
        ' shape; Settings gives A1:B3.
        Dim range = ws.Range(ws.Cells(1, 1), ws.Cells(rows.Length + 1, headings.Length))
        range.Value = cells
        ws.ListObjects.Add(Excel.XlListObjectSourceType.xlSrcRange, range, , Excel.XlYesNoGuess.xlYes)
    End Sub

    ''' <summary>A user's drill down on the Report cell: the sheet it adds, as rows of values (its table's heading first).</summary>
    Friend Function DrillDown(ByVal wb As Excel.Workbook, ByVal cell As String) As Object(,)
        ' The count before the drill lets the test assert that exactly one sheet was added.
        Dim count = wb.Sheets.Count
        wb.Sheets("Report").Range(cell).Select()
        ' Application.Run calls the macro DrillDown2 with the Report cell selected. The added
        ' sheet is then taken as the active one.
        Host.App.Run("DrillDown2")
        Assert.Equal(count + 1, wb.Sheets.Count)
        ' UsedRange.Value is a 1-based two-dimensional array whose row 1 is the heading.
        Return wb.ActiveSheet.UsedRange.Value
    End Function

    ''' <summary>
    ''' Returns one column of the data rows, skipping the heading. With a heading and two rows,
    ''' GetUpperBound(0) is 3, so Range(2, 2) reads rows 2 and 3.
    ''' </summary>
    Friend Function Column(ByVal rows As Object(,), ByVal index As Integer) As Object()
        Return Enumerable.Range(2, rows.GetUpperBound(0) - 1).Select(Function(r) rows(r, index)).ToArray()
    End Function
End Module

Public Class PastelWorkbookTests

    <Fact>
    Public Sub ABalanceDrillListsEachActualOnceWithItsOwnCompanysAccount()
        ' A1 sums C1's account 4000 over periods 1 to 2. A2 multiplies the same call by a cell on
        ' GLActualPastelRates, a sheet added further down.
        Dim wb = PastelBook.Open("=GLActualPastel(""C1"",""4000"",2024,""1 TO 2"","""","""","""")",
                                 "=GLActualPastelRates!A1*GLActualPastel(""C1"",""4000"",2024,""1 TO 2"","""","""","""")")
        Dim rows = PastelBook.DrillDown(wb, "A1")
        ' The drill gives two rows, both with C1's description, though C2 also has account 4000 in
        ' period 1. As asserted, column 2 holds the description and column 5 the period.
        Assert.Equal({"Sales C1", "Sales C1"}, PastelBook.Column(rows, 2))
        Assert.Equal({1.0, 2.0}, PastelBook.Column(rows, 5))
        ' A sheet whose name starts with the function's name is no second call.
        Host.App.EnableEvents = False
        Dim rates As Excel.Worksheet = wb.Sheets.Add(After:=wb.Sheets(wb.Sheets.Count))
        rates.Name = "GLActualPastelRates"
        rates.Range("A1").Value = 1
        Host.App.EnableEvents = True
        ' GLActualPastelRates!A1 is 1, and the drill of A2 still lists just C1's two rows.
        Assert.Equal({"Sales C1", "Sales C1"}, PastelBook.Column(PastelBook.DrillDown(wb, "A2"), 2))
    End Sub

    <Fact>
    Public Sub BudgetAndOpeningBalanceDrillsListTheFiguresTheirFunctionsAddUp()
        Dim wb = PastelBook.Open("=GLBudgetPastel(""C1"",""4000"",2024,""1 TO 2"","""","""","""")", "=GLOpeningBalancePastel(""C1"",""1000"",2024,"""","""","""")")
        ' Evaluate computes the formula text: 90 + 95 = 185 budget for periods 1 and 2.
        Assert.Equal(185.0, Host.App.Evaluate(wb.Sheets("Report").Range("A1").Formula))
        Dim budget = PastelBook.DrillDown(wb, "A1")
        Assert.Equal({"Sales C1", "Sales C1"}, PastelBook.Column(budget, 2))
        Assert.Equal({90.0, 95.0}, PastelBook.Column(budget, 7))
        ' Both C1 account 1000 rows carry 500, yet the function gives 500. Its drill lists a
        ' single Bank C1 row with 500 in column 7, not one row per period.
        Assert.Equal(500.0, Host.App.Evaluate(wb.Sheets("Report").Range("A2").Formula))
        Dim opening = PastelBook.DrillDown(wb, "A2")
        Assert.Equal({"Bank C1"}, PastelBook.Column(opening, 2))
        Assert.Equal({500.0}, PastelBook.Column(opening, 7))
    End Sub

    ''' <summary>A cross-tab without a column for a pivot value that another cross-tab has loads nothing for that measure there.</summary>
    <Fact>
    Public Sub ACrossTabsMissingPivotValueLeavesTheOtherMeasuresInTheirColumns()
        Dim config = RDAConfiguration.LoadFromString(
            "<configuration><datamodel><dimensiontables /><measuretables><measuretable name=""Plan"" datasourcename=""Plan"">" &
            "<dimensioncolumns><column name=""Account"" datasourcecolumn=""Account"" /><column name=""Year"" iscrosstabpivot=""true"" /></dimensioncolumns>" &
            "<measurecolumns><column name=""Qty"" crosstab=""Quantities"" /><column name=""Amount"" crosstab=""Amounts"" /></measurecolumns><datasourcecrosstabs>" &
            "<crosstab name=""Quantities""><columns><column datasourcecolumn=""Qty2024"" pivotvalue=""2024"" /></columns></crosstab>" &
            "<crosstab name=""Amounts""><columns><column datasourcecolumn=""Amt2024"" pivotvalue=""2024"" /><column datasourcecolumn=""Amt2025"" pivotvalue=""2025"" /></columns></crosstab>" &
            "</datasourcecrosstabs></measuretable></measuretables></datamodel></configuration>")
        Dim wb = Host.NewWorkbook()
        PastelBook.AddTable(wb, "Plan", {"Account", "Qty2024", "Amt2024", "Amt2025"}, {"4000", 5, 100, 120})
        Dim store As New MemStore(wb.Name, config)
        Dim run = Sub(name As String, args() As Object) GetType(MemStore).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(store, args)
        run("SetupMemDBFromDWDataModel", Nothing)
        ' Only the cross-tab loader runs here, and the model has no dimension tables.
        run("LoadMeasureTableFromExcelCrossTab", {wb, config.DataModel.MeasureTables(0)})
        ' A column of values per measure, a row per year: 2024, then 2025.
        Dim measures = store.ReportDB.GetTable("Plan").FilterAndGetColumnsValueList({"Account"}, {New Object() {"4000"}}, {"Year", "Qty", "Amount"})
        ' Quantities has no 2025 column, so the 2025 row's Qty reads 0.0. Amount still gets 120
        ' from Amt2025 in that same row.
        Assert.Equal({New Object() {"2024", "2025"}, New Object() {5.0, 0.0}, New Object() {100.0, 120.0}}, measures.Select(Function(c) c.ToArray()).ToArray())
    End Sub

    ''' <summary>The details of missing accounts, as the add-in asks the plug-in's configuration for them.</summary>
    <Fact>
    Public Sub MissingAccountDetailsAreTheMissingCompanysAccountsOnly()
        ' Open is called only for what it leaves behind: the store registered for the current
        ' workbook and the licensed state set.
        PastelBook.Open()
        ' Created by type name from the same assembly, as the add-in's missing-accounts type field
        ' names it.
        Dim config = CType(GetType(PastelFunctions).Assembly.CreateInstance(GetType(PastelFunctions).FullName), IMissingAccountsConfiguration)
        Dim missing As New List(Of UniqueAccountId) From {New UniqueAccountId With {.Company = "C2", .AccountKey = "4000", .AccountNumber = "4000"}}
        Dim details = config.GetMissingAccountDetails(ThisAddIn.CurrentWBMemStore.ReportDB, missing)
        ' C2's account 4000 yields Sales C2, not Sales C1, which shares the number.
        Assert.Equal({"C2", "4000", "Sales C2"}, details.Rows.Single().Values.Take(3).ToArray())
    End Sub

    ''' <summary>The pane's Current Sheet and All Sheets: the forced recalculation tells which accounts the formulas use.</summary>
    <Fact>
    Public Sub MissingAccountsOfASheetAreThoseItsFormulasDoNotUse()
        ' Each entry point runs against its own freshly opened workbook, since each run adds a
        ' Missing Accounts sheet.
        For Each run In New Action() {AddressOf ThisAddIn.DetermineAccountsUsedInFormulasInCurrentWorksheet, AddressOf ThisAddIn.DetermineAccountsUsedInFormulasInWorkBook}
            Dim wb = PastelBook.Open("=GLActualPastel(""C1"",""4000"",2024,1,"""","""","""")+GLActualPastel(""C2"",""1000"",2024,1,"""","""","""")")
            run()
            ' The recalculation gives 100 (C1 account 4000, period 1) + 5 (C2 account 1000, period
            ' 1) = 105.
            Assert.Equal(105.0, wb.Sheets("Report").Range("A1").Value)
            Dim sheet As Excel.Worksheet = wb.Sheets("Missing Accounts")
            Assert.Equal("Missing Accounts for Report", sheet.Range("A1").Value)
            ' Six accounts less the two used leaves four, in rows 3 to 6. They are sorted before
            ' comparing so the listed order does not matter, and A7 must be empty.
            Dim listed As Object(,) = sheet.Range("A3:B6").Value
            Assert.Equal({"C1 1000", "C1 4100", "C2 4000", "C2 4100"}, Enumerable.Range(1, 4).Select(Function(r) listed(r, 1) & " " & listed(r, 2)).OrderBy(Function(s) s).ToArray())
            Assert.Null(sheet.Range("A7").Value)
        Next
    End Sub
End Class
