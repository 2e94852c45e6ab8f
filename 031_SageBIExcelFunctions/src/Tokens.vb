Friend Class Tokens

  Private Shared mlstTokens As List(Of IToken) = New List(Of IToken)

  ''' <summary>
  ''' Order matters because the first match wins. AccRangeSeparator, COMMA, MINUS and SET come
  ''' before AccNrFullOrPartial, which would otherwise take ":", ",", "-" and letters. InvalidChars
  ''' comes last.
  ''' </summary>
  Shared Sub New()
    mlstTokens.Add(New AccRangeSeparator)
    mlstTokens.Add(New Spaces)
    mlstTokens.Add(New PLUS)
    mlstTokens.Add(New COMMA)
    mlstTokens.Add(New MINUS)
    mlstTokens.Add(New ORB)
    mlstTokens.Add(New CRB)
    mlstTokens.Add(New [SET])
    mlstTokens.Add(New AccNrFullOrPartial)
    mlstTokens.Add(New InvalidChars)
  End Sub

  ''' <summary>
  '''  Searches for an appropriate token strating at pos for an entry containe in chars (representing all link chars)
  ''' </summary>
  ''' <param name="pos">The start position</param>
  ''' <param name="chars">Characters to search through. Will attempt to build up a token sequence of chars to match against.</param>
  ''' <param name="toadvancebyiffound">Then next position after last char position of the token</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetIfMatch(ByRef pos As Integer, ByRef chars() As Char, ByRef toadvancebyiffound As Integer) As IToken
    Dim itk As IToken = Nothing

    ' Returns the first token in list order whose Match succeeds, or Nothing if none does.
    For j As Integer = 0 To mlstTokens.Count - 1
      If mlstTokens(j).Match(pos, chars, itk, toadvancebyiffound) Then
        Return itk
      End If
    Next

    Return Nothing
  End Function

End Class
