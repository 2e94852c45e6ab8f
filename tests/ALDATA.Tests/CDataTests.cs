/*
 * Tests ALDATA's CData against a fresh metabase built from Metabase.sql in its own temp folder.
 * They cover row lists, scalars, a reader, rollback of a failed batch and TableExists. A further
 * test lists the same file's tables through FENVELIN.CData and checks that views are left out.
 */
using System;
using System.Data;
using System.IO;
using ALDATA;
using Xunit;

public class CDataTests
{
    // A new metabase made from the shipped script, named by a Jet connection string.
    private static string NewMetabase()
    {
        // A new GUID folder per call gives each test its own database file, so no rows carry over
        // between tests.
        string file = Path.Combine(Path.GetTempPath(), "aldata_" + Guid.NewGuid().ToString("N"), "evdavia.svd");
        Directory.CreateDirectory(Path.GetDirectoryName(file));
        // The file exists but is empty before the script runs; the ExecTransaction below is what
        // gives it the metabase tables.
        File.WriteAllBytes(file, new byte[0]);
        string conn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + file + ";Jet OLEDB:Database Password=pw;";
        // Metabase.sql is read from the test's base directory, so it must be copied beside the
        // test assembly.
        new CData(conn).ExecTransaction(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Metabase.sql")));
        return conn;
    }

    [Fact]
    public void RunsQueryScalarReaderAndTransactionOnTheMetabase()
    {
        var data = new CData(NewMetabase());
        data.ExecTransaction("INSERT INTO report (name, consolidator, output_template) VALUES ('Sales', 3, 'Out.xlsx');");
        data.ExecTransaction("INSERT INTO report (name, consolidator, output_template) VALUES ('Stock', 1, 'OUT.XLSX');");
        data.ExecTransaction("INSERT INTO report_entity (report_id, report_entity_type_id, entity_id, name, sequence_id, operator_id) VALUES (1, 4, 7, 'Period', 1, 2);");
        // DateTime.Now is written into the SQL text in the current culture's format; the last
        // check of this test shows that it reads back as a DateTime, not a string.
        data.ExecTransaction("Insert into request (name, ReportID, TimeLogged, tenant_id) Values('Sales_1', 1, '" + DateTime.Now + "', 0)");

        var rows = data.GetDataArrayList("SELECT id, entity_id, name, sequence_id, operator_id FROM report_entity WHERE report_id = 1 AND report_entity_type_id = 4");
        // The row comes back as an object[] in SELECT order with Int32 numbers; id is 1 because
        // this is the first report_entity row in a new metabase.
        Assert.Equal(new object[] { 1, 7, "Period", 1, 2 }, (object[])rows[0]);
        // The cast to int holds only if consolidator comes back as Int32, not Int64 or Decimal.
        Assert.Equal(3, (int)data.ExecuteScalar("SELECT consolidator FROM report WHERE id in (1)"));
        Assert.Equal("Sales", data.ExecuteScalar("SELECT TOP 1 [name] FROM [report];"));
        // Both templates match out.xlsx once upper-cased, but ID <> 1 drops 'Sales', so the count
        // is 1, and it is compared as an int.
        Assert.Equal(1, data.ExecuteScalar("SELECT COUNT(*) FROM report WHERE ID <> 1 AND UCASE(output_template) = UCASE('out.xlsx');"));
        using (IDataReader r = data.GetDataReader("Select MAX(ID) from Request"))
        {
            Assert.True(r.Read());
            Assert.Equal(1, r.GetInt32(0));
        }
        Assert.IsType<DateTime>(((object[])data.GetDataArrayList("SELECT TimeLogged FROM request")[0])[0]);
    }

    [Fact]
    public void FailedTransactionLeavesNoRows()
    {
        var data = new CData(NewMetabase());
        // The first insert on its own would succeed; the second fails on the unknown table, and
        // the next line shows that the first was rolled back with it.
        Assert.ThrowsAny<Exception>(() => data.ExecTransaction("INSERT INTO company (name) VALUES ('A'); INSERT INTO no_such_table (x) VALUES (1);"));
        Assert.Equal(0, data.ExecuteScalar("SELECT COUNT(*) FROM company"));
        // The upper-case name still finds the simple_schedule table.
        Assert.True(data.TableExists("SIMPLE_SCHEDULE"));
        Assert.False(data.TableExists("no_such_table"));
    }

    [Fact]
    public void SchemaTablesListsTablesWithoutViews()
    {
        string conn = NewMetabase();
        new CData(conn).ExecTransaction("CREATE VIEW report_names AS SELECT name FROM report");
        string file = conn.Split(';')[1].Substring("Data Source=".Length);
        // A different CData class opens the same file through an ODBC Access driver string.
        var tables = new FENVELIN.CData("Driver={Microsoft Access Driver (*.mdb)};Dbq=" + file + ";Uid=;Pwd=;").GetSchema_Tables();
        // 18 is the count of tables that Metabase.sql makes; the view added above is not counted.
        Assert.Equal(18, tables.Length);
        Assert.Contains("tenant_conn_cache", tables);
        Assert.DoesNotContain("report_names", tables);
    }
}
