' Turns a GL period expression string into sorted lists of period numbers. The constructor runs
' the parser, which fills a list of single and range parts. It then expands each part into
' integers, sorts them, removes duplicates, and stores the distinct values again as string and
' object arrays. Every getter that returns parts or periods first checks that the parse result is
' Valid and throws otherwise. IsValid, ParseResult and ParseErrorPosition can always be read, so
' callers can check validity before using the period lists.
Namespace Sage.BI.ExcelFunctions.Financial.GLPeriod
    Public Class GLPeriodExpresssion
        Private mstrPeriodExpressionText As String
        ''' <summary>
        ''' Starts as an empty list; the parser replaces it through a ByRef argument only when
        ''' parsing succeeds.
        ''' </summary>
        Private mlstGLPeriodExpressionParts As New List(Of GLPeriodBase)
        Private mobjParser As New Parser
        Private mParseResult As Parser.ParseResult
        Private mlstDistinctPeriods As New List(Of Integer)
        Private mlstAllPeriods As New List(Of Integer)
        Private mDistinctPeriodsStringArray As String()
        Private mDistinctPeriodsObjectArray As Object()

        Friend Sub New(ByVal GLPeriodExpressionText As String)
            mstrPeriodExpressionText = GLPeriodExpressionText
            Dim s As New Scanner
            Dim l As List(Of IToken) = s.Scan(GLPeriodExpressionText)

            mobjParser = New Parser
            ' On InvalidRange or InvalidChars the parser returns before building parts. The list
            ' stays empty, so every period list and array below also ends up empty.
            mParseResult = mobjParser.Parse(GLPeriodExpressionText, mlstGLPeriodExpressionParts)
            mlstAllPeriods = GetPeriodsFromParts()
            ' Sorting comes before the distinct step, so the distinct list is also in ascending
            ' order.
            mlstAllPeriods.Sort()
            ' Example: parts "3 to 5" and "4" expand to 3, 4, 5, 4. Sorting gives 3, 4, 4, 5 and
            ' the distinct list is 3, 4, 5.
            mlstDistinctPeriods = (From n In mlstAllPeriods Distinct).ToList()
            Dim lstString As New List(Of String)
            For Each i As Integer In mlstDistinctPeriods
                lstString.Add(i.ToString)
            Next
            mDistinctPeriodsStringArray = lstString.ToArray
            ' Holds the same distinct period strings typed as Object, for callers that need an
            ' Object array.
            mDistinctPeriodsObjectArray = (From x In lstString Select CObj(x)).ToArray
        End Sub

        ''' <summary>
        ''' Callers receive the same list instance this class holds.
        ''' </summary>
        Friend ReadOnly Property GLPeriodParts() As List(Of GLPeriodBase)
            Get
                AssertExpressionValid()
                Return mlstGLPeriodExpressionParts
            End Get
        End Property

        ''' <summary>
        ''' Walks the parts in order, adding a single period's number once and every number of a
        ''' range.
        ''' </summary>
        Private Function GetPeriodsFromParts() As List(Of Integer)
            Dim lst As New List(Of Integer)
            For Each pp As GLPeriodBase In mlstGLPeriodExpressionParts
                If TypeOf pp Is GLPeriodSingle Then
                    ' A single period is stored as text, so it is converted here; text outside the
                    ' Integer range raises an exception.
                    lst.Add(Integer.Parse(CType(pp, GLPeriodSingle).Period))
                ElseIf TypeOf pp Is GLPeriodRange Then
                    Dim glp As GLPeriodRange = CType(pp, GLPeriodRange)
                    ' Both ends are included, so 3 to 5 adds 3, 4 and 5. If FromPeriod is greater
                    ' than ToPeriod, the loop body never runs and the range adds nothing.
                    For i As Integer = glp.FromPeriod To glp.ToPeriod
                        lst.Add(i)
                    Next
                Else
                    ' Only the two known part types can be expanded; any other subclass stops
                    ' construction.
                    Throw New Exception("Unhandled type in GetPeriodsInParts")
                End If
            Next
            Return lst

        End Function
        Public ReadOnly Property AllPeriods() As List(Of Integer)
            Get
                AssertExpressionValid()
                Return mlstAllPeriods
            End Get

        End Property
        Public ReadOnly Property DistinctPeriods() As List(Of Integer)
            Get
                AssertExpressionValid()
                Return mlstDistinctPeriods
            End Get
        End Property
        Public ReadOnly Property DistinctPeriodsStringArray() As String()
            Get
                AssertExpressionValid()
                Return mDistinctPeriodsStringArray
            End Get
        End Property

        Public ReadOnly Property DistinctPeriodsObjectArray() As Object()
            Get
                AssertExpressionValid()
                Return mDistinctPeriodsObjectArray
            End Get
        End Property

        ''' <summary>
        ''' Does not assert, so it is safe to call before reading the guarded getters.
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return mParseResult = Parser.ParseResult.Valid
            End Get
        End Property

        Friend ReadOnly Property ParseResult() As Parser.ParseResult
            Get
                Return mParseResult
            End Get
        End Property


        ''' <summary>
        ''' Comes from the parser, which sets it only when a check fails.
        ''' </summary>
        Public ReadOnly Property ParseErrorPosition() As Integer
            Get
                Return mobjParser.ParseErrorPosition
            End Get
        End Property


        ''' <summary>
        ''' Used by all of the period and parts getters. The exception message is built from the
        ''' expression text, the lower-cased parse result name and the error position.
        ''' </summary>
        Private Sub AssertExpressionValid()
            If Not IsValid Then
                Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_PARSE_GLPERIOD_INVALID", mstrPeriodExpressionText, ParseResult.ToString.ToLower, ParseErrorPosition))
            End If
        End Sub


    End Class

End Namespace
