''' <summary>
''' Plain holder with no validation; both values start as Nothing.
''' </summary>
Public Class TokenActualValuePair
    Private mstrToken As String
    Private mstrActualValue As String

    Public Sub New()
    End Sub

    Public Property Token() As String
        Get
            Return mstrToken
        End Get
        Set(ByVal value As String)
            mstrToken = value
        End Set
    End Property

    Public Property ActualValue() As String
        Get
            Return mstrActualValue
        End Get
        Set(ByVal value As String)
            mstrActualValue = value
        End Set
    End Property

End Class

''' <summary>
''' Carries no data; only its presence on a member matters.
''' </summary>
Public Class UserDisplayInvisibleAttribute
    Inherits System.Attribute
    ' Used to put next to functions that are merely there for legacy purposes
End Class
