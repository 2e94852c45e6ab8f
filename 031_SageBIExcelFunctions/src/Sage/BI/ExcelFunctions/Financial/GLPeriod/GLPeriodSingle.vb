' Holds one parsed single period as text, together with its source text.
Option Explicit On

Namespace Sage.BI.ExcelFunctions.Financial.GLPeriod
    Friend Class GLPeriodSingle : Inherits GLPeriodBase

        Private mstrSingle As String
        ''' <summary>
        ''' The period stays a string; GLPeriodExpresssion converts it to an integer when it expands
        ''' the parts.
        ''' </summary>
        Public Sub New(ByVal text As String, ByVal singlePeriod As String)
            mstrSingle = singlePeriod
            Me.Text = text
        End Sub

        Public ReadOnly Property Period() As String
            Get
                Return mstrSingle
            End Get
        End Property

    End Class
End Namespace
