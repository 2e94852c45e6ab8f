' Turns a GL year expression such as "2010:2012, 2015" or "2010 to 2012" into a list of
' single-year and year-range parts. Parser.Parse calls Scanner.Scan, which asks Tokens.GetIfMatch
' for a token at each position, then fuses year, separator, year into one YearRange. The parser
' removes Spaces tokens, checks the separators, then checks for InvalidChars, recording the
' zero-based start of the offending token. Only then does it build GLYearSingle and GLYearRange
' objects. The Tokens prototypes are shared, and their fields are overwritten on every Match call.
Namespace Sage.BI.ExcelFunctions.Financial.GLYear
    'contains Scanner, Tokens, Parser and tokens used by GLYear expressions
    Friend Class Parser
        ''' <summary>
        ''' Zero-based offset into the expression of the token that failed validation; it stays 0
        ''' until some check fails.
        ''' </summary>
        Private mintParseErrorPosition As Integer

        Public ReadOnly Property ParseErrorPosition() As Integer
            Get
                Return mintParseErrorPosition
            End Get
        End Property

        ''' <summary>
        ''' An empty or null expression scans to no tokens and is reported Valid with an empty list.
        ''' On any failure, GLYearList is not reassigned, so the caller keeps whatever list it
        ''' passed in.
        ''' </summary>
        Public Function Parse(ByVal GLYear As String, ByRef GLYearList As List(Of GLYearBase)) As ParseResult
            Dim scan As New Scanner
            Dim scanned As List(Of IToken) = scan.Scan(GLYear)
            Dim stripped As List(Of IToken) = StripSpaces(scanned)
            ' Ranges are checked before characters, so an expression with both faults reports
            ' InvalidRange and the separator's position.
            If Not YearRangesValid(stripped) Then
                Return ParseResult.InvalidRange
            End If
            If Not CharsValid(stripped) Then
                Return ParseResult.InvalidChars
            End If
            BuildGLYearList(GLYearList, stripped)
            Return ParseResult.Valid
        End Function

        ''' <summary>
        ''' Only YearBase tokens become parts, so commas are not checked. "2010 2012" and
        ''' "2010,,2012" each still give two single-year parts. A single part gets the digit string
        ''' as both its Text and its year.
        ''' </summary>
        Private Sub BuildGLYearList(ByRef GLYearList As List(Of GLYearBase), ByVal tokens As List(Of IToken))
            GLYearList = New List(Of GLYearBase)
            Dim glSingle As GLYearSingle
            Dim glRange As GLYearRange
            For i As Integer = 0 To tokens.Count - 1
                If TypeOf tokens(i) Is YearBase Then
                    If TypeOf tokens(i) Is YearSingle Then
                        glSingle = New GLYearSingle(tokens(i).TokenString, DirectCast(tokens(i), YearSingle).TokenString)
                        GLYearList.Add(glSingle)
                    ElseIf TypeOf tokens(i) Is YearRange Then
                        glRange = New GLYearRange(tokens(i).TokenString, DirectCast(tokens(i), YearRange).FromYear, DirectCast(tokens(i), YearRange).ToYear)
                        GLYearList.Add(glRange)
                    Else
                        Throw New Exception("Unhandled yearbase subclass")
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Stops at the first InvalidChars token, so the reported position is the earliest bad run.
        ''' </summary>
        Private Function CharsValid(ByVal tokens As List(Of IToken)) As Boolean
            For Each token As IToken In tokens
                If TypeOf token Is InvalidChars Then
                    mintParseErrorPosition = token.TokenStartPosition
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Valid separators were already fused into YearRange by the Scanner, so any separator
        ''' still here lacks a single year on one side. For example, "2010:2011:2012" scans to
        ''' range, separator, single, and fails at position 9, the second colon. ":2012" fails at 0,
        ''' and "2012:" fails at 4.
        ''' </summary>
        Private Function YearRangesValid(ByVal tokens As List(Of IToken)) As Boolean
            For i As Integer = 0 To tokens.Count - 1
                If TypeOf tokens(i) Is YearRangeSeparator Then
                    'a range separator can neither start nor end the expression
                    If i = 0 OrElse i = tokens.Count - 1 Then
                        mintParseErrorPosition = tokens(i).TokenStartPosition
                        Return False
                    End If
                    If Not TypeOf tokens(i - 1) Is YearSingle Then
                        mintParseErrorPosition = tokens(i).TokenStartPosition
                        Return False
                    End If
                    If Not TypeOf tokens(i + 1) Is YearSingle Then
                        mintParseErrorPosition = tokens(i).TokenStartPosition
                        Return False
                    End If
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Runs before the separator checks, so a Spaces token between a separator and a year would
        ''' not count as a neighbour.
        ''' </summary>
        Private Function StripSpaces(ByVal tokens As List(Of IToken)) As List(Of IToken)
            Dim lst As New List(Of IToken)
            For Each token As IToken In tokens
                If Not TypeOf token Is Spaces Then
                    lst.Add(token)
                End If
            Next
            Return lst
        End Function

        ''' <summary>
        ''' The member name, lowercased, is placed in the error text built from an invalid
        ''' expression.
        ''' </summary>
        Public Enum ParseResult As Integer
            Valid = 0
            InvalidRange = 1
            InvalidChars = 2
        End Enum
    End Class

    Friend Class Scanner
        Shared Sub New()
        End Sub

        Public Function Scan(ByVal GLLink As String) As List(Of IToken)
            Dim toadvance As Integer
            Dim chars() As Char
            Dim token As IToken
            Dim merged As List(Of IToken)
            Dim lst As New List(Of IToken)
            ' Null and empty input return an empty token list rather than throwing.
            If String.IsNullOrEmpty(GLLink) Then
                Return lst
            End If
            chars = GLLink.ToCharArray()
            toadvance = 0

            Dim range As YearRange
            ' Each pass moves i forward by toadvance, because the -1 here cancels the For step. An
            ' advance of 0 would leave i unchanged, so forward progress depends on some prototype
            ' matching every character.
            For i As Integer = 0 To chars.Length - 1
                token = Tokens.GetIfMatch(i, chars, toadvance)
                If token IsNot Nothing Then
                    lst.Add(token)
                End If
                i += toadvance - 1
            Next

            'combine year, separator, year into a single year range token
            merged = New List(Of IToken)
            ' Fuses each single, separator, single triple into one YearRange that spans from the
            ' first year's start to the second year's end. For example, tokens 2010(0-3) ":"(4)
            ' 2012(5-8) "," 2015 become YearRange(0-8,"2010:2012"), comma, single. The j += 2
            ' skips the two tokens just consumed.
            For j As Integer = 0 To lst.Count - 1
                If j + 2 < lst.Count AndAlso TypeOf lst(j) Is YearSingle AndAlso TypeOf lst(j + 1) Is YearRangeSeparator AndAlso TypeOf lst(j + 2) Is YearSingle Then
                    range = New YearRange(lst(j).TokenStartPosition, lst(j + 2).TokenEndPosition, lst(j).TokenString & lst(j + 1).TokenString & lst(j + 2).TokenString, lst(j).TokenString, lst(j + 2).TokenString)
                    merged.Add(range)
                    j += 2
                Else
                    merged.Add(lst(j))
                End If
            Next
            lst = merged
            Return lst
        End Function
    End Class

    ''' <summary>
    ''' Order is priority. The separator comes before Spaces so that whitespace around ":" or "to"
    ''' becomes part of the separator. YearSingle comes before InvalidChars, and InvalidChars only
    ''' sees positions no other prototype matched.
    ''' </summary>
    Friend Class Tokens
        Private Shared mlstTokens As List(Of IToken)

        Shared Sub New()
            mlstTokens = New List(Of IToken)
            mlstTokens.Add(New YearRangeSeparator())
            mlstTokens.Add(New Spaces())
            mlstTokens.Add(New COMMA())
            mlstTokens.Add(New YearSingle())
            mlstTokens.Add(New InvalidChars())
        End Sub

        ''' <summary>
        ''' Returns the first token produced. If none match, it returns Nothing, with
        ''' toadvancebyiffound as left by the last prototype tried.
        ''' </summary>
        Public Shared Function GetIfMatch(ByRef pos As Integer, ByRef chars As Char(), ByRef toadvancebyiffound As Integer) As IToken
            Dim ObjInstance As IToken = Nothing
            For i As Integer = 0 To mlstTokens.Count - 1
                If mlstTokens(i).Match(pos, chars, ObjInstance, toadvancebyiffound) Then Return ObjInstance
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Marker base type; BuildGLYearList uses a TypeOf YearBase test to pick out year tokens from
    ''' the others.
    ''' </summary>
    Public MustInherit Class YearBase
        
    End Class

    Friend Class YearRange
        Inherits YearBase
        Implements IToken
        Private mstrTokenString As String
        Private mintTokenStart As Integer
        Private mintTokenEnd As Integer
        ''' <summary>
        ''' The bounds stay as digit strings; GLYearRange converts them to integers.
        ''' </summary>
        Private mstrFrom As String
        Private mstrTo As String

        Public Sub New(ByVal tokenStart As Integer, ByVal tokenEnd As Integer, ByVal tokenString As String, ByVal [from] As String, ByVal [to] As String)
            mintTokenStart = tokenStart
            mintTokenEnd = tokenEnd
            mstrTokenString = tokenString
            mstrFrom = [from]
            mstrTo = [to]
        End Sub

        Public ReadOnly Property FromYear() As String
            Get
                Return mstrFrom
            End Get
        End Property

        Public ReadOnly Property ToYear() As String
            Get
                Return mstrTo
            End Get
        End Property

        'A year range is built by the Scanner from its parts and is never matched directly
        Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As Financial.GLYear.IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements Financial.GLYear.IToken.Match
            instanceifmatch = Nothing
            toadvancebyiffound = 0
            Return False
        End Function

        Public ReadOnly Property TokenEndPosition() As Integer Implements Financial.GLYear.IToken.TokenEndPosition
            Get
                Return mintTokenEnd
            End Get
        End Property

        Public ReadOnly Property TokenStartPosition() As Integer Implements Financial.GLYear.IToken.TokenStartPosition
            Get
                Return mintTokenStart
            End Get
        End Property

        Public ReadOnly Property TokenString() As String Implements Financial.GLYear.IToken.TokenString
            Get
                Return mstrTokenString
            End Get
        End Property
    End Class

    Friend Class YearSingle
        Inherits YearBase
        Implements IToken
        Private mstrTokenString As String
        Private mintTokenStart As Integer
        Private mintTokenEnd As Integer

        Public Sub New()
        End Sub

        Public Sub New(ByVal tokenStart As Integer, ByVal tokenEnd As Integer, ByVal tokenString As String)
            mintTokenStart = tokenStart
            mintTokenEnd = tokenEnd
            mstrTokenString = tokenString
        End Sub

        Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As Financial.GLYear.IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements Financial.GLYear.IToken.Match
            ' Takes the longest run of digits starting at pos; an end of -1 means pos was not a
            ' digit. For example, "2015," at pos 0 gives end 3, token "2015" and an advance of 4.
            mintTokenStart = pos
            mintTokenEnd = -1
            For i As Integer = pos To chars.Length - 1
                If Not Char.IsDigit(chars(i)) Then Exit For
                mintTokenEnd = i
            Next
            If mintTokenEnd = -1 Then
                instanceifmatch = Nothing
                toadvancebyiffound = 0
                Return False
            End If
            mstrTokenString = New String(chars, mintTokenStart, mintTokenEnd - mintTokenStart + 1)
            instanceifmatch = New YearSingle(mintTokenStart, mintTokenEnd, mstrTokenString)
            toadvancebyiffound = mintTokenEnd - mintTokenStart + 1
            Return True
        End Function

        Public ReadOnly Property TokenEndPosition() As Integer Implements Financial.GLYear.IToken.TokenEndPosition
            Get
                Return mintTokenEnd
            End Get
        End Property

        Public ReadOnly Property TokenStartPosition() As Integer Implements Financial.GLYear.IToken.TokenStartPosition
            Get
                Return mintTokenStart
            End Get
        End Property

        Public ReadOnly Property TokenString() As String Implements Financial.GLYear.IToken.TokenString
            Get
                Return mstrTokenString
            End Get
        End Property
    End Class

    Friend Class YearRangeSeparator
        Implements IToken

        Private mstrTokenString As String
        Private mintTokenStart As Integer
        Private mintTokenEnd As Integer

        Public Sub New()
        End Sub

        Public Sub New(ByVal tokenStart As Integer, ByVal tokenEnd As Integer, ByVal tokenString As String)
            mintTokenStart = tokenStart
            mintTokenEnd = tokenEnd
            mstrTokenString = tokenString
        End Sub

        ''' <summary>
        ''' Accepts optional whitespace, then either ":" or a case-insensitive "to", then optional
        ''' whitespace. The "to" form is accepted only with at least one space on each side, and
        ''' only whitespace follows the colon or "to". Once either is found, another ":" or "to"
        ''' ends the scan, so foundto and foundcolon are never both true.
        ''' </summary>
        Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As Financial.GLYear.IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements Financial.GLYear.IToken.Match
            Dim leadingspaces As Int16 = 0
            Dim trailingspaces As Int16 = 0
            Dim foundto As Boolean = False
            Dim foundcolon As Boolean = False
            Dim scanpastendofto As Boolean = False 'true if we are scanning while in the TO: token
            For i As Integer = pos To chars.Length - 1
                If Char.IsWhiteSpace(chars(i)) Then 'white space 
                    If scanpastendofto Then
                        trailingspaces += 1
                    Else
                        leadingspaces += 1
                    End If
                ElseIf Not scanpastendofto AndAlso chars(i) = ":" Then 'year range separator
                    foundcolon = True
                    scanpastendofto = True     'Trailing spaces allowed after TO
                ElseIf Not scanpastendofto AndAlso Char.ToUpper(chars(i)) = "T" Then
                    'Check for O at i + 1 but dont go past the end
                    If i + 1 < chars.Length AndAlso Char.ToUpper(chars(i + 1)) = "O" Then
                        ' Steps past the "O" so the next pass sees what follows "to".
                        i += 1
                        foundto = True
                        scanpastendofto = True
                    Else
                        Exit For
                    End If
                Else 'The string has characters after the potential range token that disqualifies it as a YEARRANGESEPARATOR
                    Exit For
                End If
            Next

            ' Length is the two spaces counts plus 2 letters. For example, "2010 to 2012" at pos 4
            ' has 1 leading and 1 trailing space, giving end 7, the string " to " and an advance
            ' of 4. Without a space on both sides, the match fails and the letters fall through to
            ' later tokens.
            If foundto AndAlso leadingspaces > 0 AndAlso trailingspaces > 0 Then
                mintTokenStart = pos
                mintTokenEnd = pos - 1 + leadingspaces + trailingspaces + 2
                mstrTokenString = New String(chars, mintTokenStart, mintTokenEnd - mintTokenStart + 1)
                instanceifmatch = New YearRangeSeparator(mintTokenStart, mintTokenEnd, mstrTokenString)
                toadvancebyiffound = mintTokenEnd - mintTokenStart + 1 'to advance 1 past the end (end is an inclusive position in the array)
                Return True
            ElseIf foundcolon Then 'Found colon is the all-important case for the existing Single Year Range expression where a single colon separates the years
                mintTokenStart = pos
                mintTokenEnd = pos - 1 + leadingspaces + trailingspaces + 1
                mstrTokenString = New String(chars, mintTokenStart, mintTokenEnd - mintTokenStart + 1)
                instanceifmatch = New YearRangeSeparator(mintTokenStart, mintTokenEnd, mstrTokenString)
                toadvancebyiffound = mintTokenEnd - mintTokenStart + 1 'to advance 1 past the end (end is an inclusive position in the array)
                Return True
            Else
                instanceifmatch = Nothing
                toadvancebyiffound = 0
                Return False
            End If
        End Function

        Public ReadOnly Property TokenEndPosition() As Integer Implements Financial.GLYear.IToken.TokenEndPosition
            Get
                Return mintTokenEnd
            End Get
        End Property

        Public ReadOnly Property TokenStartPosition() As Integer Implements Financial.GLYear.IToken.TokenStartPosition
            Get
                Return mintTokenStart
            End Get
        End Property

        Public ReadOnly Property TokenString() As String Implements Financial.GLYear.IToken.TokenString
            Get
                Return mstrTokenString
            End Get
        End Property
    End Class

    Friend Class COMMA
        Implements IToken

        Private mstrTokenString As String
        Private mintTokenStart As Integer
        Private mintTokenEnd As Integer

        Public Sub New()
        End Sub

        Public Sub New(ByVal tokenStart As Integer, ByVal tokenEnd As Integer, ByVal tokenString As String)
            mintTokenStart = tokenStart
            mintTokenEnd = tokenEnd
            mstrTokenString = tokenString
        End Sub

        Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As Financial.GLYear.IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements Financial.GLYear.IToken.Match
            ' Matches exactly one ',' at pos; a run of commas gives one token per comma.
            If chars(pos) = "," Then
                toadvancebyiffound = 1
                mintTokenStart = pos
                mintTokenEnd = pos
                mstrTokenString = chars(pos)
                instanceifmatch = New COMMA(mintTokenStart, mintTokenEnd, mstrTokenString)
                Return True
            Else
                instanceifmatch = Nothing
                toadvancebyiffound = 0
                Return False
            End If
        End Function

        Public ReadOnly Property TokenEndPosition() As Integer Implements Financial.GLYear.IToken.TokenEndPosition
            Get
                Return mintTokenEnd
            End Get
        End Property

        Public ReadOnly Property TokenStartPosition() As Integer Implements Financial.GLYear.IToken.TokenStartPosition
            Get
                Return mintTokenStart
            End Get
        End Property

        Public ReadOnly Property TokenString() As String Implements Financial.GLYear.IToken.TokenString
            Get
                Return mstrTokenString
            End Get
        End Property
    End Class

End Namespace
