''' <summary>
''' Recognizes the three-letter keyword SET in any letter case. Match first checks that three
''' characters remain. It then compares them case-insensitively and, on success, returns a new token
''' covering all three, keeping the casing as written. Instances made with the empty constructor
''' serve only as matchers.
''' </summary>
Friend Class [SET] : Implements IToken

#Region " Member Variables "
    Private mstrTokenString As String
    Private mintTokenStart As Integer
    Private mintTokenEnd As Integer
#End Region

    Public Sub New()
    End Sub

    Sub New(ByVal tokenStart As Integer, ByVal tokenEnd As Integer, ByVal tokenString As String)
        mintTokenStart = tokenStart
        mintTokenEnd = tokenEnd
        mstrTokenString = tokenString
    End Sub

#Region " Interface Implementations "
    ''' <summary>
    ''' Start and end are inclusive indexes, so a match at pos spans pos to pos + 2 and tells the
    ''' caller to advance by 3.
    ''' </summary>
    Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements IToken.Match
        'SET

        If pos + 2 > chars.Length - 1 Then
            ' Fewer than three characters remain from pos. For a 5-character array, pos 3 gives 3
            ' + 2 = 5, which is past the last index 4. Returning here keeps the reads of pos + 1
            ' and pos + 2 inside the array.
            instanceifmatch = Nothing
            toadvancebyiffound = 0
            Return False
        End If

        Dim matched As Boolean = False
        ' Each character is upper-cased before comparing, so "set", "Set" and "SET" all match.
        If Char.ToUpper(chars(pos)) = "S" AndAlso _
           Char.ToUpper(chars(pos + 1)) = "E" AndAlso _
           Char.ToUpper(chars(pos + 2)) = "T" Then

            mintTokenStart = pos
            mintTokenEnd = pos + 2
            ' The stored text is built from the original characters, so a match on "sEt" keeps
            ' "sEt" rather than "SET".
            mstrTokenString = chars(pos) & chars(pos + 1) & chars(pos + 2)
            toadvancebyiffound = 3
            instanceifmatch = New [SET](mintTokenStart, mintTokenEnd, mstrTokenString)
            Return True
        End If

        instanceifmatch = Nothing
        toadvancebyiffound = 0
        Return False
    End Function

    Public ReadOnly Property TokenEndPosition() As Integer Implements IToken.TokenEndPosition
        Get
            Return mintTokenEnd
        End Get
    End Property

    Public ReadOnly Property TokenStartPosition() As Integer Implements IToken.TokenStartPosition
        Get
            Return mintTokenStart
        End Get
    End Property

    Public ReadOnly Property TokenString() As String Implements IToken.TokenString
        Get
            Return mstrTokenString
        End Get
    End Property
#End Region

End Class
