''' <summary>
''' Matches account-style strings against patterns in which '?' stands for any single character.
''' Lookup tables built once in the constructor give each ASCII digit and letter a code or a rank.
''' The case-insensitive letter ranks let 'a' and 'A' compare equal, and the upper-case code table
''' lets letters be spelled as digits. The prefix methods compare character by character up to the
''' pattern length. The range method turns the value and both bounds into numbers and tests that the
''' value lies between them, inclusive. The equality methods wrap String.Equals.
''' </summary>
Friend Class Matcher

#Region "Private Variables"

	''' <summary>
	''' Maps each digit character to its character code, '0' to 48 through '9' to 57.
	''' </summary>
	Private _numericcharshash As New Dictionary(Of Char, Int32)
	Private _smallalphabethash As New Dictionary(Of Char, Int32)
	Private _bigalphabethash As New Dictionary(Of Char, Int32)

	''' <summary>
	''' Maps each digit to its numeric value 0 to 9. IsDigit and the combined alphanumeric table
	''' rely on its keys.
	''' </summary>
	Private _numericcharsrankhash As New Dictionary(Of Char, Int32)
	''' <summary>
	''' Lower-case ranks run from 10 to 35, continuing after the ten digit ranks.
	''' </summary>
	Private _smallalphabetrankhash As New Dictionary(Of Char, Int32)
	Private _bigalphabetrankhash As New Dictionary(Of Char, Int32)
	''' <summary>
	''' Both cases of a letter share one rank from 0 to 25, so comparing ranks treats 'a' and 'A' as
	''' equal. IsAlpha and the case-insensitive prefix matcher use only this table.
	''' </summary>
	Private _caseinsensitivealphabetrankhash As New Dictionary(Of Char, Int32)

	Private _commoncharshash As New Dictionary(Of Char, Int32)
	''' <summary>
	''' Holds every code from 1 to 255 that is not an ASCII digit or letter, each mapped to its own
	''' code.
	''' </summary>
	Private _nonalphnumericcharshash As New Dictionary(Of Char, Int32)

	Private _asciicharshash As New Dictionary(Of Char, Int32)

	''' <summary>
	''' Codes 1 to 255 map to themselves, except that lower-case letters map to the upper-case code.
	''' The range matcher uses this table to spell letters as digits.
	''' </summary>
	Private _asciicharscaseinsensitivehash As New Dictionary(Of Char, Int32)

	'Alphanumeric 
	Private _alphanumericcharscaseinsensitiverankhash As New Dictionary(Of Char, Int32)

#End Region

#Region "Constructor And Initialization Methods"

	Public Sub New()

		LoadHashes()
	End Sub

	''' <summary>
	''' Dictionary.Add throws on a repeated key, so each character may appear only once per table.
	''' </summary>
	Private Sub LoadHashes()

		_numericcharshash.Add("0", 48)
		_numericcharshash.Add("1", 49)
		_numericcharshash.Add("2", 50)
		_numericcharshash.Add("3", 51)
		_numericcharshash.Add("4", 52)
		_numericcharshash.Add("5", 53)
		_numericcharshash.Add("6", 54)
		_numericcharshash.Add("7", 55)
		_numericcharshash.Add("8", 56)
		_numericcharshash.Add("9", 57)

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

		_bigalphabethash.Add("A", 65)
		_bigalphabethash.Add("B", 66)
		_bigalphabethash.Add("C", 67)
		_bigalphabethash.Add("D", 68)
		_bigalphabethash.Add("E", 69)
		_bigalphabethash.Add("F", 70)
		_bigalphabethash.Add("G", 71)
		_bigalphabethash.Add("H", 72)
		_bigalphabethash.Add("I", 73)
		_bigalphabethash.Add("J", 74)
		_bigalphabethash.Add("K", 75)
		_bigalphabethash.Add("L", 76)
		_bigalphabethash.Add("M", 77)
		_bigalphabethash.Add("N", 78)
		_bigalphabethash.Add("O", 79)
		_bigalphabethash.Add("P", 80)
		_bigalphabethash.Add("Q", 81)
		_bigalphabethash.Add("R", 82)
		_bigalphabethash.Add("S", 83)
		_bigalphabethash.Add("T", 84)
		_bigalphabethash.Add("U", 85)
		_bigalphabethash.Add("V", 86)
		_bigalphabethash.Add("W", 87)
		_bigalphabethash.Add("X", 88)
		_bigalphabethash.Add("Y", 89)
		_bigalphabethash.Add("Z", 90)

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

		_smallalphabethash.Add("a", 97)
		_smallalphabethash.Add("b", 98)
		_smallalphabethash.Add("c", 99)
		_smallalphabethash.Add("d", 100)
		_smallalphabethash.Add("e", 101)
		_smallalphabethash.Add("f", 102)
		_smallalphabethash.Add("g", 103)
		_smallalphabethash.Add("h", 104)
		_smallalphabethash.Add("i", 105)
		_smallalphabethash.Add("j", 106)
		_smallalphabethash.Add("k", 107)
		_smallalphabethash.Add("l", 108)
		_smallalphabethash.Add("m", 109)
		_smallalphabethash.Add("n", 110)
		_smallalphabethash.Add("o", 111)
		_smallalphabethash.Add("p", 112)
		_smallalphabethash.Add("q", 113)
		_smallalphabethash.Add("r", 114)
		_smallalphabethash.Add("s", 115)
		_smallalphabethash.Add("t", 116)
		_smallalphabethash.Add("u", 117)
		_smallalphabethash.Add("v", 118)
		_smallalphabethash.Add("w", 119)
		_smallalphabethash.Add("x", 120)
		_smallalphabethash.Add("y", 121)
		_smallalphabethash.Add("z", 122)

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

		Dim kvp As KeyValuePair(Of Char, Int32)

		' Digit ranks and letter ranks are merged here. Their values overlap ('0' and 'A' are both
		' 0), but only the keys are ever checked, so this table just answers whether a character
		' is an ASCII digit or letter.
		For Each kvp In _numericcharsrankhash
			_alphanumericcharscaseinsensitiverankhash.Add(kvp.Key, kvp.Value)
		Next
		For Each kvp In _caseinsensitivealphabetrankhash
			_alphanumericcharscaseinsensitiverankhash.Add(kvp.Key, kvp.Value)
		Next

		Dim i As Integer

		' Only codes 1 to 255 are added, so the null character and anything beyond 255 are not
		' keys.
		For i = 1 To 255
			If Not ((i >= 48 And i <= 57) _
			  Or (i >= 65 And i <= 90) _
			  Or (i >= 97 And i <= 122)) Then


				_nonalphnumericcharshash.Add(Convert.ToChar(i), i)
			End If
		Next

		For i = 1 To 255
			If (i >= 97 And i <= 122) Then
				' Subtracting 32 turns a lower-case code into the upper-case one, e.g. 'k' (107)
				' becomes 75, the same value as 'K'.
				_asciicharscaseinsensitivehash.Add(Convert.ToChar(i), (i - 32))
			Else
				_asciicharscaseinsensitivehash.Add(Convert.ToChar(i), (i))
			End If
		Next

	End Sub

#End Region

#Region "Matching Methods"

	Public Function IsEqualCaseSensitive(tocheck As String, pattern As String) As Boolean

		Dim isRealEqual As Boolean = False

		' String.Equals without options is an ordinal, case-sensitive comparison; a Nothing
		' tocheck throws NullReferenceException.
		isRealEqual = tocheck.Equals(pattern)

		Return isRealEqual
	End Function

	Public Function IsEqualCaseInSensitive(tocheck As String, pattern As String) As Boolean

		' OrdinalIgnoreCase compares character codes after simple case folding, without culture
		' rules.
		Dim isRealEqual As Boolean = tocheck.Equals(pattern, StringComparison.OrdinalIgnoreCase)

		Return isRealEqual
	End Function

	Public Function IsLikeCaseInsensitive(tocheck As String, pattern As String) As Boolean

		Dim isRealEqual As Boolean = False

		Return isRealEqual
	End Function

	''' <summary>
	''' One issue must be solved for StartsWithPatternCaseInsensitive
	''' in fact the "[" is a escape for like command within SQL
	''' So there could be a more classic way to deal with this so 
	''' this kind of classic patterns
	''' </summary>
	''' <param name="tocheck"></param>
	''' <param name="pattern"></param>
	''' <returns></returns>
	Public Function StartsWithPatternCaseInsensitive(tocheck As String, pattern As String) As Boolean

		' Hyphens are stripped from the value only when the pattern has none, so "4000-10" matches
		' pattern "400010". When the pattern contains hyphens, they must line up with hyphens in
		' the value.
		If Not pattern.Contains("-") Then
			'This processing is only done with patterns
			'Without '-'
			tocheck = tocheck.Replace("-", "")
		End If

		Dim longslongertocheck As Int64
		Dim longslongshorterkey As Int64
		Dim startsWith As Boolean = False

		longslongertocheck = tocheck.Length
		longslongshorterkey = pattern.Length

		' The length is checked after hyphen stripping, and a shorter value never matches. An
		' empty pattern matches any value because the loop never runs.
		If longslongertocheck >= longslongshorterkey Then

			startsWith = True

			For i As Int32 = 0 To (longslongshorterkey - 1)

				' '?' accepts any character at its position, including a hyphen.
				If pattern(i) = "?"c Then Continue For

				If pattern(i) <> tocheck(i) Then

					' Differing characters pass only when both are ASCII letters of the same rank.
					' For example, with tocheck "ab-12" and pattern "A?1", the value becomes
					' "ab12"; 'A' and 'a' both rank 0, the '?' is skipped and '1' equals '1', so
					' the result is True. Any other difference, such as a digit against a letter,
					' fails.
					If Me._caseinsensitivealphabetrankhash.ContainsKey(pattern(i)) _
						AndAlso Me._caseinsensitivealphabetrankhash.ContainsKey(tocheck(i)) Then

						If Me._caseinsensitivealphabetrankhash(pattern(i)) _
							= Me._caseinsensitivealphabetrankhash(tocheck(i)) Then

							Continue For
						Else
							startsWith = False
							Exit For
						End If

					Else
						startsWith = False
						Exit For
					End If

				End If
			Next
		End If

		Return startsWith
	End Function

	''' <summary>
	''' Uses the same prefix walk without hyphen removal or case folding, so "AB12" matches "A?1"
	''' but "ab12" does not.
	''' </summary>
	Public Function StartsWithPatternCaseSensitive(tocheck As String, pattern As String) As Boolean
		'Case Sensitive
		'Can optimized by a dichotomic search

		Dim longslongertocheck As Int64
		Dim longslongshorterkey As Int64
		Dim startsWith As Boolean = False

		longslongertocheck = tocheck.Length
		longslongshorterkey = pattern.Length

		If longslongertocheck >= longslongshorterkey Then

			startsWith = True

			For i As Int32 = 0 To (longslongshorterkey - 1)

				If pattern(i) = "?"c Then Continue For

				If pattern(i) <> tocheck(i) Then
					startsWith = False
					Exit For
				End If
			Next
		End If

		Return startsWith
	End Function

	Private Function IsWildCard(check As Char) As Boolean
		If check = "?"c Then

			Return True
		End If
		Return False
	End Function

	Private Function IsAlpha(check As Char) As Boolean
		Return _caseinsensitivealphabetrankhash.ContainsKey(check)
	End Function

	Private Function IsDigit(check As Char) As Boolean
		Return _numericcharsrankhash.ContainsKey(check)
	End Function

	''' <summary>
	''' '?' counts as non-alphanumeric here, unlike in IsNonAlphaNumericAndNotWildCard.
	''' </summary>
	Private Function IsNonAlphaNumeric(check As Char) As Boolean
		Return Not _alphanumericcharscaseinsensitiverankhash.ContainsKey(check)
	End Function

	Private Function IsNonAlphaNumericAndNotWildCard(check As Char) As Boolean
		If _
			_alphanumericcharscaseinsensitiverankhash.ContainsKey(check) _
			OrElse check = "?"c Then

			Return False
		End If
		Return True
	End Function

	Private Function IsAlphaNumericOrWildCard(check As Char) As Boolean
		If _
			Not _alphanumericcharscaseinsensitiverankhash.ContainsKey(check) _
			AndAlso check <> "?"c Then

			Return False
		End If
		Return True
	End Function

	Public Function StartsWithRangePatternCaseInsensitive(tocheck As String,
														  fromPattern As String, toPattern As String) As Boolean

		' Comparison within the given ranges are done character by character,
		' comparing tocheck[i] byte against fromPattern[i] byte (each literal, letter or digit is converted to a 2-digit
		' depending on its place in the alphabet as using the _caseinsensitivealphabetrankhash)
		'If the tocheck[i] value lays within fromPattern[i... i+n] and toPattern[ i... i+n] then input is considered within
		'the range
		'
		'fromPattern="003"
		'toPattern="016"
		'toCheck="013"

		Dim startsWith As Boolean = False
		Dim longslongertocheck As Int32
		Dim longsfrompatternlength As Int32
		Dim longstopatternlength As Int32
		Dim checkstr As String
		Dim frompatternstr As String
		Dim topatternstr As String

		Dim checkValue As New ULong
		Dim frompatternValue As New ULong
		Dim topatternValue As New ULong

		longslongertocheck = tocheck.Length
		longsfrompatternlength = fromPattern.Length
		longstopatternlength = toPattern.Length

		' Lengths are compared on the raw strings, before hyphen removal and letter expansion:
		' both bounds must be the same length and the value at least that long.
		If Not (longstopatternlength = longsfrompatternlength And longslongertocheck >= longstopatternlength) Then
			' string length of input (tocheck) or fromPattern or toPattern doesn't match
			Return False
		End If

		checkstr = tocheck
		frompatternstr = fromPattern
		topatternstr = toPattern

		' Wildcards widen the bounds, since '?' becomes 0 in the lower bound and 9 in the upper.
		' For example, "1?" to "2?" covers 10 through 29.
		frompatternstr = frompatternstr.Replace("?", "0")
		frompatternstr = frompatternstr.Replace("-", "")

		topatternstr = topatternstr.Replace("?", "9")
		topatternstr = topatternstr.Replace("-", "")

		' Hyphens are removed from the value and from both bounds, so their placement never
		' affects the numeric comparison.
		checkstr = checkstr.Replace("-", "")

		Dim alphaKey As Char

		' Letters of either case become digits. Each gets a leading "0", so "A" and "a" both
		' become "065" and "K" becomes "075". This means "A1" is read as 0651.
		For Each alphaKey In _caseinsensitivealphabetrankhash.Keys
			' The replacement text is only digits, so later passes over other letters never alter
			' text already substituted.
			frompatternstr = frompatternstr.Replace(alphaKey.ToString, "0" & _asciicharscaseinsensitivehash(alphaKey).ToString())
			topatternstr = topatternstr.Replace(alphaKey.ToString, "0" & _asciicharscaseinsensitivehash(alphaKey).ToString())
			checkstr = checkstr.Replace(alphaKey.ToString, "0" & _asciicharscaseinsensitivehash(alphaKey).ToString())
		Next

		' Converts the tocheck string into an integer based on the toPattern length.
		' e.g. tocheck = "123456"
		'	   frompattern = "12?4??"
		'	   useful when checking if a numeric Sage ERP X3 items are a range of values e.g. ITM_ITMREF_0 from '001200' to '001400'
		'	   where NCHAR padding spaces would occur
		If (topatternstr.Length > checkstr.Length) = True Then
			' After letter expansion the value can be shorter than the upper bound. For example,
			' value "12" against bounds "1A" to "1A" passes the raw length check, but "12" is
			' shorter than "1065", so the method returns False.
			Return False
		End If

		' Only the leading part of the value counts: it is cut to the upper bound's length, which
		' makes this a prefix range test.
		checkstr = checkstr.Substring(0, topatternstr.Length)

		' All three strings must parse as unsigned 64-bit numbers. A leftover non-digit such as a
		' space or '.', or a number above ULong's maximum, makes the method return False.
		If ULong.TryParse(checkstr, checkValue) AndAlso _
			ULong.TryParse(frompatternstr.ToString, _
			frompatternValue) AndAlso _
			ULong.TryParse(topatternstr.ToString, topatternValue) Then

			' Both bounds are inclusive. For example, with from "A1?", to "B3?" and value "a25x",
			' the bounds become "06510" and "06639". The value becomes "06525088" and is cut to
			' "06525". Since 6525 lies between 6510 and 6639, the result is True.
			If checkValue >= frompatternValue _
				AndAlso checkValue <= topatternValue Then

				startsWith = True
			End If
		End If

		Return startsWith
	End Function

#End Region
End Class
