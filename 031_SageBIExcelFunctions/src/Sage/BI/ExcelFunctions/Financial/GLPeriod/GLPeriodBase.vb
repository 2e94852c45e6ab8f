' Abstract base for the parsed parts of a GL period expression. It holds only the source text of
' each part, which the single-period and range subclasses set in their constructors.
Option Explicit On
Option Infer Off

Namespace Sage.BI.ExcelFunctions.Financial.GLPeriod
    ''' <summary>
    ''' Shared parent type, so a single list can hold both single periods and ranges.
    ''' </summary>
    Friend MustInherit Class GLPeriodBase
        Private mstrText As String

        'need prop for text
        Public Property Text() As String
            Get
                Return mstrText
            End Get
            Set(ByVal value As String)
                mstrText = value
            End Set
        End Property
    End Class
End Namespace
