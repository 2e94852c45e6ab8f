Imports Xunit

Public Class SQLPlannerTests

    ''' <summary>022's SQLPlanner loads ALUNISQL.dll from a folder path and runs the query through its SQLExecuter.</summary>
    <Fact>
    Public Sub ExecutesALeftJoinThroughALUNISQL()
        ' A new file name for each run in the temp folder, created empty before the connection
        ' uses it.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "sqlplanner_" & Guid.NewGuid().ToString("N") & ".mdb")
        IO.File.WriteAllBytes(file, New Byte() {})
        Dim conn As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file & ";"
        ' Customer C1 has one order and C2 none, so the left join must keep C2 with no order.
        Call New ALDATA.CData(conn).ExecTransaction(
            "CREATE TABLE Customers (Code TEXT(10), Name TEXT(50));" &
            "CREATE TABLE Orders (OrderNo LONG, CustCode TEXT(10));" &
            "INSERT INTO Customers VALUES ('C1', 'Acme'); INSERT INTO Customers VALUES ('C2', 'Bolt');" &
            "INSERT INTO Orders VALUES (1, 'C1');")

        ' The folder path ends with a backslash, as the bridge expects.
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & "\"
        ' Late bound, so Execute and its arguments are resolved only at run time.
        Dim planner As Object = New Evdavia.NET4.COM.Bridge().SQLPlanner(folder)
        Dim rs As ADODB.Recordset = planner.Execute(conn, "SELECT cu.Name, od.OrderNo FROM Customers cu LEFT JOIN Orders AS od ON cu.Code = od.CustCode ORDER BY cu.Name", False, 0, False, 1)

        ' One row for each customer, as the left join keeps Bolt with no order; ORDER BY Name puts
        ' Acme first.
        Assert.Equal(2, rs.RecordCount)
        Assert.Equal("Name", rs.Fields(0).Name)
        Assert.Equal("Acme", rs.Fields("Name").Value)
        rs.MoveNext()
        Assert.Equal("Bolt", rs.Fields("Name").Value)
        ' Bolt has no matching order, so its OrderNo comes back null.
        Assert.Null(rs.Fields("OrderNo").Value)
    End Sub

    <Fact>
    Public Sub ReportsTheInnerErrorOfTheExecuter()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & "\"
        Dim planner As Object = New Evdavia.NET4.COM.Bridge().SQLPlanner(folder)
        ' The WHERE clause lacks its closing bracket; the message checked below must carry the
        ' executer's own error text about it.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() planner.Execute("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=/nowhere.mdb;", "SELECT cu.Name FROM Customers cu WHERE (cu.Code = 'C1'", False, 0, False, 113))
        Assert.Contains("round brackets", ex.Message)
    End Sub
End Class
