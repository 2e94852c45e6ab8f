' Result objects handed back by the GL year parser. Each part is either one year, kept as its
' digit string, or an inclusive range of years. Text holds the source text of the token the part
' was built from, such as "2010 TO 2012" for a range.
Imports Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Financial.GLYear

Namespace Sage.BI.ExcelFunctions.Financial.GLYear

    Public MustInherit Class GLYearBase
        Private mstrText As String
        Public Property Text() As String
            Get
                Return mstrText
            End Get
            Set(ByVal Value As String)
                mstrText = Value
            End Set
        End Property
    End Class

    Friend Class GLYearSingle
        Inherits GLYearBase
        Private mstrSingle As String
        Public Sub New(ByVal text As String, ByVal singleYear As String)
            mstrSingle = singleYear
            Me.Text = text
        End Sub
        Public ReadOnly Property Year() As String
            Get
                Return mstrSingle
            End Get
        End Property
    End Class

    Friend Class GLYearRange
        Inherits GLYearBase
        Private mintFrom As Integer
        Private mintTo As Integer

        Public Sub New(ByVal text As String, ByVal fromYear As String, ByVal toYear As String)
            ' Both bounds are converted here, so a digit run too long for Integer makes
            ' Integer.Parse throw at construction. No order between the two bounds is checked.
            mintFrom = Integer.Parse(fromYear)
            mintTo = Integer.Parse(toYear)
            Me.Text = text
        End Sub
        Public ReadOnly Property FromYear() As Integer
            Get
                Return mintFrom
            End Get
        End Property
        Public ReadOnly Property ToYear() As Integer
            Get
                Return mintTo
            End Get
        End Property
    End Class
End Namespace
