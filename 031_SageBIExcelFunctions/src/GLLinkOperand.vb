''' <summary>
''' Base class for every operand of a GL link expression; it carries the text the operand was parsed
''' from and requires each subclass to give its usage form.
''' </summary>
Public MustInherit Class GLLinkOperand

    Private mstrText As String

    Protected Sub New()
    End Sub

    Public Property Text As String
        Get
            Return Me.mstrText
        End Get
        Set(value As String)
            Me.mstrText = value
        End Set
    End Property

    Public MustOverride ReadOnly Property UsageString As String

End Class
