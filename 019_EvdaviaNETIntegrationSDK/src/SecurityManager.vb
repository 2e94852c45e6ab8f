Imports System.Data.Common

Namespace Global.Evdavia.NET.Security

    ''' <summary>
    ''' The users of a repository (evdavia.svd): table sec_user, each user in one role and one
    ''' tenant (tenant_id 0: no tenant).
    ''' </summary>
    Public Class SecurityManager
        Private ReadOnly moData As ALDATA.CData

        Public Sub New(ByVal RepositoryFile As String)
            moData = New ALDATA.CData("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & RepositoryFile & ";")
        End Sub

        ''' <summary>Adds the tenant to the repository when it is not there yet.</summary>
        Public Sub EnsureTenant(ByVal TenantCode As String)
            If TenantID(TenantCode) = 0 Then Run("INSERT INTO [tenant] ([code], [name]) VALUES (?, ?)", False, TenantCode, TenantCode)
        End Sub

        ''' <summary>The names of the tenant's users ("": users of no tenant).</summary>
        Public Function GetUserNames(ByVal TenantCode As String) As String()
            Return Run("SELECT [name] FROM [sec_user] WHERE [tenant_id] = ?", False, TenantID(TenantCode)).ToArray()
        End Function

        ''' <summary>Adds a user in the given role to the tenant; returns the new user's id.</summary>
        Public Function CreateUser(ByVal UserName As String, ByVal RoleName As String, ByVal Password As String, ByVal TenantCode As String) As Long
            Return CLng(Run("INSERT INTO [sec_user] ([name], [role_name], [password], [tenant_id]) VALUES (?, ?, ?, ?)", True, UserName, RoleName, Password, TenantID(TenantCode))(0))
        End Function

        Private Function TenantID(ByVal TenantCode As String) As Long
            If String.IsNullOrEmpty(TenantCode) Then Return 0
            Dim ids As List(Of String) = Run("SELECT [id] FROM [tenant] WHERE [code] = ?", False, TenantCode)
            Return If(ids.Count = 0, 0, CLng(ids(0)))
        End Function

        ''' <summary>Runs the SQL with the values for its ? marks; the first column of each row, or the new id where AskIdentity.</summary>
        Private Function Run(ByVal SQL As String, ByVal AskIdentity As Boolean, ByVal ParamArray Values() As Object) As List(Of String)
            Dim result As New List(Of String)
            Dim cmd As DbCommand = moData.Connection.CreateCommand()
            cmd.CommandText = SQL
            For Each v As Object In Values
                Dim p As DbParameter = cmd.CreateParameter()
                p.Value = v
                cmd.Parameters.Add(p)
            Next
            Try
                moData.Connection.Open()
                Using r As DbDataReader = cmd.ExecuteReader()
                    While r.Read()
                        result.Add(CStr(r(0)))
                    End While
                End Using
                If AskIdentity Then
                    cmd = moData.Connection.CreateCommand()
                    cmd.CommandText = "SELECT @@IDENTITY"
                    result.Add(CStr(cmd.ExecuteScalar()))
                End If
            Finally
                moData.DisConnect()
            End Try
            Return result
        End Function
    End Class
End Namespace
