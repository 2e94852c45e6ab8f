Imports Evdavia.NET.Integration.Interfaces

''' <summary>Debug switches of an integrator.</summary>
<Serializable>
Public Class Debug : Inherits MarshalByRefObject : Implements IDebugSettings
    Private ReadOnly moParent As Integrator

    Public Sub New(ByVal Parent As Integrator)
        moParent = Parent
    End Sub

    ''' <summary>Shows each engine command in an input box before it is launched.</summary>
    Public Property ShellDebugMode As Boolean
End Class
