Imports Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Financial.GLYear

Namespace Sage.BI.ExcelFunctions.Financial.GLYear

    ''' <summary>
    ''' This class is consumed by the excel functions classes. It coordinates the parsing of a GL Year
    ''' string into a GL Year expresssion (GLYearExpresssion object) and exposes members (APIs) that the 
    ''' client (calling excel function) can use
    ''' </summary>
    ''' <remarks>
    ''' The only public facing classes within this class hierarchy are:
    ''' GLYearExpresssion - the main access point to the GL Year name expression and GL Year expression engine
    ''' ParseResult: The GL Year expression(s) used as a parameter to an excel function are parsed on the spot
    ''' and the outcome passed back (via a throw in the case of an invalid expression) to the client.
    '''</remarks>
    Public Class GLYearExpresssion
        Private mstrYearExpressionText As String
        ''' <summary>
        ''' This list is initialized here because Parse only replaces it on a valid result. After a
        ''' failed parse it stays empty, so the year lists below are empty rather than Nothing.
        ''' </summary>
        Private mlstGLYearExpressionParts As New List(Of GLYearBase)
        Private mobjParser As New Parser
        Private mParseResult As Parser.ParseResult
        Private mlstDistinctYears As New List(Of Integer)
        Private mlstAllYears As New List(Of Integer)

        Private mDistinctYearsStringArray() As String
        Private mDistinctYearsObjectArray() As Object

        ''' <summary>
        ''' Constructor. Declared internal so it cannot be called from the client. Creation of a GL Year expression
        ''' is done via the Parser object.
        ''' </summary>
        ''' <param name="GLYearExpressionText"></param>
        ''' <remarks></remarks>
        Friend Sub New(ByVal GLYearExpressionText As String)
            mstrYearExpressionText = GLYearExpressionText
            'Call parser to return array of GL year 'objects' collection
            Dim scan As New Scanner
            scan.Scan(GLYearExpressionText)
            mobjParser = New Parser
            ' Parse scans the text itself and fills the parts only when the result is Valid.
            mParseResult = mobjParser.Parse(GLYearExpressionText, mlstGLYearExpressionParts)

            'get all the years (list may contain duplicates)
            mlstAllYears = GetYearsFromParts()
            'sort the list; not sure sorted order matters a lot but now that we are sorting it, doesnt hurt to do
            'a rather inexpensive sort
            mlstAllYears.Sort()

            'now get distinct years (no duplicates)
            mlstDistinctYears = mlstAllYears.Distinct.ToList

            'Add these object arrays strictly for performance reasons

            'Get list containing all distinct years in string format
            Dim TempYearList As New List(Of String)
            ' For "2012, 2010:2011, 2011", all years are 2010, 2011, 2011, 2012 after the sort,
            ' and distinct years are 2010, 2011, 2012. The string and object arrays follow the
            ' distinct list in that ascending order.
            For Each t As Integer In mlstDistinctYears
                TempYearList.Add(t.ToString)
            Next

            'Get string array containing all year *strings* from temp year string list
            mDistinctYearsStringArray = TempYearList.ToArray

            'get array containing all year *strings* from temp year string list
            'So that we need not specify the same essentially from the ExcelFunction. 
            '(Passing the string array as an object array to the Excel API for each Excel function welcomes a 
            'large performance hit when calling the UDFs with multiple rows of data
            mDistinctYearsObjectArray = (From s In TempYearList
                                         Select DirectCast(s, Object)).ToArray()
        End Sub

        ''' <summary>
        '''The GL Year expression text parsed into a collection of GL Year "parts" where each part may be a range or a single value
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property GLYearParts() As List(Of GLYearBase)
            Get
                ' Every year accessor checks validity first, so a failed parse throws here instead
                ' of reading as an expression with no years.
                AssertExpressionValid()
                Return mlstGLYearExpressionParts
            End Get
        End Property

        ''' <summary>
        ''' The list of years that may contain duplicate entries
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AllYears() As List(Of Integer)
            Get
                AssertExpressionValid()
                ' The internal list itself is returned, so changes a caller makes are seen by
                ' later calls.
                Return mlstAllYears
            End Get
        End Property

        ''' <summary>
        '''The list of *distinct* years implied by the GL Year expression (no duplicates permitted)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property DistinctYears() As List(Of Integer)
            Get
                AssertExpressionValid()
                Return mlstDistinctYears
            End Get
        End Property

        ''' <summary>
        ''' Distinct years returned as a string array. Added to improve performance for multi-row calls to excel functions
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property DistinctYearsStringArray() As String()
            Get
                AssertExpressionValid()
                Return mDistinctYearsStringArray
            End Get
        End Property

        ''' <summary>
        ''' Distinct years returned as an array of objects to be consumed by the excel API.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>Added to improve performacne of excel functions called with multi-rows
        ''' </remarks>
        Public ReadOnly Property DistinctYearsObjectArray() As Object()
            Get
                AssertExpressionValid()
                Return mDistinctYearsObjectArray
            End Get
        End Property


        ''' <summary>
        ''' Returns the list of years implied by a GL Year expression
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetYearsFromParts() As List(Of Integer)
            Dim lst As New List(Of Integer)
            For Each part As GLYearBase In mlstGLYearExpressionParts
                If TypeOf part Is GLYearSingle Then
                    ' A single year is held as digit text and converted here. A digit run beyond
                    ' Integer range throws OverflowException.
                    lst.Add(Integer.Parse(CType(part, GLYearSingle).Year))
                ElseIf TypeOf part Is GLYearRange Then
                    Dim yearrange As GLYearRange = part
                    ' Ranges are inclusive, so "2010:2012" adds 2010, 2011 and 2012. When FromYear
                    ' is above ToYear the loop adds nothing, so "2012:2010" contributes no years.
                    For i As Integer = yearrange.FromYear To yearrange.ToYear
                        lst.Add(i)
                    Next
                Else
                    ' Parser.BuildGLYearList only builds GLYearSingle and GLYearRange parts.
                    Throw New Exception("Unhandled type in GetYearsInParts")
                End If
            Next
            Return lst
        End Function

        ''' <summary>
        ''' True if expression syntax valid
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return mParseResult = Parser.ParseResult.Valid
            End Get
        End Property

        ''' <summary>
        ''' The result of a GL Year periods parse
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property ParseResult() As Parser.ParseResult
            Get
                Return mParseResult
            End Get
        End Property

        ''' <summary>
        ''' If an expression has an error (syntax), offset in expression  where error encountered
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ParseErrorPosition() As Integer
            Get
                ' This is a zero-based index into the original text, spaces included. It stays 0
                ' when the parse is valid.
                Return mobjParser.ParseErrorPosition
            End Get
        End Property

        ''' <summary>
        ''' Can only call this if IsValid, else throws
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub AssertExpressionValid()
            If Not IsValid Then
                ' The message gets the text, the lowercased result name (for example
                ' "invalidrange") and the error position.
                Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_PARSE_GLYEAR_INVALID", New String() {mstrYearExpressionText, ParseResult.ToString.ToLower, ParseErrorPosition}))
            End If
        End Sub
    End Class

End Namespace
