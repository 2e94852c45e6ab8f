Option Explicit On

Namespace Sage.BI.ExcelFunctions.Financial.GLPeriod
    ''' <summary>
    ''' Separator between two periods: either "TO" in any case with whitespace on both sides, or ":"
    ''' with optional whitespace. The surrounding whitespace is part of the token.
    ''' </summary>
    Friend Class PeriodRangeSeparator : Implements IToken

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
        ''' Determines if the positions specified in the chars array identify the start of a period range separator
        ''' </summary>
        ''' <param name="pos"></param>
        ''' <param name="chars"></param>
        ''' <param name="instanceifmatch"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements IToken.Match

            'PeriodRange separator is TO surrounded by one or more space

            Dim intBeforeSpaceCharCount As Int16 = 0
            Dim intAfterSpaceCharCount As Int16 = 0
            ' matched1 means "TO" was seen and matched2 means ":" was seen. Once either is seen,
            ' matchedbefore makes later whitespace count as after.
            Dim matched1 As Boolean = False
            Dim matched2 As Boolean = False
            Dim matchedbefore As Boolean = False

            ' Reads whitespace, then at most one operator, then whitespace. It stops at any other
            ' character or a second operator.
            For inner As Integer = pos To chars.Length - 1
                If Char.IsWhiteSpace(chars(inner)) Then
                    If matchedbefore Then
                        intAfterSpaceCharCount += 1
                    Else
                        intBeforeSpaceCharCount += 1
                    End If
                Else
                    If Not matchedbefore AndAlso chars(inner) = ":" Then
                        matched2 = True
                        matchedbefore = True
                    ElseIf Not matchedbefore AndAlso Char.ToUpper(chars(inner)) = "T" AndAlso inner + 1 < chars.Length AndAlso Char.ToUpper(chars(inner + 1)) = "O" Then
                        ''Step over 2nd char
                        inner += 1
                        ' inner was already moved onto the O, so the loop resumes after "TO".
                        matched1 = True
                        matchedbefore = True
                    Else
                        Exit For
                    End If
                End If
            Next

            ' "TO" needs whitespace on both sides, so "3to5" does not match. For example, " to "
            ' at 10 gives end 10 - 1 + 1 + 1 + 2 = 13, which is length 4.
            If matched1 AndAlso intBeforeSpaceCharCount > 0 AndAlso intAfterSpaceCharCount > 0 Then
                mintTokenStart = pos
                mintTokenEnd = pos - 1 + intBeforeSpaceCharCount + intAfterSpaceCharCount + 2
                mstrTokenString = New String(chars, mintTokenStart, mintTokenEnd - mintTokenStart + 1)
                instanceifmatch = New PeriodRangeSeparator(mintTokenStart, mintTokenEnd, mstrTokenString)
                toadvancebyiffound = mintTokenEnd - mintTokenStart + 1
                Return True
            End If

            ' The colon form needs no whitespace, so "3:5" matches. For example, " : " at 4 gives
            ' end 4 - 1 + 1 + 1 + 1 = 6, which is length 3.
            If matched2 Then
                mintTokenStart = pos
                mintTokenEnd = pos - 1 + intBeforeSpaceCharCount + intAfterSpaceCharCount + 1
                mstrTokenString = New String(chars, mintTokenStart, mintTokenEnd - mintTokenStart + 1)
                instanceifmatch = New PeriodRangeSeparator(mintTokenStart, mintTokenEnd, mstrTokenString)
                toadvancebyiffound = mintTokenEnd - mintTokenStart + 1
                Return True
            End If

            ' Whitespace with no operator after it is not a match.
            instanceifmatch = Nothing
            toadvancebyiffound = 0
            Return False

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
