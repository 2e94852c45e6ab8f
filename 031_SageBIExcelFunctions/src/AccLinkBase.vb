''' <summary>
''' Base for account-operand tokens; the parser treats every subclass as an operand.
''' </summary>
Friend MustInherit Class AccLinkBase

  Public MustOverride ReadOnly Property Link() As String

End Class
