Imports Evdavia.NET.Integration.Interfaces

''' <summary>The event hooks of an integrator.</summary>
<Serializable>
Public Class EventControl : Inherits MarshalByRefObject : Implements IEventControl
    ''' <summary>
    ''' The integrator passed to the constructor; it is set once there and never replaced.
    ''' </summary>
    Private ReadOnly moParent As Integrator

    Public Sub New(ByVal Parent As Integrator)
        moParent = Parent
    End Sub
End Class
