''' <summary>
''' Holds one core property's tag name and a cached value. Reading Value raises ValueGet so the
''' owner can refresh the cache through SetReadValue before it is returned. Setting Value raises
''' ValueSet without storing anything locally.
''' </summary>
Public Class BuiltinDocumentProperty

    Private mstrValue As String
    Private mstrElementTagName As String

    Public Event ValueSet(ByVal elementTagName As String, ByVal value As String)
    Public Event ValueGet(ByVal elementTagName As String)

    Friend Sub New(ByVal elementTagName As String)
        mstrElementTagName = elementTagName
    End Sub

    Friend Sub SetReadValue(ByVal val As String)
        mstrValue = val
    End Sub

    Public Property Value() As String
        Get
            RaiseEvent ValueGet(mstrElementTagName)
            Return mstrValue
        End Get
        Set(ByVal value As String)
            RaiseEvent ValueSet(mstrElementTagName, value)
        End Set
    End Property

End Class
