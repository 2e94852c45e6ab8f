' Holds one parsed period range as inclusive from and to period numbers, together with the range's
' source text.
Option Explicit On

Namespace Sage.BI.ExcelFunctions.Financial.GLPeriod
    Friend Class GLPeriodRange : Inherits GLPeriodBase

        Private mintFrom As Integer
        Private mintTo As Integer


        ''' <summary>
        ''' Both bounds are converted to integers at construction, so non-numeric bound text throws
        ''' here. For text "3 to 5" with bounds "3" and "5", FromPeriod is 3 and ToPeriod is 5.
        ''' </summary>
        Public Sub New(ByVal text As String, ByVal fromPeriod As String, ByVal toPeriod As String)
            mintFrom = Integer.Parse(fromPeriod)
            mintTo = Integer.Parse(toPeriod)
            Me.Text = text
        End Sub

        Public ReadOnly Property FromPeriod() As Integer
            Get
                Return mintFrom
            End Get
        End Property

        Public ReadOnly Property ToPeriod() As Integer
            Get
                Return mintTo
            End Get
        End Property

    End Class
End Namespace
