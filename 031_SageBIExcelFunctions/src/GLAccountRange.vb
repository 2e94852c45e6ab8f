''' <summary>
''' Represents an inclusive account range given by a from account number and a to account number,
''' either of which may be partial and may contain '?' wildcards. IsMatch splits the account and
''' both bounds into segments at every character that is not a letter, digit or '?'. It then checks
''' each range segment against the account segment at the same position. Every segment check must
''' pass, and account segments beyond the number of range segments are ignored.
''' </summary>
Public Class GLAccountRange
    Inherits GLLinkOperand

    Private mstrFromFullOrPartAccountNumber As String
    Private mstrToFullOrPartAccountNumber As String

    Public Sub New(ByVal text As String, ByVal fromFullOrPartAccountNumber As String, ByVal toFullOrPartAccountNumber As String)
        Me.mstrFromFullOrPartAccountNumber = fromFullOrPartAccountNumber
        Me.mstrToFullOrPartAccountNumber = toFullOrPartAccountNumber
        Me.Text = text
    End Sub

    Public ReadOnly Property FromFullOrPartAccountNumber As String
        Get
            Return Me.mstrFromFullOrPartAccountNumber
        End Get
    End Property

    Public ReadOnly Property ToFullOrPartAccountNumber As String
        Get
            Return Me.mstrToFullOrPartAccountNumber
        End Get
    End Property

    ''' <summary>
    ''' Delegates to IsRangeMatch with the stored bounds; a null or empty account or bound gives
    ''' False.
    ''' </summary>
    Public Function IsMatch(ByVal accountNumber As String) As Boolean
        Dim blnIsMatch As Boolean = False

        blnIsMatch = IsRangeMatch(accountNumber, Me.FromFullOrPartAccountNumber, Me.ToFullOrPartAccountNumber)

        Return blnIsMatch
    End Function

    Public Overrides ReadOnly Property UsageString As String
        Get
            ' Rebuilds the range in the form "from TO to", for example "100 TO 199".
            Return Me.FromFullOrPartAccountNumber & " TO " & Me.ToFullOrPartAccountNumber
        End Get
    End Property

    Private Function GetSegments(accountNumber As String) As List(Of String)
        Dim results As New List(Of String)

        Dim sb As New System.Text.StringBuilder

        If String.IsNullOrEmpty(accountNumber) Then Return results

        For i As Integer = 0 To accountNumber.Length - 1
            ' Each separator closes the current segment even when it is empty, so "10--2" gives
            ' "10", "" and "2", and a leading separator gives an empty first segment. A trailing
            ' separator adds nothing more, because the final empty buffer is dropped.
            If Char.IsLetterOrDigit(accountNumber.Chars(i)) OrElse accountNumber.Chars(i) = "?"c Then
                sb.Append(accountNumber, i, 1)
            Else
                results.Add(sb.ToString)
                sb.Length = 0
            End If
        Next

        If sb.Length > 0 Then
            results.Add(sb.ToString)
        End If

        Return results
    End Function

    Private Function IsSegmentRangeMatch(accountSegment As String, fromSegment As String, toSegment As String) As Boolean
        Dim blnIsMatch As Boolean = False
        If String.IsNullOrEmpty(accountSegment) OrElse String.IsNullOrEmpty(fromSegment) OrElse String.IsNullOrEmpty(toSegment) Then Return False
        If fromSegment.Length <> toSegment.Length Then Return False

        ' The account segment must be as long as the bounds, so "15" never falls between "100" and
        ' "199".
        If accountSegment.Length <> fromSegment.Length Then Return False
        ' Wildcards widen the bounds: '?' becomes '0' in the lower bound and 'Z' in the upper one,
        ' and all three strings are upper-cased before the string comparison. For example, "1??"
        ' to "1??" becomes "100" to "1ZZ", which holds both "150" and "1AB".
        blnIsMatch = _
            (accountSegment.ToUpper >= fromSegment.Replace("?", "0").ToUpper) AndAlso _
            (accountSegment.ToUpper <= toSegment.Replace("?", "Z").ToUpper)
        Return blnIsMatch
    End Function

    Private Function IsRangeMatch(accountNumber As String, rangeFrom As String, rangeTo As String) As Boolean
        If String.IsNullOrEmpty(accountNumber) OrElse String.IsNullOrEmpty(rangeFrom) OrElse String.IsNullOrEmpty(rangeTo) Then Return False

        Dim blnIsMatch As Boolean = False

        'Get the segments
        Dim accountSegments As List(Of String) = GetSegments(accountNumber)
        Dim fromSegments As List(Of String) = GetSegments(rangeFrom)
        Dim toSegments As List(Of String) = GetSegments(rangeTo)

        'Must be the same number of segments
        If fromSegments.Count <> toSegments.Count Then Return False

        'Must be enough account segments to match all range segments
        If accountSegments.Count < fromSegments.Count Then Return False

        'See if they match
        blnIsMatch = True
        For i As Integer = 0 To fromSegments.Count - 1
            ' Stops at the first failing segment; an empty segment on either side fails inside
            ' IsSegmentRangeMatch.
            blnIsMatch = blnIsMatch And IsSegmentRangeMatch(accountSegments(i), fromSegments(i), toSegments(i))
            If blnIsMatch = False Then Exit For
        Next

        Return blnIsMatch
    End Function

End Class
