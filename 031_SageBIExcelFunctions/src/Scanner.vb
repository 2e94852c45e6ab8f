''' <summary>
''' Turns a link string into tokens, then runs two folding passes, one for ranges and one for
''' SET(...).
''' </summary>
Friend Class Scanner

  ''' <summary>
  ''' Scans GL Link building and returning a token stream. 
  ''' The token stream is modified in appropriate cases such as with combining AccountNr:AccountNr to be 
  ''' a single AccountRange token and AccountSet tokens to capture leading and trailing brackets.
  ''' </summary>
  ''' <param name="GLLink"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function Scan(ByVal GLLink As String) As List(Of IToken)
    Dim listTokens As New List(Of IToken)
    Dim tk As IToken
    Dim intAdvanceAmount As Integer = 0
    ' Empty input gives an empty token list.
    If String.IsNullOrEmpty(GLLink) Then Return listTokens

    Dim achars() As Char = GLLink.ToCharArray()

    For i As Integer = 0 To achars.Length - 1
      tk = Tokens.GetIfMatch(i, achars, intAdvanceAmount)
      If Not tk Is Nothing Then
        listTokens.Add(tk)
      End If
      ' Skips past the matched token, and the For adds the last 1. Some token must match at every
      ' position, because an advance of 0 would leave i unchanged.
      i = i + (intAdvanceAmount - 1)
    Next

    ' need combine ACCNR:ACCNR into a AccountRange token and set the appropriate token start and end positions.
    Dim colNew As New List(Of IToken)
    For i = 0 To listTokens.Count - 1
      ' For example, "1000", " TO ", "2000" become one AccRange with text "1000 TO 2000", From
      ' "1000" and To "2000". It spans from the first start to the last end.
      If i + 2 < listTokens.Count AndAlso TypeOf listTokens(i) Is AccNrFullOrPartial AndAlso TypeOf listTokens(i + 1) Is AccRangeSeparator AndAlso TypeOf listTokens(i + 2) Is AccNrFullOrPartial Then
        Dim rg As New AccRange(listTokens(i).TokenStartPosition, _
                             listTokens(i + 2).TokenEndPosition, _
                             listTokens(i).TokenString & listTokens(i + 1).TokenString & listTokens(i + 2).TokenString, _
                             CType(listTokens(i), AccNrFullOrPartial).TokenString, _
                             CType(listTokens(i + 2), AccNrFullOrPartial).TokenString)
        colNew.Add(rg)
        i = i + 2
      Else
        colNew.Add(listTokens(i))
      End If
    Next
    listTokens = colNew

    ' need to handle leading SET(<Set Name>) and associated leading open and closing brackets.
    Dim colNew2 As New List(Of IToken)
    For i = 0 To listTokens.Count - 1
      ' Only a SET directly followed by "(" is folded. Any other SET stays as is and is rejected
      ' by Parser.
      If TypeOf listTokens(i) Is [SET] AndAlso i + 1 < listTokens.Count AndAlso TypeOf listTokens(i + 1) Is ORB Then
        Dim found As Boolean = False
        Dim accountSetName As String = ""
        Dim openBracketsCount As Integer = 0
        Dim closeBracketsCount As Integer = 0
        Dim unmatchedOpenBracketsCount As Integer = 0
        Dim closingSETTK As IToken = listTokens(i)
        Dim closingCRB As IToken = Nothing
        Dim closingCRBFound As Boolean = False
        ' Counts the tokens from SET through the closing ")". It starts at 2 for SET and "(". For
        ' "SET(A)" it ends at 4, so i moves to the ")" and the For steps past it.
        Dim closingCRBFromSETPosition As Integer = 2
        ' The name is the joined text of every token between "SET(" and the closing bracket,
        ' including spaces and nested brackets. For example, "SET(A(1))" gives "A(1)".
        For j As Integer = i + 2 To listTokens.Count - 1 ' skip SET( first check for closing brackets that match opening ORBs of sets.
          If TypeOf listTokens(j) Is CRB Then
            ' A ")" closes the set once the closing count would exceed the count of opens seen
            ' inside.
            If closeBracketsCount + 1 > unmatchedOpenBracketsCount Then
              closingCRB = listTokens(j)
              closingCRBFound = True
              closingCRBFromSETPosition += 1
              Exit For
            Else
              accountSetName = accountSetName & listTokens(j).TokenString
              closingCRBFromSETPosition += 1
              closeBracketsCount = closeBracketsCount + 1
            End If
          Else
            closingCRBFromSETPosition += 1
            accountSetName = accountSetName & listTokens(j).TokenString
            If TypeOf listTokens(j) Is ORB Then unmatchedOpenBracketsCount = unmatchedOpenBracketsCount + 1
          End If
        Next

        ' Without a closing ")", nothing is added for SET, and scanning continues from the "("
        ' token.
        If closingCRBFound Then
          ' The token text is cut from the raw characters from SET to ")" inclusive, for example
          ' "SET(A)".
          Dim setcomplete As New AccSet(closingSETTK.TokenStartPosition, _
                   closingCRB.TokenEndPosition, _
                   New String(achars, closingSETTK.TokenStartPosition, closingCRB.TokenEndPosition - closingSETTK.TokenStartPosition + 1), _
                   accountSetName)
          colNew2.Add(setcomplete)
          i = i + closingCRBFromSETPosition - 1
        End If

      Else
        colNew2.Add(listTokens(i))
      End If
    Next

    listTokens = colNew2

    Return listTokens

  End Function

End Class
