''' <summary>
''' A token of a GL link expression, as Tokens.GetIfMatch tries each one in turn.
''' </summary>
Friend Interface IToken
  Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As IToken, ByRef toadvancebyiffound As Integer) As Boolean
  ReadOnly Property TokenString() As String
  ReadOnly Property TokenStartPosition() As Integer
  ReadOnly Property TokenEndPosition() As Integer
End Interface
