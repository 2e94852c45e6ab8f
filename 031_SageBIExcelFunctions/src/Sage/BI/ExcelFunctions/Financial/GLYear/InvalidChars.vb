' Collects a run of characters that are neither whitespace nor digits into a single token. Like
' the other token types, an empty-constructor instance does the matching, and each hit yields a
' new instance holding the start, the inclusive end and the text of the run.
Option Explicit On

Namespace Sage.BI.ExcelFunctions.Financial.GLYear
    Friend Class InvalidChars : Implements IToken

#Region " Member Variables "
        Private mstrTokenString As String
        Private mintTokenStart As Integer
        Private mintTokenEnd As Integer
#End Region

        Public Sub New()
        End Sub

        Sub New(ByVal tokenStart As Integer, ByVal tokenEnd As Integer, ByVal tokenString As String)
            mintTokenStart = tokenStart
            mintTokenEnd = tokenEnd
            mstrTokenString = tokenString
        End Sub

#Region " Interface Implementations "
        ''' <summary>
        ''' Stops at the first whitespace character or digit, or at the end of the array. For "ab 1"
        ''' with pos 0, the count is 2, so the token spans 0 to 1 with text "ab" and the caller
        ''' advances 2.
        ''' </summary>
        Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements IToken.Match
            'count non whitespace chars until or to the end of string
            Dim count As Integer = 0
            ' chars(pos) is never read directly. A pos at or past the end just leaves the loop
            ' empty and gives count 0.
            For inner As Integer = pos To chars.Length - 1
                If Char.IsWhiteSpace(chars(inner)) OrElse Char.IsDigit(chars(inner)) Then
                    Exit For
                End If
                count += 1
            Next

            ' A digit or whitespace character at pos gives count 0, so nothing matches and the
            ' caller does not advance.
            If count = 0 Then
                instanceifmatch = Nothing
                toadvancebyiffound = 0
                Return False
            End If

            toadvancebyiffound = count
            mintTokenStart = pos
            ' The end index is inclusive, hence the minus one; a one-character run has start equal
            ' to end.
            mintTokenEnd = pos + count - 1
            mstrTokenString = New String(chars, mintTokenStart, mintTokenEnd - mintTokenStart + 1)
            instanceifmatch = New InvalidChars(mintTokenStart, mintTokenEnd, mstrTokenString)
            Return True
        End Function

        Public ReadOnly Property TokenEndPosition() As Integer Implements IToken.TokenEndPosition
            Get
                Return mintTokenEnd
            End Get
        End Property

        Public ReadOnly Property TokenStartPosition() As Integer Implements IToken.TokenStartPosition
            Get
                Return mintTokenStart
            End Get
        End Property

        Public ReadOnly Property TokenString() As String Implements IToken.TokenString
            Get
                Return mstrTokenString
            End Get
        End Property

#End Region

    End Class
End Namespace
