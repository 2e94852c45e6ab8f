Imports Evdavia.NET.Integration.Interfaces

''' <summary>The user that modules are launched for (-I, and -E with the password scrambled).</summary>
<Serializable>
Public Class SystemUser : Inherits MarshalByRefObject : Implements ISystemUser
    Public Property User As String = ""
    Public Property Password As String = ""
End Class
