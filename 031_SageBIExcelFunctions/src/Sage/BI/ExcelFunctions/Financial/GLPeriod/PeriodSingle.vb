Option Explicit On

Namespace Sage.BI.ExcelFunctions.Financial.GLPeriod

    ''' <summary>
    ''' Token for a run of digits, one period number kept as text.
    ''' </summary>
    Friend Class PeriodSingle : Inherits PeriodBase : Implements IToken
#Region " Member Variables "
        Private mstrTokenString As String
        Private mintTokenStart As Integer
        Private mintTokenEnd As Integer
#End Region

        ''' <summary>
        ''' Empty Constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Non empty constructor
        ''' </summary>
        ''' <param name="tokenStart"></param>
        ''' <param name="tokenEnd"></param>
        ''' <param name="tokenString"></param>
        ''' <remarks></remarks>
        Sub New(ByVal tokenStart As Integer, ByVal tokenEnd As Integer, ByVal tokenString As String)
            mintTokenStart = tokenStart
            mintTokenEnd = tokenEnd
            mstrTokenString = tokenString
        End Sub

#Region " Interface Implementations "
        ''' <summary>
        ''' Greedy over Char.IsDigit, which is true for any Unicode decimal digit, not only 0 to 9.
        ''' For example, "12,3" at 0 gives "12" and an advance of 2.
        ''' </summary>
        Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements IToken.Match
            mintTokenStart = pos
            ' -1 marks that no digit was found at pos.
            mintTokenEnd = -1
            For inner As Integer = pos To chars.Length - 1
                If Not Char.IsDigit(chars(inner)) Then
                    Exit For
                End If
                mintTokenEnd = inner
            Next
            If mintTokenEnd = -1 Then
                instanceifmatch = Nothing
                toadvancebyiffound = 0
                Return False
            Else
                ' No length limit applies here. Long digit runs reach Integer.Parse later
                ' unchanged.
                mstrTokenString = New String(chars, mintTokenStart, mintTokenEnd - mintTokenStart + 1)
                instanceifmatch = New PeriodSingle(mintTokenStart, mintTokenEnd, mstrTokenString)
                toadvancebyiffound = mintTokenEnd - mintTokenStart + 1
                Return True
            End If
        End Function

        ''' <summary>
        ''' Returns the end postion of the PeriodSingle in the original string
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property TokenEndPosition() As Integer Implements IToken.TokenEndPosition
            Get
                Return mintTokenEnd
            End Get
        End Property

        ''' <summary>
        ''' Returns the position in the GLlink string at which this PeriodSingle starts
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
