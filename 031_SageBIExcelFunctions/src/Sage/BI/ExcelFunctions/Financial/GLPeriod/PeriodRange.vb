Option Explicit On

Namespace Sage.BI.ExcelFunctions.Financial.GLPeriod
    ''' <summary>
    ''' Built by Scanner.Scan from PeriodSingle, separator, PeriodSingle. Calling Match throws.
    ''' Start is the first period's start and end is the second period's end.
    ''' </summary>
    Friend Class PeriodRange : Inherits PeriodBase : Implements IToken

#Region " Member Variables "
        Private mstrTokenString As String
        Private mintTokenStart As Integer
        Private mintTokenEnd As Integer
#End Region

#Region " Private Member Variables "
        Private mstrFrom As String
        Private mstrTo As String
#End Region

        ''' <summary>
        ''' tokenString is the three source texts joined, with the separator's whitespace kept, for
        ''' example "3 to 5". from and to stay digit text and are parsed to numbers later.
        ''' </summary>
        Sub New(ByVal tokenStart As Integer, ByVal tokenEnd As Integer, ByVal tokenString As String, ByVal from As String, ByVal [to] As String)

            'initialise member variables
            mintTokenStart = tokenStart
            mintTokenEnd = tokenEnd
            mstrTokenString = tokenString
            mstrFrom = from
            mstrTo = [to]
        End Sub

#Region " Public Properties "

        ''' <summary>
        '''Returns the period number the period or period range starts from, for example if the
        ''' original string 3 to 4 was then the period FromPeriod would be 3
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property FromPeriod() As String
            Get
                Return mstrFrom
            End Get
        End Property

        ''' <summary>
        '''Returns the period number after the period range contained between
        ''' FROM-TO TO, for example if the original
        ''' string 3 to 4 was then the period ToPeriod would be 4
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ToPeriod() As String
            Get
                Return mstrTo
            End Get
        End Property

#End Region

#Region " Interface Implementations "
        Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements IToken.Match
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' Returns the end postion of the PeriodRange in the original string
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property TokenEndPosition() As Integer Implements IToken.TokenEndPosition
            Get
                Return mintTokenEnd
            End Get
        End Property

        ''' <summary>
        ''' Returns the position in the GLlink string at which this PeriodRange starts
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property TokenStartPosition() As Integer Implements IToken.TokenStartPosition
            Get
                Return mintTokenStart
            End Get
        End Property

        ''' <summary>
        ''' Returns the token string
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property TokenString() As String Implements IToken.TokenString
            Get
                Return mstrTokenString
            End Get
        End Property

#End Region

    End Class
End Namespace
