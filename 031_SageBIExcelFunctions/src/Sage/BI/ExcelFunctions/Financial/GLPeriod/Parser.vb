Option Explicit On
Namespace Sage.BI.ExcelFunctions.Financial.GLPeriod
    ''' <summary>
    ''' Checks run in a fixed order: spaces removed, range separators checked, invalid characters
    ''' checked, then period parts built.
    ''' </summary>
    Friend Class Parser


#Region " Member Variables "
        Private mintParseErrorPosition As Integer
#End Region

#Region " Public Properties "

        'Enumeration for Parse results
        Public Enum ParseResult
            Valid
            InvalidRange
            InvalidChars
        End Enum

        Public ReadOnly Property ParseErrorPosition() As Integer
            Get
                Return mintParseErrorPosition
            End Get
        End Property

#End Region


#Region " Public Methods "

        'Constructor, takes the period to be parsed
        Public Sub New()


        End Sub

        ''' <summary>
        ''' Returns the first failure found. Range errors take priority over invalid characters.
        ''' Null or empty text gives no tokens, which is Valid with an empty list.
        ''' </summary>
        Public Function Parse(ByVal GLPeriod As String, ByRef GLPeriodList As List(Of GLPeriodBase)) As ParseResult

            'Get a list of tokens from the scanner and remove all spaces.
            Dim l As List(Of IToken)

            'CheckPeriodExpressionValid
            Dim s As New Scanner
            l = s.Scan(GLPeriod)


            ' Spaces are removed first so the neighbour checks below compare the tokens on either
            ' side of a separator directly.
            l = StripSpaces(l)

            ' On failure GLPeriodList is left untouched.
            If Not PeriodRangesValid(l) Then
                Return ParseResult.InvalidRange
            End If

            If Not CharsValid(l) Then
                Return ParseResult.InvalidChars
            End If
            'convert to list of gl period class instance. Format
            BuildGLPeriodList(GLPeriodList, l)
            Return ParseResult.Valid

        End Function

#End Region

#Region " Private Methods "

        Private Sub BuildGLPeriodList(ByRef GLPeriodList As List(Of GLPeriodBase), ByVal tokens As List(Of IToken))
            GLPeriodList = New List(Of GLPeriodBase)

            For inner As Integer = 0 To tokens.Count - 1
                ' Only PeriodBase tokens become parts, in source order. Commas and other tokens
                ' are dropped here.
                If TypeOf tokens(inner) Is PeriodBase Then
                    If TypeOf tokens(inner) Is PeriodSingle Then
                        Dim sin As New Financial.GLPeriod.GLPeriodSingle(tokens(inner).TokenString, CType(tokens(inner), PeriodSingle).TokenString)
                        GLPeriodList.Add(sin)
                    ElseIf TypeOf tokens(inner) Is PeriodRange Then
                        Dim rng As New Financial.GLPeriod.GLPeriodRange(tokens(inner).TokenString, CType(tokens(inner), PeriodRange).FromPeriod, CType(tokens(inner), PeriodRange).ToPeriod)
                        GLPeriodList.Add(rng)

                    Else
                        Throw New Exception("Unhandled Periodbase subclass")
                    End If
                End If
            Next
        End Sub

        Private Function CharsValid(ByVal tokens As List(Of IToken)) As Boolean


            'Check for periods in the list of tokens that contain invalids chars e.g. 1 2 3

            'look for invalid chars in the list of tokens
            For Each token As IToken In tokens
                ' The error position is the start of the first invalid run.
                If TypeOf token Is InvalidChars Then
                    mintParseErrorPosition = token.TokenStartPosition
                    Return False
                End If
            Next
            'nothing after a period or range
            Return True

        End Function

        ''' <summary>
        ''' Any separator left here was not folded into a PeriodRange by the scanner, and it passes
        ''' only with a PeriodSingle on each side.
        ''' </summary>
        Private Function PeriodRangesValid(ByVal tokens As List(Of IToken)) As Boolean

            'Check TO statements (periodranges) that have no valid period preceding them, and none following them.

            'NOTE: Period splitting has already occured, so tokens may
            'be consolidated in groups of three, which represent a range. The next stage of parsing will concern itself with 
            'neighbouring ranges, the parser framework used elsewhere isn't quite up to this yet.

            For inner As Integer = 0 To tokens.Count - 1 'index to next period or range element
                If TypeOf tokens(inner) Is PeriodRangeSeparator Then
                    ' A separator at either end has no neighbour, so it is rejected before inner -
                    ' 1 or inner + 1 is read. For example, ":5" and "3:" fail here.
                    If inner = 0 OrElse inner = tokens.Count - 1 Then
                        mintParseErrorPosition = tokens(inner).TokenStartPosition
                        Return False
                    End If

                    ' A neighbouring PeriodRange also fails this check, not just a missing period.
                    If Not TypeOf tokens(inner - 1) Is PeriodSingle Then
                        mintParseErrorPosition = tokens(inner).TokenStartPosition
                        Return False
                    End If

                    If Not TypeOf tokens(inner + 1) Is PeriodSingle Then
                        mintParseErrorPosition = tokens(inner).TokenStartPosition
                        Return False
                    End If
                End If
            Next

            Return True

        End Function

        ''' <summary>
        ''' Returns a new list and leaves the input list unchanged.
        ''' </summary>
        Private Function StripSpaces(ByVal tokens As List(Of IToken)) As List(Of IToken)
            'Removes all space from a list of tokens
            Dim lstWithoutSpaces As New List(Of IToken)

            For Each token As IToken In tokens
                If TypeOf token Is Spaces Then
                    'Do nothing, spaces dont get added
                Else
                    lstWithoutSpaces.Add(token)
                End If
            Next

            Return lstWithoutSpaces

        End Function

#End Region


    End Class
End Namespace
