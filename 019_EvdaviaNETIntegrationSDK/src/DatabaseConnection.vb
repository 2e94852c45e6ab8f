Imports Evdavia.NET.Integration.Interfaces
Imports Evdavia.NET.Types

''' <summary>
''' The integrated database: its type (a connection_type id of the repository) and the values put
''' into that type's connection string format.
''' </summary>
<Serializable>
Public Class DatabaseConnection : Inherits MarshalByRefObject : Implements IDatabaseConnection
    Public Property ConnectionType As eConnectionTypes
    Public Property Server As String = ""
    Public Property Catalog As String = ""
    Public Property UserName As String = ""
    Public Property Password As String = ""

    ''' <summary>The password as it is put on the engine's command line.</summary>
    Public ReadOnly Property PasswordToPassToCore As String
        Get
            Return Password
        End Get
    End Property
End Class
