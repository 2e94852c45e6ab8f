' Represents a named account set whose value is computed from its own GL link expression text. The
' four-argument constructor parses the text into a GLLinkExpression, and the text is parsed again
' every time IsValid is read. Because Evaluate checks IsValid first, it always works on the
' current AccountSetExpressionText. The parameterless constructor and the settable properties
' support XML serialization, and UsageString gives the SET(name) form used to refer to the set.
Imports System.Xml.Serialization

Public Class GLAccountSet
    Inherits GLLinkOperand

    Private mstrAccountSetName As String
    Private mstrAccountSetDescription As String
    Private mstrAccountSetExpressionText As String
    ''' <summary>
    ''' Parsed form of the expression text; it is Nothing after the parameterless constructor until
    ''' IsValid is first read.
    ''' </summary>
    Private mobjAccountSetExpression As GLLinkExpression

    Public Sub New(ByVal text As String, ByVal accountSetName As String, ByVal accountSetDescription As String, ByVal accountSetExpressionText As String)
        Me.mstrAccountSetName = accountSetName
        Me.mstrAccountSetDescription = accountSetDescription
        Me.mstrAccountSetExpressionText = accountSetExpressionText
        Me.mobjAccountSetExpression = New GLLinkExpression(Me.mstrAccountSetExpressionText)
        Me.Text = text
    End Sub

    ''' <summary>
    ''' Constructor to support Xml serialization and deserialization (through the UI).
    ''' </summary>
    Public Sub New()

    End Sub

    Public Property AccountSetName As String
        Get
            Return Me.mstrAccountSetName
        End Get
        Set(value As String)
            Me.mstrAccountSetName = value
        End Set
    End Property

    Public Property AccountSetDescription As String
        Get
            Return Me.mstrAccountSetDescription
        End Get
        Set(value As String)
            Me.mstrAccountSetDescription = value
        End Set
    End Property

    Public Property AccountSetExpressionText As String
        Get
            Return Me.mstrAccountSetExpressionText
        End Get
        Set(value As String)
            ' Setting new text does not reparse it; the expression is rebuilt on the next read of
            ' IsValid.
            Me.mstrAccountSetExpressionText = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps this computed value out of the serialized output.
    ''' </summary>
    <XmlIgnore()>
    Public ReadOnly Property IsValid As Boolean
        Get
            ' Reparsing on every read is what keeps the stored expression in step with the current
            ' text.
            Me.mobjAccountSetExpression = New GLLinkExpression(Me.mstrAccountSetExpressionText)
            Return Me.mobjAccountSetExpression.IsValid
        End Get
    End Property

    Private Sub AssertExpressionValid()
        If IsValid = False Then
            Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_ACCOUNT_SET_INVALID_GLLINK_EXPRESSION", {Me.AccountSetName}))
        End If
    End Sub

    Public Function Evaluate(ByVal gllinkOperandEvaluate As Func(Of GLLinkOperand, Double)) As Double
        ' Must run before the expression is used: the IsValid read inside it builds the expression
        ' from the current text, and an invalid expression throws with the set name in the
        ' message.
        AssertExpressionValid()
        Return Me.mobjAccountSetExpression.Evaluate(gllinkOperandEvaluate)
    End Function

    Public Overrides ReadOnly Property UsageString As String
        Get
            Return "SET(" & Me.AccountSetName & ")"
        End Get
    End Property

    Friend Shared Function GetUsageString(accountSetName As String) As String
        ' Builds a temporary set only to reuse the UsageString format; the expression "100" is
        ' parsed but never evaluated here, and the result is "SET(" followed by the name and ")".
        Dim objAccountSet As New GLAccountSet("", accountSetName, "", "100")
        Return objAccountSet.UsageString
    End Function
End Class
