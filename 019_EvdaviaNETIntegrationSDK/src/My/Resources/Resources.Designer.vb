Namespace My.Resources

    ''' <summary>The strings of My\Resources\Resources.resx.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Evdavia.NET.Integration.SDK.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>Format: {0} the table, {1} the error; escape sequences are unescaped by the caller.</summary>
        Friend ReadOnly Property ExceptionCreatingDBEntities() As String
            Get
                Return ResourceManager.GetString("ExceptionCreatingDBEntities")
            End Get
        End Property
    End Module
End Namespace
