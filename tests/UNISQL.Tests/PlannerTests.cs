/*
 * Covers the SQL planner from text to results: two scanners turn SQL text into typed tokens, the
 * parser builds a SELECTQuery of clause objects, the renderer writes quoted SQL back out, and
 * queries run against a small source database either directly or through a worker database.
 * Utilities holds static settings, the SQL standard id and the execution context, which change
 * name quoting, join style and how Access date literals are rendered. Tests that change those
 * settings restore Native and -1 in finally blocks. NewSourceDatabase creates a fresh Customers
 * and Orders database for each executing test, and Kinds reduces a token list to type names with
 * whitespace removed.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using Evdavia.UNISQL;
using Evdavia.UNISQL.SQL_Patterns.ComplexPatterns;
using SQL_Planner;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Execution;
using SQL_Planner.SQL_Patterns;
using Xunit;

// One class: the scanner and Utilities keep static state, so these run one at a time.
public class PlannerTests
{
    private static string[] Kinds(List<ISQLEater> tokens)
    {
        // Whitespace tokens are skipped, and each remaining token is named by its runtime type, so
        // a token kind is a class name.
        return tokens.Where(t => !(t is WhiteSpaceSequence)).Select(t => t.GetType().Name).ToArray();
    }

    [Fact]
    public void ScansAccessStyleSelectIntoTokens()
    {
        // Access-style SQL: a #…# date literal and table aliases written without AS.
        var tokens = new TokenScanner2().Parse("SELECT TOP 5 od.OrderNo, SUM(od.Amount) AS Total FROM Orders od WHERE od.Placed > #2024-01-31# GROUP BY od.OrderNo");
        // Keywords get their own token types, while names and aliases all come out as UNKOWNWord,
        // with the dot as Period.
        Assert.Equal(new[] { "SELECT", "TOP", "NumberLiteral", "UNKOWNWord", "Period", "UNKOWNWord", "Comma", "SUM", "OpenRoundBracket", "UNKOWNWord", "Period", "UNKOWNWord",
            "CloseRoundBracket", "AS", "UNKOWNWord", "FROM", "UNKOWNWord", "UNKOWNWord", "WHERE", "UNKOWNWord", "Period", "UNKOWNWord", "Comparator", "ACCESSDateLiteral",
            "GROUP", "BY", "UNKOWNWord", "Period", "UNKOWNWord" }, Kinds(tokens));
        // The date token keeps its text, hashes included, in AtePortion.
        Assert.Equal("#2024-01-31#", tokens.First(t => t.GetType().Name == "ACCESSDateLiteral").AtePortion);
        // One-letter aliases are words of their own, also at the end of the text.
        Assert.Equal(new[] { "SELECT", "UNKOWNWord", "Period", "UNKOWNWord", "FROM", "UNKOWNWord", "UNKOWNWord" }, Kinds(new TokenScanner2().Parse("SELECT o.Amount FROM Orders o")));

        // The older scanner finds the same kinds of token, function names only before "(".
        var old = new TokenScanner().Parse("SELECT UCASE(Name), 'It''s' FROM Customers WHERE Code IN ('C1', 'C2')");
        // 'It''s' is a single string token because the doubled quote is escaped, and IN is scanned
        // as a Comparator.
        Assert.Equal(new[] { "SELECT", "UCASE", "OpenRoundBracket", "UNKOWNWord", "CloseRoundBracket", "Comma", "SingleQuoteStringLiteral", "FROM", "UNKOWNWord", "WHERE",
            "UNKOWNWord", "Comparator", "OpenRoundBracket", "SingleQuoteStringLiteral", "Comma", "SingleQuoteStringLiteral", "CloseRoundBracket" }, Kinds(old));
    }

    [Fact]
    public void ParsesJoinWhereAndOrderByIntoClauses()
    {
        SELECTQuery q = SQLExecuter.Parse("SELECT cu.Name, od.Amount FROM Customers cu INNER JOIN Orders AS od ON cu.Code = od.CustCode WHERE (od.Amount > 10 OR od.Amount < 2) AND cu.Name LIKE 'A%' ORDER BY cu.Name, od.Amount DESC");

        // Each table keeps its alias, whether or not the alias follows AS.
        Assert.Equal(new[] { "Customers cu", "Orders od" }, q.FROM.Tables.Select(t => t.TableName + " " + t.AliasName));
        Assert.IsType<INNERJOIN>(q.FROM.Items[1]);
        // The whole WHERE is one container holding three conditions: the two inside the bracketed
        // OR and the LIKE.
        var where = Assert.IsType<CONDITIONCONTAINER>(Assert.Single(q.WHERE.Items));
        Assert.Equal(3, where.Parts.OfType<CONDITION>().Count());
        // The array only supplies the count 2, one field on each side of ON.
        Assert.Equal(new[] { "Customers.Code", "Orders.CustCode" }.Length, modJOIN.FieldsInvolved((IJOIN)q.FROM.Items[1]).Count);
        var order = q.ORDERBY.Items.Cast<ORDERBYItem>().ToList();
        Assert.False(order[0].Descending);
        Assert.True(order[1].Descending);
        // Select fields come first and join fields after, named by alias rather than by table
        // name.
        Assert.Equal(new[] { "cu.Name", "od.Amount", "cu.Code", "od.CustCode" }, q.FieldsInvolved.Select(f => f.TableName + "." + f.FieldName));
        // Native rendering double-quotes every name, always writes AS before an alias, and keeps
        // literals as written.
        Assert.Equal("SELECT \"cu\".\"Name\", \"od\".\"Amount\" FROM \"Customers\" AS \"cu\" INNER JOIN \"Orders\" AS \"od\" ON \"cu\".\"Code\" = \"od\".\"CustCode\""
            + " WHERE (\"od\".\"Amount\" > 10 OR \"od\".\"Amount\" < 2) AND \"cu\".\"Name\" LIKE 'A%' ORDER BY \"cu\".\"Name\", \"od\".\"Amount\" DESC", SQLExecuter.Render(q, null, false));
        // For databases that take joins only as ODBC escapes.
        Assert.Contains(" FROM {oj \"Customers\" AS \"cu\" INNER JOIN \"Orders\" AS \"od\" ON \"cu\".\"Code\" = \"od\".\"CustCode\"} WHERE ", SQLExecuter.Render(q, null, true));
    }

    [Fact]
    public void RewritesCaseAccessFunctionsGroupByAndHaving()
    {
        SELECTQuery q = SQLExecuter.Parse("SELECT DISTINCT TOP 3 CASE WHEN od.Amount > 100 THEN 'big' ELSE 'small' END AS Size, od.Amount + 1 AS Plus, UCASE(od.Kind), MID(od.Kind, 1, 2), CDATE(od.Placed), COUNT(*) "
            + "FROM Orders od GROUP BY od.Kind HAVING COUNT(*) > 1");
        Assert.Equal(3, q.SELECT.TOP.N);
        Assert.NotNull(q.SELECT.DISTINCT);
        // CASE is the first select expression yet sits at index 2, with the + expression at 3, so
        // Items holds two entries ahead of the columns.
        Assert.IsType<CASEStatement>(q.SELECT.Items[2]);
        Assert.Equal("Plus", Assert.IsType<MathExpression>(q.SELECT.Items[3]).Alias);
        // UCASE renders as UPPER, MID as SUBSTRING and CDATE as CONVERT(DATETIME, …).
        Assert.Equal("SELECT DISTINCT TOP 3 CASE WHEN \"od\".\"Amount\" > 100 THEN 'big' ELSE 'small' END AS \"Size\", \"od\".\"Amount\" + 1 AS \"Plus\", UPPER(\"od\".\"Kind\"), SUBSTRING(\"od\".\"Kind\", 1, 2), "
            + "CONVERT(DATETIME, \"od\".\"Placed\"), COUNT(*) FROM \"Orders\" AS \"od\" GROUP BY \"od\".\"Kind\" HAVING COUNT(*) > 1", SQLExecuter.Render(q, null, false));

        // Access date literals stay as they are for the database, and become ODBC escapes for the worker.
        SELECTQuery d = SQLExecuter.Parse("SELECT od.OrderNo FROM Orders od WHERE od.Placed >= #2024-01-31#");
        Assert.EndsWith("#2024-01-31#", SQLExecuter.Render(d, null, false));
        SELECTQuery monthFirst = SQLExecuter.Parse("SELECT od.OrderNo FROM Orders od WHERE od.Placed >= #01/02/2024#");
        // Saved so the finally block can restore it after the day-first culture is set.
        var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
        // The worker context turns Access date literals into ODBC timestamp escapes.
        Utilities.CurrentSQLExecutionContext = Utilities.SQLExecutionContext.WorkerDB;
        try
        {
            Assert.EndsWith("{ts '2024-01-31 00:00:00'}", SQLExecuter.Render(d, null, false));
            // Access reads #01/02/2024# month first, also where the machine's culture puts the day first.
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-GB");
            Assert.EndsWith("{ts '2024-01-02 00:00:00'}", SQLExecuter.Render(monthFirst, null, false));
        }
        finally
        {
            // Restored so later tests render in the native context again.
            Utilities.CurrentSQLExecutionContext = Utilities.SQLExecutionContext.Native;
            System.Threading.Thread.CurrentThread.CurrentCulture = culture;
        }
    }

    [Fact]
    public void RejectsUnbalancedBracketsAndUnknownParts()
    {
        // Both failures throw a plain Exception, so the tests tell them apart by message.
        Assert.Contains("round brackets", Assert.Throws<Exception>(() => SQLExecuter.Parse("SELECT UCASE(cu.Name FROM Customers cu")).Message);
        Assert.StartsWith("Invalid sql query near", Assert.Throws<Exception>(() => SQLExecuter.Parse("SELECT cu.Name FROM Customers cu WHERE cu.Code =")).Message);
    }

    [Theory]
    [InlineData(0, "[Sales]", false)]
    [InlineData(1, "\"Sales\"", true)]
    [InlineData(3, "Sales", false)]
    [InlineData(6, "[Sales]", true)]
    [InlineData(-1, "\"Sales\"", false)]
    public void QuotesNamesPerSQLStandard(int standardID, string quoted, bool oldJoinStyle)
    {
        // Standard ids 0 and 6 quote with square brackets, 1 and -1 with double quotes, and 3 not
        // at all; only 1 and 6 use the old join style.
        Utilities.EvdaviaSQLStandardID = standardID;
        try
        {
            Assert.Equal(quoted, Utilities.WrapSQLTableOrField("Sales"));
            Assert.Equal(oldJoinStyle, Utilities.IsOldSQLJoinStyle());
            // In the worker context the standard id no longer matters: names are double-quoted and
            // the old join style is off.
            Utilities.CurrentSQLExecutionContext = Utilities.SQLExecutionContext.WorkerDB;
            Assert.Equal("\"Sales\"", Utilities.WrapSQLTableOrField("Sales"));
            Assert.False(Utilities.IsOldSQLJoinStyle());
        }
        finally
        {
            Utilities.CurrentSQLExecutionContext = Utilities.SQLExecutionContext.Native;
            // Reset to -1 so the static id does not leak into later tests.
            Utilities.EvdaviaSQLStandardID = -1;
        }
    }

    /// <summary>A source database (a Jet file, which the Jet stand-in keeps as SQLite) with two tables.</summary>
    internal static string NewSourceDatabase()
    {
        // A uniquely named empty file, which the CData transaction below fills with tables and
        // rows.
        string file = Path.Combine(Path.GetTempPath(), "unisql_" + Guid.NewGuid().ToString("N") + ".mdb");
        File.WriteAllBytes(file, new byte[0]);
        string conn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + file + ";";
        // Three customers and three orders; C3 has no orders, which the left-join results depend
        // on.
        new ALDATA.CData(conn).ExecTransaction(
            "CREATE TABLE Customers (Code TEXT(10), Name TEXT(50));" +
            "CREATE TABLE Orders (OrderNo LONG, CustCode TEXT(10), Amount DOUBLE);" +
            "INSERT INTO Customers VALUES ('C1', 'Acme'); INSERT INTO Customers VALUES ('C2', 'Bolt'); INSERT INTO Customers VALUES ('C3', 'Cog');" +
            "INSERT INTO Orders VALUES (1, 'C1', 10.5); INSERT INTO Orders VALUES (2, 'C1', 20); INSERT INTO Orders VALUES (3, 'C2', 7);");
        // Returns the connection string, not the file path.
        return conn;
    }

    [Fact]
    public void RunsLeftJoinOnTheWorkerDatabaseIntoARecordset()
    {
        // Runs through the worker with a left-join limit of 0 and asks for an ADODB recordset
        // back.
        var exec = new SQLExecuter(NewSourceDatabase(), true) { ReturnADODBRecordset = true, NumberOfLeftJoinsSupported = 0 };
        var rs = (ADODB.Recordset)exec.Execute("SELECT cu.Name, od.OrderNo, od.Amount FROM Customers cu LEFT JOIN Orders AS od ON cu.Code = od.CustCode ORDER BY cu.Name, od.OrderNo DESC");

        Assert.Equal(new[] { "Name", "OrderNo", "Amount" }, rs.Fields.Cast<ADODB.Field>().Select(f => f.Name));
        // The left join gives four rows: Acme twice, Bolt once, and Cog with no order.
        Assert.Equal(4, rs.RecordCount);
        // The recordset is handed back at its first row.
        Assert.Equal("Acme", rs.Fields["Name"].Value);
        // Acme's orders are sorted by OrderNo descending, so the first row carries order 2.
        Assert.Equal(2, Convert.ToInt32(rs.Fields["OrderNo"].Value));

        // Through the worker as a DataTable; TOP and ORDER BY run there.
        exec.ReturnADODBRecordset = false;
        var dt = (DataTable)exec.Execute("SELECT TOP 3 cu.Name, od.OrderNo, od.Amount FROM Customers cu LEFT JOIN Orders AS od ON cu.Code = od.CustCode ORDER BY od.OrderNo, cu.Name");
        Assert.Equal(new[] { "Name", "OrderNo", "Amount" }, dt.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
        // Sorting by OrderNo puts Cog's null order first, and a null prints as empty, giving "Cog
        // "; TOP 3 then cuts Bolt's order 3.
        Assert.Equal(new[] { "Cog  ", "Acme 1 10.5", "Acme 2 20" }, dt.Rows.Cast<DataRow>().Select(r => r[0] + " " + r[1] + " " + r[2]));
    }

    [Fact]
    public void NamesTheWorkerColumnsAsTheDirectPathDoes()
    {
        string conn = NewSourceDatabase();
        // Regions stays empty, so every rg.Name is null.
        new ALDATA.CData(conn).ExecTransaction("CREATE TABLE Regions (Code TEXT(10), Name TEXT(50));");
        // Two selected columns are both called Name.
        string sql = "SELECT cu.Name, rg.Name, COUNT(od.OrderNo) FROM Orders od LEFT JOIN Customers AS cu ON cu.Code = od.CustCode LEFT JOIN Regions AS rg ON rg.Code = od.CustCode GROUP BY cu.Name, rg.Name";
        foreach (bool recordset in new[] { false, true })
            foreach (bool worker in new[] { false, true })
            {
                object result = new SQLExecuter(conn, worker) { ReturnADODBRecordset = recordset }.Execute(sql);
                // On all four combinations the second Name becomes Name1, and the count column is
                // named by its expression text.
                Assert.Equal(new[] { "Name", "Name1", "COUNT(od.OrderNo)" }, recordset ? ((ADODB.Recordset)result).Fields.Cast<ADODB.Field>().Select(f => f.Name)
                    : ((DataTable)result).Columns.Cast<DataColumn>().Select(c => c.ColumnName));
            }
    }

    [Fact]
    public void RunsOnTheDatabaseWhenItSupportsTheJoins()
    {
        // false keeps the query on the source database, which runs the inner join itself.
        var exec = new SQLExecuter(NewSourceDatabase(), false);
        var dt = (DataTable)exec.Execute("SELECT cu.Name, od.Amount FROM Customers cu INNER JOIN Orders AS od ON cu.Code = od.CustCode WHERE od.Amount > 8 ORDER BY od.Amount");
        // Only amounts above 8 remain, 10.5 and 20, both Acme's, in ascending order.
        Assert.Equal(new[] { "Acme 10.5", "Acme 20" }, dt.Rows.Cast<DataRow>().Select(r => r[0] + " " + r[1]));
    }
}
