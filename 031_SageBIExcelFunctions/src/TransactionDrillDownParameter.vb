''' <summary>
''' Class conaining the name and value of a Transaction DrillDown parameter
''' </summary>
Public Class TransactionDrillDownParameter
    Private mstrName As String
    Private mstrValue As String


    ''' <summary>
    ''' Name of the transaction DrillDown parameter
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return mstrName
        End Get
    End Property
    ''' <summary>
    ''' Value of the transaction DrillDown parameter
    ''' </summary>
    Public ReadOnly Property Value() As String
        Get
            Return mstrValue
        End Get
    End Property
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="name">Name of the parameter</param>
    ''' <param name="value">Value of the parameter</param>
    Friend Sub New(name As String, value As String)
        ' Assigned only here and exposed read-only. The Friend constructor keeps creation
        ' inside this assembly. No null check is made, so Name or Value may be Nothing.
        mstrName = name
        mstrValue = value
    End Sub
End Class
