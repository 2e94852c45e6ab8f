''' <summary>
''' Matches GL account numbers against patterns in which '?' stands for any single character. The
''' shared constructor fills static character lookup tables once, before first use. Every matching
''' method only reads these tables, so no state is shared between calls. Prefix matching walks the
''' pattern one character at a time, either case-insensitively through the letter rank table or by
''' plain equality. Range matching turns the from pattern, the to pattern and the checked string
''' into digit strings, with each letter becoming a three-digit code, and then compares them as
''' unsigned integers.
''' </summary>
Friend Class AccountMatcher

    ''' <summary>
    ''' Maps each ASCII digit character to its own character code; filled in LoadHashes like every
    ''' other table here.
    ''' </summary>
    Private Shared _numericcharshash As New Dictionary(Of Char, Integer)
    Private Shared _smallalphabethash As New Dictionary(Of Char, Integer)
    Private Shared _bigalphabethash As New Dictionary(Of Char, Integer)
    ''' <summary>
    ''' Rank tables: digits rank 0 to 9, lowercase letters 10 to 35 and uppercase letters from 36
    ''' upward, as assigned in LoadHashes.
    ''' </summary>
    Private Shared _numericcharsrankhash As New Dictionary(Of Char, Integer)
    Private Shared _smallalphabetrankhash As New Dictionary(Of Char, Integer)
    Private Shared _bigalphabetrankhash As New Dictionary(Of Char, Integer)
    ''' <summary>
    ''' Gives both cases of a letter the same rank, 0 for A/a through 25 for Z/z; this is what makes
    ''' letter comparisons case-insensitive, and it is the set IsAlpha tests against.
    ''' </summary>
    Private Shared _caseinsensitivealphabetrankhash As New Dictionary(Of Char, Integer)
    Private Shared _commoncharshash As New Dictionary(Of Char, Integer)
    ''' <summary>
    ''' Holds character codes 1 to 255 except the ASCII digits and letters, each mapped to its own
    ''' code.
    ''' </summary>
    Private Shared _nonalphnumericcharshash As New Dictionary(Of Char, Integer)
    Private Shared _asciicharshash As New Dictionary(Of Char, Integer)
    ''' <summary>
    ''' Maps codes 1 to 255 to themselves, except lowercase a-z, which map to the matching uppercase
    ''' code; range matching uses it to turn letters into numbers.
    ''' </summary>
    Private Shared _asciicharscaseinsensitivehash As New Dictionary(Of Char, Integer)
    ''' <summary>
    ''' Union of the digit ranks and the case-insensitive letter ranks, so '3' and 'D' both rank 3;
    ''' the keys never collide because digits and letters are distinct characters.
    ''' </summary>
    Private Shared _alphanumericcharscaseinsensitiverankhash As New Dictionary(Of Char, Integer)

    ''' <summary>
    ''' Runs once before any shared member is first used, so the tables are complete before any
    ''' matcher reads them. Dictionary.Add throws on a duplicate key, and an exception here leaves
    ''' the whole class unusable, so every key added in LoadHashes must be distinct.
    ''' </summary>
    Shared Sub New()
        LoadHashes()
    End Sub

    Private Shared Sub LoadHashes()
        ' The one-character string literals convert to Char keys, and the value is the character
        ' code, so '0' maps to 48.
        _numericcharshash.Add("0", Asc("0"))
        _numericcharshash.Add("1", Asc("1"))
        _numericcharshash.Add("2", Asc("2"))
        _numericcharshash.Add("3", Asc("3"))
        _numericcharshash.Add("4", Asc("4"))
        _numericcharshash.Add("5", Asc("5"))
        _numericcharshash.Add("6", Asc("6"))
        _numericcharshash.Add("7", Asc("7"))
        _numericcharshash.Add("8", Asc("8"))
        _numericcharshash.Add("9", Asc("9"))

        _numericcharsrankhash.Add("0", 0)
        _numericcharsrankhash.Add("1", 1)
        _numericcharsrankhash.Add("2", 2)
        _numericcharsrankhash.Add("3", 3)
        _numericcharsrankhash.Add("4", 4)
        _numericcharsrankhash.Add("5", 5)
        _numericcharsrankhash.Add("6", 6)
        _numericcharsrankhash.Add("7", 7)
        _numericcharsrankhash.Add("8", 8)
        _numericcharsrankhash.Add("9", 9)

        _bigalphabethash.Add("A", Asc("A"))
        _bigalphabethash.Add("B", Asc("B"))
        _bigalphabethash.Add("C", Asc("C"))
        _bigalphabethash.Add("D", Asc("D"))
        _bigalphabethash.Add("E", Asc("E"))
        _bigalphabethash.Add("F", Asc("F"))
        _bigalphabethash.Add("G", Asc("G"))
        _bigalphabethash.Add("H", Asc("H"))
        _bigalphabethash.Add("I", Asc("I"))
        _bigalphabethash.Add("J", Asc("J"))
        _bigalphabethash.Add("K", Asc("K"))
        _bigalphabethash.Add("L", Asc("L"))
        _bigalphabethash.Add("M", Asc("M"))
        _bigalphabethash.Add("N", Asc("N"))
        _bigalphabethash.Add("O", Asc("O"))
        _bigalphabethash.Add("P", Asc("P"))
        _bigalphabethash.Add("Q", Asc("Q"))
        _bigalphabethash.Add("R", Asc("R"))
        _bigalphabethash.Add("S", Asc("S"))
        _bigalphabethash.Add("T", Asc("T"))
        _bigalphabethash.Add("U", Asc("U"))
        _bigalphabethash.Add("V", Asc("V"))
        _bigalphabethash.Add("W", Asc("W"))
        _bigalphabethash.Add("X", Asc("X"))
        _bigalphabethash.Add("Y", Asc("Y"))
        _bigalphabethash.Add("Z", Asc("Z"))

        _bigalphabetrankhash.Add("A", 36)
        _bigalphabetrankhash.Add("B", 37)
        _bigalphabetrankhash.Add("C", 38)
        _bigalphabetrankhash.Add("D", 39)
        _bigalphabetrankhash.Add("E", 40)
        _bigalphabetrankhash.Add("F", 41)
        _bigalphabetrankhash.Add("G", 42)
        _bigalphabetrankhash.Add("H", 43)
        _bigalphabetrankhash.Add("I", 44)
        _bigalphabetrankhash.Add("J", 45)
        _bigalphabetrankhash.Add("K", 46)
        _bigalphabetrankhash.Add("L", 47)
        _bigalphabetrankhash.Add("M", 48)
        _bigalphabetrankhash.Add("N", 50)
        _bigalphabetrankhash.Add("O", 51)
        _bigalphabetrankhash.Add("P", 52)
        _bigalphabetrankhash.Add("Q", 53)
        _bigalphabetrankhash.Add("R", 54)
        _bigalphabetrankhash.Add("S", 55)
        _bigalphabetrankhash.Add("T", 56)
        _bigalphabetrankhash.Add("U", 57)
        _bigalphabetrankhash.Add("V", 58)
        _bigalphabetrankhash.Add("W", 59)
        _bigalphabetrankhash.Add("X", 60)
        _bigalphabetrankhash.Add("Y", 61)
        _bigalphabetrankhash.Add("Z", 62)

        _smallalphabethash.Add("a", Asc("a"))
        _smallalphabethash.Add("b", Asc("b"))
        _smallalphabethash.Add("c", Asc("c"))
        _smallalphabethash.Add("d", Asc("d"))
        _smallalphabethash.Add("e", Asc("e"))
        _smallalphabethash.Add("f", Asc("f"))
        _smallalphabethash.Add("g", Asc("g"))
        _smallalphabethash.Add("h", Asc("h"))
        _smallalphabethash.Add("i", Asc("i"))
        _smallalphabethash.Add("j", Asc("j"))
        _smallalphabethash.Add("k", Asc("k"))
        _smallalphabethash.Add("l", Asc("l"))
        _smallalphabethash.Add("m", Asc("m"))
        _smallalphabethash.Add("n", Asc("n"))
        _smallalphabethash.Add("o", Asc("o"))
        _smallalphabethash.Add("p", Asc("p"))
        _smallalphabethash.Add("q", Asc("q"))
        _smallalphabethash.Add("r", Asc("r"))
        _smallalphabethash.Add("s", Asc("s"))
        _smallalphabethash.Add("t", Asc("t"))
        _smallalphabethash.Add("u", Asc("u"))
        _smallalphabethash.Add("v", Asc("v"))
        _smallalphabethash.Add("w", Asc("w"))
        _smallalphabethash.Add("x", Asc("x"))
        _smallalphabethash.Add("y", Asc("y"))
        _smallalphabethash.Add("z", Asc("z"))

        _smallalphabetrankhash.Add("a", 10)
        _smallalphabetrankhash.Add("b", 11)
        _smallalphabetrankhash.Add("c", 12)
        _smallalphabetrankhash.Add("d", 13)
        _smallalphabetrankhash.Add("e", 14)
        _smallalphabetrankhash.Add("f", 15)
        _smallalphabetrankhash.Add("g", 16)
        _smallalphabetrankhash.Add("h", 17)
        _smallalphabetrankhash.Add("i", 18)
        _smallalphabetrankhash.Add("j", 19)
        _smallalphabetrankhash.Add("k", 20)
        _smallalphabetrankhash.Add("l", 21)
        _smallalphabetrankhash.Add("m", 22)
        _smallalphabetrankhash.Add("n", 23)
        _smallalphabetrankhash.Add("o", 24)
        _smallalphabetrankhash.Add("p", 25)
        _smallalphabetrankhash.Add("q", 26)
        _smallalphabetrankhash.Add("r", 27)
        _smallalphabetrankhash.Add("s", 28)
        _smallalphabetrankhash.Add("t", 29)
        _smallalphabetrankhash.Add("u", 30)
        _smallalphabetrankhash.Add("v", 31)
        _smallalphabetrankhash.Add("w", 32)
        _smallalphabetrankhash.Add("x", 33)
        _smallalphabetrankhash.Add("y", 34)
        _smallalphabetrankhash.Add("z", 35)

        _caseinsensitivealphabetrankhash.Add("A", 0)
        _caseinsensitivealphabetrankhash.Add("B", 1)
        _caseinsensitivealphabetrankhash.Add("C", 2)
        _caseinsensitivealphabetrankhash.Add("D", 3)
        _caseinsensitivealphabetrankhash.Add("E", 4)
        _caseinsensitivealphabetrankhash.Add("F", 5)
        _caseinsensitivealphabetrankhash.Add("G", 6)
        _caseinsensitivealphabetrankhash.Add("H", 7)
        _caseinsensitivealphabetrankhash.Add("I", 8)
        _caseinsensitivealphabetrankhash.Add("J", 9)
        _caseinsensitivealphabetrankhash.Add("K", 10)
        _caseinsensitivealphabetrankhash.Add("L", 11)
        _caseinsensitivealphabetrankhash.Add("M", 12)
        _caseinsensitivealphabetrankhash.Add("N", 13)
        _caseinsensitivealphabetrankhash.Add("O", 14)
        _caseinsensitivealphabetrankhash.Add("P", 15)
        _caseinsensitivealphabetrankhash.Add("Q", 16)
        _caseinsensitivealphabetrankhash.Add("R", 17)
        _caseinsensitivealphabetrankhash.Add("S", 18)
        _caseinsensitivealphabetrankhash.Add("T", 19)
        _caseinsensitivealphabetrankhash.Add("U", 20)
        _caseinsensitivealphabetrankhash.Add("V", 21)
        _caseinsensitivealphabetrankhash.Add("W", 22)
        _caseinsensitivealphabetrankhash.Add("X", 23)
        _caseinsensitivealphabetrankhash.Add("Y", 24)
        _caseinsensitivealphabetrankhash.Add("Z", 25)
        _caseinsensitivealphabetrankhash.Add("a", 0)
        _caseinsensitivealphabetrankhash.Add("b", 1)
        _caseinsensitivealphabetrankhash.Add("c", 2)
        _caseinsensitivealphabetrankhash.Add("d", 3)
        _caseinsensitivealphabetrankhash.Add("e", 4)
        _caseinsensitivealphabetrankhash.Add("f", 5)
        _caseinsensitivealphabetrankhash.Add("g", 6)
        _caseinsensitivealphabetrankhash.Add("h", 7)
        _caseinsensitivealphabetrankhash.Add("i", 8)
        _caseinsensitivealphabetrankhash.Add("j", 9)
        _caseinsensitivealphabetrankhash.Add("k", 10)
        _caseinsensitivealphabetrankhash.Add("l", 11)
        _caseinsensitivealphabetrankhash.Add("m", 12)
        _caseinsensitivealphabetrankhash.Add("n", 13)
        _caseinsensitivealphabetrankhash.Add("o", 14)
        _caseinsensitivealphabetrankhash.Add("p", 15)
        _caseinsensitivealphabetrankhash.Add("q", 16)
        _caseinsensitivealphabetrankhash.Add("r", 17)
        _caseinsensitivealphabetrankhash.Add("s", 18)
        _caseinsensitivealphabetrankhash.Add("t", 19)
        _caseinsensitivealphabetrankhash.Add("u", 20)
        _caseinsensitivealphabetrankhash.Add("v", 21)
        _caseinsensitivealphabetrankhash.Add("w", 22)
        _caseinsensitivealphabetrankhash.Add("x", 23)
        _caseinsensitivealphabetrankhash.Add("y", 24)
        _caseinsensitivealphabetrankhash.Add("z", 25)

        ' Copying the digit ranks first and then the letter ranks works only because the two
        ' source tables share no key.
        For Each obj As KeyValuePair(Of Char, Integer) In _numericcharsrankhash
            _alphanumericcharscaseinsensitiverankhash.Add(obj.Key, obj.Value)
        Next
        For Each obj As KeyValuePair(Of Char, Integer) In _caseinsensitivealphabetrankhash
            _alphanumericcharscaseinsensitiverankhash.Add(obj.Key, obj.Value)
        Next


        Dim i As Integer

        ' Codes 48-57, 65-90 and 97-122 are the ASCII digits and letters and fall through with no
        ' action; every other code from 1 to 255 is added, and code 0 is never added.
        For i = 1 To 255
            Select Case i
                Case 48 To 57 '0-9
                Case 65 To 90 'A-Z
                Case 97 To 122 'a-z
                Case Else
                    _nonalphnumericcharshash.Add(Convert.ToChar(i), i)
            End Select
        Next

        'Set Up a Case Insensitive asciicharhash

        For i = 1 To 255
            ' Lowercase a-z take their uppercase codes, so 'b' (98) maps to 66, the same value as
            ' 'B'.
            If i >= 97 And i <= 122 Then
                _asciicharscaseinsensitivehash.Add(Convert.ToChar(i), i - 32)
            Else
                _asciicharscaseinsensitivehash.Add(Convert.ToChar(i), i)
            End If
        Next
    End Sub

    'Returns True if the chars in the ToCheck parameter string are a
    'match for the equivalent chars in the Pattern parameter string.
    'Wildcards in the pattern match any char of the tocheck string.
    'A pattern ABC matches ABC followed by any further chars.
    'The tocheck string must be at least as long as the pattern.
    Public Shared Function StartsWithPatternCaseInsensitive(ByVal tocheck As String, ByVal pattern As String) As Boolean
        Dim toChecklen As Long
        Dim Patternlen As Long
        Dim idx As Integer

        Dim returnValue As Boolean = False
        ' A null tocheck or pattern throws here on Length; an empty pattern skips the loop and
        ' returns True for any tocheck.
        toChecklen = tocheck.Length
        Patternlen = pattern.Length

        ' A tocheck shorter than the pattern fails at once, and the result stays False.
        If toChecklen >= Patternlen Then
            returnValue = True
            For idx = 0 To Patternlen - 1
                If pattern.Chars(idx) = "?"c Then
                    Continue For
                End If
                ' Differing characters still match when both are ASCII letters with the same
                ' case-insensitive rank; any other difference, such as an accented letter or a
                ' digit against a letter, ends the scan with False. Example: pattern "a?C" against
                ' "A5c9": a/A both rank 0, '?' is skipped, C/c both rank 2, and the trailing 9
                ' lies beyond the pattern, so the result is True.
                If pattern.Chars(idx) <> tocheck.Chars(idx) Then
                    If _caseinsensitivealphabetrankhash.ContainsKey(pattern.Chars(idx)) _
                            AndAlso _caseinsensitivealphabetrankhash.ContainsKey(tocheck.Chars(idx)) Then
                        If _caseinsensitivealphabetrankhash(pattern.Chars(idx)) = _
                           _caseinsensitivealphabetrankhash(tocheck.Chars(idx)) Then
                            Continue For
                        End If
                    End If
                    returnValue = False
                    Exit For
                End If
            Next
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Works like StartsWithPatternCaseInsensitive, with the same '?' wildcard, the same length
    ''' rule and True for an empty pattern, but any differing characters fail, so 'a' does not match
    ''' 'A'.
    ''' </summary>
    Public Shared Function StartsWithPatternCaseSensitive(ByVal tocheck As String, ByVal pattern As String) As Boolean
        Dim toChecklen As Long
        Dim Patternlen As Long
        Dim idx As Integer

        Dim returnValue As Boolean = False
        toChecklen = tocheck.Length
        Patternlen = pattern.Length

        If toChecklen >= Patternlen Then
            returnValue = True
            For idx = 0 To Patternlen - 1
                If pattern.Chars(idx) = "?"c Then
                    Continue For
                End If
                If pattern.Chars(idx) <> tocheck.Chars(idx) Then
                    returnValue = False
                    Exit For
                End If
            Next
        End If

        Return returnValue

    End Function

    Private Shared Function IsWildCard(ByVal check As Char) As Boolean
        Return (check = "?"c)
    End Function

    ''' <summary>
    ''' True only for the 52 ASCII letters, since only they are keys of the case-insensitive rank
    ''' table.
    ''' </summary>
    Private Shared Function IsAlpha(ByVal check As Char) As Boolean
        Return _caseinsensitivealphabetrankhash.ContainsKey(check)
    End Function
    ''' <summary>
    ''' True only for the ASCII digits 0 to 9.
    ''' </summary>
    Private Shared Function IsDigit(ByVal check As Char) As Boolean
        Return _numericcharsrankhash.ContainsKey(check)
    End Function
    ''' <summary>
    ''' Anything that is not an ASCII letter or digit counts, including '?' and characters above
    ''' code 255.
    ''' </summary>
    Private Shared Function IsNonAlphaNumeric(ByVal check As Char) As Boolean
        Return Not _alphanumericcharscaseinsensitiverankhash.ContainsKey(check)
    End Function
    ''' <summary>
    ''' Same as IsNonAlphaNumeric except that the '?' wildcard is excluded.
    ''' </summary>
    Private Shared Function IsNonAlphaNumericAndNotWildCard(ByVal check As Char) As Boolean
        Return Not (_alphanumericcharscaseinsensitiverankhash.ContainsKey(check) OrElse check = "?"c)
    End Function
    ''' <summary>
    ''' True for exactly the characters for which IsNonAlphaNumericAndNotWildCard is False.
    ''' </summary>
    Private Shared Function IsAlphaNumericOrWildCard(ByVal check As Char) As Boolean
        Dim returnValue As Boolean = False
        If _alphanumericcharscaseinsensitiverankhash.ContainsKey(check) _
        OrElse (check = "?"c) Then
            returnValue = True
        End If
        Return returnValue
    End Function
    ''' <summary>
    ''' Returns True when the start of tocheck, after conversion to a number, lies between the
    ''' converted fromPattern and toPattern, both bounds included.
    ''' </summary>
    Public Shared Function StartsWithRangePatternCaseInsensitive(ByVal tocheck As String, ByVal fromPattern As String,
                                                                 ByVal toPattern As String) As Boolean
        Dim fromcheck As String
        Dim segmentlen As Integer
        Dim fromPatternA As String
        Dim toPatternA As String
        Dim fromPatternU As ULong
        Dim fromcheckU As ULong
        Dim toPatternU As ULong

        Dim chh As Char

        Dim returnValue As Boolean = False
        segmentlen = tocheck.Length 'the length of the segment
        Dim fromlen As Integer
        fromlen = fromPattern.Length
        Dim tolen As Integer = toPattern.Length
        ' This check uses the raw strings, before any separator is removed. Both patterns must
        ' have the same length and tocheck must be at least that long, otherwise the result is
        ' False.
        If Not ((tolen = fromlen) And (segmentlen >= tolen)) Then
            Return False
        End If
        fromcheck = tocheck

        fromPatternA = fromPattern
        toPatternA = toPattern

        'Wildcards become the lowest digit in the from pattern and the highest
        'digit in the to pattern; separators are dropped.
        fromPatternA = fromPatternA.Replace("?", "0")
        fromPatternA = fromPatternA.Replace("-", "")
        toPatternA = toPatternA.Replace("?", "9")
        toPatternA = toPatternA.Replace("-", "")
        ' Only '-' is removed from tocheck; any other character stays and is carried into the
        ' numeric conversion.
        fromcheck = fromcheck.Replace("-", "")

        'Replace each letter with its case insensitive ascii code
        For Each chh In _caseinsensitivealphabetrankhash.Keys
            ' Each letter becomes '0' followed by its two-digit uppercase code, so 'A' and 'a'
            ' both become "065". The inserted text is all digits, so later passes of this loop
            ' never change it. Example: from "1?-A", to "1?-C" and tocheck "15-B2" become "10065",
            ' "19067" and "150662".
            fromPatternA = fromPatternA.Replace(chh.ToString, _
                        "0" &
                        _asciicharscaseinsensitivehash(chh).ToString)
            toPatternA = toPatternA.Replace(chh.ToString, _
                        "0" &
                        _asciicharscaseinsensitivehash(chh).ToString)
            fromcheck = fromcheck.Replace(chh.ToString, _
                        "0" &
                        _asciicharscaseinsensitivehash(chh).ToString)
        Next chh

        'The tocheck must not be shorter than the converted to pattern
        If toPatternA.Length > fromcheck.Length Then Return False

        'Extra chars in the tocheck are ignored ( 00000121 AND 000001 will match)
        'Limit the tocheck to the length of the patterns:
        fromcheck = fromcheck.Substring(0, toPatternA.Length)

        'Convert the results to their unsigned numeric equivalents and compare;
        'a badly formed expression does not match.
        fromPatternU = 0UL
        fromcheckU = 0UL
        toPatternU = 0UL
        ' TryParse fails on any leftover non-digit character and on values above ULong.MaxValue,
        ' which has twenty digits and can be reached with a few letters at three digits each; any
        ' failure leaves the result False.
        If ULong.TryParse(fromcheck, fromcheckU) _
                AndAlso ULong.TryParse(fromPatternA, fromPatternU) _
                AndAlso ULong.TryParse(toPatternA, toPatternU) Then
            ' Both bounds are inclusive; in the example 10065 <= 15066 <= 19067, so the result is
            ' True.
            If fromcheckU >= fromPatternU AndAlso fromcheckU <= toPatternU Then returnValue = True
        End If
        Return returnValue
    End Function
End Class
