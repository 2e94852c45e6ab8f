Imports System.Data.Common

''' <summary>Checks made on the repository before a report request is run.</summary>
Friend Module Assertions

    ''' <summary>The request must be in the repository's request table, for a report that exists.</summary>
    Friend Sub RequestAssertions(ByVal RepositoryConnectionString As String, ByVal RequestID As Long)
        Dim dao As New ALDATA.CData(RepositoryConnectionString)
        Dim cmd As DbCommand = dao.Connection.CreateCommand()
        cmd.CommandText = "SELECT COUNT(*) FROM [request] INNER JOIN [report] ON [request].[ReportID] = [report].[id] WHERE [request].[ID] = ?"
        Dim p As DbParameter = cmd.CreateParameter()
        p.Value = RequestID
        cmd.Parameters.Add(p)
        Try
            dao.Connection.Open()
            If CInt(cmd.ExecuteScalar()) = 0 Then Throw New Exception(String.Format("Request {0} does not exist in the repository or its report is missing", RequestID))
        Finally
            dao.DisConnect()
        End Try
    End Sub
End Module
