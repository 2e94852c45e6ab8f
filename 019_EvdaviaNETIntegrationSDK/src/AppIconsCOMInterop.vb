''' <summary>The integrator's application icons for COM callers.</summary>
<Serializable>
Public Class AppIconsCOMInterop : Inherits MarshalByRefObject
    Private ReadOnly moParent As Integrator

    Public Sub New(ByVal Parent As Integrator)
        moParent = Parent
    End Sub
End Class
