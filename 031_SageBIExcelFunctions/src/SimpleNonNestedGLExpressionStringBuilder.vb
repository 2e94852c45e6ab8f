''' <summary>
''' Builds an expression string from an ordered list of GL operands: part or full account numbers,
''' account ranges and account sets. Each Add method records a minus flag with the operand.
''' GetUsageExpressionText then joins the operands' usage strings in insertion order with plus and
''' minus signs, putting brackets around every operand except account sets.
''' </summary>
Friend Class SimpleNonNestedGLExpressionStringBuilder
    ''' <summary>
    ''' Key is the minus flag; Value is the operand. Insertion order is kept and determines output
    ''' order.
    ''' </summary>
    Private mlstItems As New List(Of KeyValuePair(Of Boolean, GLLinkOperand))

    Public Sub New()

    End Sub

    Public Sub AddPartOrFullAccount(ByVal isMinus As Boolean, ByVal partorfullAccount As String)
        mlstItems.Add(New KeyValuePair(Of Boolean, GLLinkOperand)(isMinus, New GLFullOrPartAccountNumber("", partorfullAccount)))
    End Sub

    Public Sub AddRange(ByVal isMinus As Boolean, ByVal rangeFrom As String, ByVal rangeTo As String)
        mlstItems.Add(New KeyValuePair(Of Boolean, GLLinkOperand)(isMinus, New GLAccountRange("", rangeFrom, rangeTo)))
    End Sub

    Public Sub AddAccountSet(ByVal isMinus As Boolean, ByVal accountSetName As String)
        mlstItems.Add(New KeyValuePair(Of Boolean, GLLinkOperand)(isMinus, New GLAccountSet("", accountSetName, "", "100")))
    End Sub

    ''' <summary>
    ''' The first item gets no sign when positive and a bare "-" when negative. Later items are
    ''' joined with " + " or " - ". For a plus account followed by a minus set, the result is the
    ''' bracketed account usage, then " - ", then the unbracketed set usage.
    ''' </summary>
    Public Function GetUsageExpressionText() As String
        Dim strReturn As String = ""
        For Each kvp As KeyValuePair(Of Boolean, GLLinkOperand) In mlstItems
            If kvp.Key = True Then
                If strReturn = "" Then
                    strReturn = "-"
                Else
                    strReturn += " - "
                End If
            Else
                If strReturn <> "" Then
                    strReturn += " + "
                End If
            End If

            strReturn += GetUsageStringWrappedInRoundBracketsIfNecessary(kvp.Value)
        Next

        Return strReturn

    End Function

    ''' <summary>
    ''' Account sets are returned as they are; every other operand type is wrapped in round
    ''' brackets.
    ''' </summary>
    Private Function GetUsageStringWrappedInRoundBracketsIfNecessary(ByVal operand As GLLinkOperand)

        If TypeOf operand Is GLAccountSet Then
            Return operand.UsageString
        End If
        Return "(" & operand.UsageString & ")"

    End Function

End Class
