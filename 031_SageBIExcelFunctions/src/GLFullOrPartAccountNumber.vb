''' <summary>
''' Represents one account number or account prefix in a GL link expression, where '?' matches any
''' character and a lone '*' matches every account. IsMatch hands ordinary patterns to
''' AccountMatcher's case-insensitive prefix match, so "4?0" matches both "4100-01" and "410".
''' </summary>
Friend Class GLFullOrPartAccountNumber
    Inherits GLLinkOperand

    Private mstrFullOrPartAccountNumber As String
    Private mblnHasWildCard As Boolean

    Public Sub New(ByVal text As String, ByVal fullOrPartAccountNumber As String)
        Me.mstrFullOrPartAccountNumber = fullOrPartAccountNumber
        Me.mblnHasWildCard = False
        ' A null or empty number counts as a wildcard, as does any number containing '?' and the
        ' lone '*'.
        If String.IsNullOrEmpty(fullOrPartAccountNumber) Then
            Me.mblnHasWildCard = True
        ElseIf String.IsNullOrEmpty(fullOrPartAccountNumber) = False Then
            Me.mblnHasWildCard = (fullOrPartAccountNumber.Contains("?") OrElse fullOrPartAccountNumber = "*")
        End If

        Me.Text = text
    End Sub

    Public ReadOnly Property FullOrPartAccountNumber As String
        Get
            Return Me.mstrFullOrPartAccountNumber
        End Get
    End Property

    Public ReadOnly Property HasWildcard As Boolean
        Get
            Return Me.mblnHasWildCard
        End Get
    End Property

    Public Function IsMatch(ByVal accountNumber As String) As Boolean
        Dim blnIsMatch As Boolean = False

        If Me.FullOrPartAccountNumber = "*" Then 'single star - all occurrences of all account(s)
            blnIsMatch = True
        Else
            ' An empty number reaches this call and matches every non-null account, because an
            ' empty pattern always passes.
            blnIsMatch = AccountMatcher.StartsWithPatternCaseInsensitive(accountNumber, Me.FullOrPartAccountNumber)
        End If

        Return blnIsMatch
    End Function

    Public Overrides ReadOnly Property UsageString As String
        Get
            Return Me.FullOrPartAccountNumber
        End Get
    End Property
End Class
