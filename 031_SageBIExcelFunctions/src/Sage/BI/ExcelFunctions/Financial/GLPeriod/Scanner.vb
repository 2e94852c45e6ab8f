Namespace Sage.BI.ExcelFunctions.Financial.GLPeriod
    ''' <summary>
    ''' Turns period text into tokens, then folds each period, separator, period triple into one
    ''' PeriodRange.
    ''' </summary>
    Friend Class Scanner

        Shared Sub New()
        End Sub

        Sub New()

            'Constructor

        End Sub

        'takes glink string
        'get tokens from it
        'get list of tokens back
        'simplify consolidate tokens... if require
        'Different tokens could be consolidated into one big token?
        'Cater for simple admin access gaccess case, get a list of tokens 0-9 separated by GTO GTO or a range of tokens 3 to 4 or a single token 8
        Public Function Scan(ByVal GLLink As String) As List(Of IToken)
            ' Null or empty text returns an empty list, which the parser treats as Valid.
            Dim lstTokens As New List(Of IToken)
            Dim toadvancebyiffound As Integer = 0

            'return if GLLink string is nothing
            If String.IsNullOrEmpty(GLLink) Then
                Return lstTokens
            End If

            Dim Chars() As Char = GLLink.ToCharArray

            Dim tok As IToken
            ' After a match, outer is moved by the advance minus one because Next adds the last
            ' step. For example, an advance of 4 moves outer from 2 to 6.
            For outer As Integer = 0 To Chars.Length - 1 'index to next expression/token
                tok = Tokens.GetIfMatch(outer, Chars, toadvancebyiffound)
                If Not tok Is Nothing Then
                    lstTokens.Add(tok)
                End If
                'advance by that many chars
                outer += (toadvancebyiffound - 1)
            Next

            'now consolidate the list of tokens
            Dim lstTokensConsolidated As New List(Of IToken)
            'T O, 32 to 48
            'space, 32, space, to, space, 48
            For inner As Integer = 0 To lstTokens.Count - 1
                ' Spaces are still present at this point. Folding works because the separator
                ' token already holds its own whitespace. For example, "32 to 48" folds into one
                ' PeriodRange spanning 0 to 7.
                If inner + 2 < lstTokens.Count AndAlso _
                TypeOf lstTokens.Item(inner) Is PeriodSingle AndAlso _
                TypeOf lstTokens.Item(inner + 1) Is PeriodRangeSeparator AndAlso _
                TypeOf lstTokens.Item(inner + 2) Is PeriodSingle Then
                    Dim prng As New PeriodRange( _
                        lstTokens.Item(inner).TokenStartPosition, _
                        lstTokens.Item(inner + 2).TokenEndPosition, _
                        lstTokens.Item(inner).TokenString & lstTokens.Item(inner + 1).TokenString & lstTokens.Item(inner + 2).TokenString, _
                        lstTokens.Item(inner).TokenString, _
                        lstTokens.Item(inner + 2).TokenString)
                    lstTokensConsolidated.Add(prng)

                    ' Skips the separator and second period. Next supplies the third step.
                    inner += 2
                Else
                    'add 1 token that not part of the above consolidation
                    lstTokensConsolidated.Add(lstTokens.Item(inner))
                End If


            Next

            Return lstTokensConsolidated

        End Function


    End Class
End Namespace
