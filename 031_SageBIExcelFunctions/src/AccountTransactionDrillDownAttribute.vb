''' <summary>
''' Used for marking a function as a 'Drill down to transaction' method
''' </summary>
''' <remarks></remarks>
Public Class CanDrillDownToTransactionsAttribute
    Inherits Attribute

    ''' <summary>
    ''' Has no members; only its presence on a function matters.
    ''' </summary>
    Public Sub New()
    End Sub
End Class

''' <summary>
''' Used for marking a function as a 'Drill down to balance' method
''' </summary>
''' <remarks></remarks>
Public Class CanDrillDownToBalanceAttribute
    Inherits Attribute

    ''' <summary>
    ''' Has no members; only its presence on a function matters.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
