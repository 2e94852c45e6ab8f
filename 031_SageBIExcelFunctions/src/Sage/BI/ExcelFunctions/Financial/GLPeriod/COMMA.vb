Namespace Sage.BI.ExcelFunctions.Financial.GLPeriod
    ''' <summary>
    ''' Token for one comma between period parts. Start equals end. The parser drops commas when it
    ''' builds the period list, so they only separate parts.
    ''' </summary>
    Friend Class COMMA : Implements IToken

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
        ''' Determines if the positions specified in the chars array identify the start of a comma
        ''' </summary>
        ''' <param name="pos"></param>
        ''' <param name="chars"></param>
        ''' <param name="instanceifmatch"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements IToken.Match
            ' pos must be a valid index into chars, because it is read without a bounds check.
            If chars(pos) = "," Then
                toadvancebyiffound = 1
                mintTokenStart = pos
                mintTokenEnd = pos
                mstrTokenString = chars(pos)
                ' This matcher's own fields are also overwritten on every match. Use the returned
                ' token, not the matcher, for positions and text.
                instanceifmatch = New COMMA(mintTokenStart, mintTokenEnd, mstrTokenString)
                Return True
            End If
            ' Outputs are cleared so the caller can test for Nothing and an advance of 0.
            instanceifmatch = Nothing
            toadvancebyiffound = 0
            Return False
        End Function

        ''' <summary>
        ''' Returns the end postion of the COMMA in the original string
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property TokenEndPosition() As Integer Implements IToken.TokenEndPosition
            Get
                Return mintTokenEnd
            End Get
        End Property

        ''' <summary>
        ''' Returns the position in the GLlink string at which this COMMA starts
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
