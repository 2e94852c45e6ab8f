Imports Sage.BI.Data.MemoryDB
Imports Sage.BI.Diagnostics
Imports Sage.BI.ExcelFunctions
Imports Sage.BI.ExcelFunctions.RDAtoRDBridge
Imports Xunit

Public Class IPCServerTests

    ''' <summary>The pipe server that AutoOpen starts answers the bridge client's query from the add-in's in-memory database.</summary>
    <Fact>
    Public Sub AnXMLQueryFromTheBridgeClientIsAnsweredFromTheMemoryDatabase()
        Dim app = Host.App
        Dim db As New Database(New ExcelMemInfo(app))
        Dim acc = db.AddTable("Accounts", {"Acc", "Desc"}, {GetType(String), GetType(String)})
        acc.AddRow(New Object() {"1000", "Cash"})
        acc.AddRow(New Object() {"2000", "Bank"})
        IPCServer.SetMemDB(db)
        Dim client As New RDAIPCClient()
        Dim rs = client.ExecuteXMLQuery("<query><select top=""1"" /><columns><column name=""Desc"" as=""Name"" /></columns><from table=""Accounts"" /></query>")
        Assert.Null(client.Error)
        Assert.Equal({"Name"}, rs.ColumnNames)
        Assert.Equal(New Object() {"Cash"}, rs.Rows.Single().Values)
        ' A failure on the server side comes back as the client's error (one request per client).
        client = New RDAIPCClient()
        Assert.Null(client.ExecuteXMLQuery("<query><select /><columns><column name=""Desc"" /></columns><from table=""Nope"" /></query>"))
        Assert.NotNull(client.Error)
    End Sub
End Class
