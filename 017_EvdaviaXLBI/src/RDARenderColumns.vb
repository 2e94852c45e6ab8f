''' <summary>
''' Builds the ordered list of columns a report renders from a report definition and a column set,
''' then works out each column's formula text. The constructor runs InitialiseRenderColumns once.
''' Left (dimension) columns come first, then the measure columns, repeated once per horizontal
''' group value, and every column gets a running number starting at 1. Hidden zero-width helper
''' columns are put in front of each section for data the formulas need but the report doesn't show,
''' and the report definition's LeftColumns and MeasureColumns are overwritten with these longer
''' lists. Formula text is filled in only after every column is numbered, because dimension
''' references resolve to the numbers of left columns.
''' </summary>
Public Class RDARenderColumns

    ''' <summary>
    ''' Token name that GetRDAColumnCalc copies through unchanged, wrapped in @@, when it appears in
    ''' a warehouse function in the form NAME(a,b), rather than resolving it here.
    ''' </summary>
    Public Const PLACEHOLDER_IFPARAMBLANKANDDETAILROWUSEACCATTRIBELSEUSEPARAM As String = "IF_PARAMBLANK_AND_DETAILROW_USEACCOUNTATTRIB_ELSE_USE_PARAM"

    ''' <summary>
    ''' Every render column in output order: left columns first, then the measure columns for each
    ''' horizontal group in turn. InitialiseRenderColumns replaces it with a fresh list at its
    ''' start.
    ''' </summary>
    Private mlstRenderColumns As New List(Of RDARenderColumn)
    ''' <summary>
    ''' Only the left-pass columns, in the same order; GetRDAColumnCalc searches it to turn a
    ''' dimension name into a column number.
    ''' </summary>
    Private mlstLeftRenderColumns As New List(Of RDARenderColumn)

    ''' <summary>
    ''' Late-bound workbook object; only GetExcelVersion reads it, through Application.Version.
    ''' </summary>
    Private mobjWB As Object
    Private mobjReportDef As ReportDefinition
    Private mobjColumnSet As ColumnSet

    ''' <summary>
    ''' Account landmarks are set only from the left pass. Each stays Nothing if the column set's
    ''' account column name matches no left column, and when several match, the last one built wins.
    ''' </summary>
    Private mobjAccountNumberColumn As RDARenderColumn
    Private mobjAccountDescriptionColumn As RDARenderColumn
    Private mobjAccountAttributeColumn As RDARenderColumn
    ''' <summary>
    ''' Measure landmarks: the first measure column built (possibly a hidden zero-width helper), the
    ''' first one whose report width isn't "0", and the last one built, which with horizontal
    ''' grouping lies in the final group.
    ''' </summary>
    Private mobjFirstMeasureCol As RDARenderColumn
    Private mobjFirstVisibleMeasureCol As RDARenderColumn
    Private mobjLastMeasureCol As RDARenderColumn


    Public Sub New(ByVal wb As Object, ByVal reportDefinition As ReportDefinition, ByVal columnSet As ColumnSet)
        mobjWB = wb
        mobjReportDef = reportDefinition
        mobjColumnSet = columnSet
        ' All columns, numbers and formulas are computed here once and never rebuilt; this call
        ' also modifies the report definition passed in.
        Call InitialiseRenderColumns()
    End Sub

    Public ReadOnly Property ColumnList As List(Of RDARenderColumn)
        Get
            Return mlstRenderColumns
        End Get
    End Property

    Public ReadOnly Property AccountNumberColumn As RDARenderColumn
        Get
            Return mobjAccountNumberColumn
        End Get
    End Property

    Public ReadOnly Property AccountDescriptionColumn As RDARenderColumn
        Get
            Return mobjAccountDescriptionColumn
        End Get
    End Property

    Public ReadOnly Property AccountAttributeColumn As RDARenderColumn
        Get
            Return mobjAccountAttributeColumn
        End Get
    End Property

    Public ReadOnly Property FirstVisibleColumn() As RDARenderColumn
        Get
            ' Needs at least one column, since reading item 0 of an empty list throws. Returns the
            ' first column that is neither Hidden nor zero-width, and falls back to the first
            ' column when all are hidden.
            Dim retColumn As RDARenderColumn = Me.ColumnList(0)
            For Each renderColumn As RDARenderColumn In ColumnList
                If renderColumn.Hidden = False And renderColumn.Width <> 0 Then
                    retColumn = renderColumn
                    Exit For
                End If
            Next
            Return retColumn
        End Get
    End Property

    Public ReadOnly Property FirstMeasureColumn() As RDARenderColumn
        Get
            Return mobjFirstMeasureCol
        End Get
    End Property


    Public ReadOnly Property FirstVisibleMeasureColumn() As RDARenderColumn
        Get
            Return mobjFirstVisibleMeasureCol
        End Get
    End Property

    Public ReadOnly Property LastMeasureColumn() As RDARenderColumn
        Get
            Return mobjLastMeasureCol
        End Get
    End Property

    Public ReadOnly Property LeftRenderColumns As List(Of RDARenderColumn)
        Get
            Return mlstLeftRenderColumns
        End Get
    End Property

    Private Function GetDataColsWhichAreNotInReportRequiredForCalcs() As List(Of StaticColumn)
        'Gets the data columns which are used in the calcs of
        'the report's measure columns but are not measure
        'columns in the report themselves.

        Dim lstNotInReportDataColsRequiredForCalcs As New List(Of StaticColumn)
        Dim lstAllColsOrCalcColsInReportMeasures As New List(Of ColumnBase)
        Dim columnCalculationParser As ColumnCalculationParser
        Dim columnSetStaticColumn As StaticColumn
        Dim columnSetCalcColumn As CalcColumn
        Dim reportMeasureColumnNativeColumn As ColumnBase

        'Get ALL cols in the colset, data cols and calc cols
        For Each columnSetStaticColumn In mobjColumnSet.DataColumns
            lstAllColsOrCalcColsInReportMeasures.Add(columnSetStaticColumn)
        Next
        For Each columnSetCalcColumn In mobjColumnSet.CalcColumns
            lstAllColsOrCalcColsInReportMeasures.Add(columnSetCalcColumn)
        Next
        ' The parser is built over every data and calc column in the set; GetAllDataColumnsForCalc
        ' then yields the data columns it finds for a given calculation.
        columnCalculationParser = New ColumnCalculationParser(lstAllColsOrCalcColsInReportMeasures, ColumnCalculationParser.ColumnPropertyUsedInCalc.ReportDefinitionCalcPlaceHolder)

        'For each report measure which is a calc column, get the data columns required for the calc
        For Each reportColumn As ReportColumn In mobjReportDef.MeasureColumns
            ' Only measures whose native column is a calc column contribute; plain data columns
            ' and names missing from the column set are skipped.
            reportMeasureColumnNativeColumn = GetNativeColumnSetColumn(reportColumn.Name)
            If TypeOf reportMeasureColumnNativeColumn Is CalcColumn Then
                lstNotInReportDataColsRequiredForCalcs.AddRange(columnCalculationParser.GetAllDataColumnsForCalc(DirectCast(reportMeasureColumnNativeColumn, CalcColumn).Calculation))
            End If
        Next

        'Remove duplicates
        Dim bAlreadyInList As Boolean
        Dim dataSetCol As StaticColumn
        Dim lstNotInReportDataColsRequiredForCalc_TempCopy As New List(Of StaticColumn)

        ' Keeps the first column seen for each name, so [Sales, Units, Sales] becomes [Sales,
        ' Units].
        For Each dataSetCol In lstNotInReportDataColsRequiredForCalcs
            bAlreadyInList = False
            For Each col As StaticColumn In lstNotInReportDataColsRequiredForCalc_TempCopy
                If col.Name = dataSetCol.Name Then
                    bAlreadyInList = True
                    Exit For
                End If
            Next
            If bAlreadyInList = False Then lstNotInReportDataColsRequiredForCalc_TempCopy.Add(dataSetCol)
        Next

        'Remove the ones which are already measure columns in the report
        For Each reportColumn As ReportColumn In mobjReportDef.MeasureColumns
            ' Remove inside the For Each works only because the loop exits straight after it. Each
            ' report measure removes at most one entry, which is enough because names are unique
            ' after the previous step.
            For Each col As StaticColumn In lstNotInReportDataColsRequiredForCalc_TempCopy
                If reportColumn.Name = col.Name Then
                    lstNotInReportDataColsRequiredForCalc_TempCopy.Remove(col)
                    Exit For
                End If
            Next
        Next
        Return lstNotInReportDataColsRequiredForCalc_TempCopy
    End Function

    Private Function GetExcelVersion() As Long
        Return mobjWB.Application.Version.ToString().Replace(".", LanguageSpecifics.GetDecimalPoint())
    End Function

    Private Sub InitialiseRenderColumns()
        Dim refColumns() As ReportColumn
        Dim refColumn As ReportColumn = Nothing
        Dim renderColumn As RDARenderColumn = Nothing
        ' Running 1-based column number shared by both passes and all groups. For example, 2 left
        ' columns and 3 measures over 2 group values give left columns 1-2, group _1 measures 3-5
        ' and group _2 measures 6-8.
        Dim lngColNumber As Long = 1
        Dim sGroupSuffix As String = ""
        Dim lstHGroupValues As New List(Of String)
        Dim lstHGroupDisplayValues As New List(Of String)
        Dim bFirstMeasureAdded As Boolean = False

        ' The display list is later read at the same position as the value list, so it needs at
        ' least as many entries. If a group-by column is set but no values are given, the group
        ' count is 0 and no measure columns are built at all.
        If Not mobjReportDef.HorizontalGroupByColumn Is Nothing Then
            If Not mobjReportDef.HorizontalGroupByValues Is Nothing Then
                For Each valueInGroup As String In mobjReportDef.HorizontalGroupByValues
                    lstHGroupValues.Add(valueInGroup)
                Next
            End If
            If Not mobjReportDef.HorizontalGroupByDisplayValues Is Nothing Then
                For Each valueInGroup As String In mobjReportDef.HorizontalGroupByDisplayValues
                    lstHGroupDisplayValues.Add(valueInGroup)
                Next
            End If
        End If

        mlstRenderColumns = New List(Of RDARenderColumn)
        ' The Do loop runs two passes: typeCount 1 builds the left columns and typeCount 2 the
        ' measure columns.
        Dim typeCount As Int16 = 1 'dimcols, then measureCols

        Do
            Dim bGroupHorizontally As Boolean = False
            Dim lngHGroupCount As Long = 1

            Dim bIsMeasureCol As Boolean = False

            If typeCount = 1 Then
                Dim colList As New List(Of ReportColumn)
                ' Dimension columns that measure warehouse functions reference but the report
                ' doesn't show are put in front as zero-width dimension columns. This lets
                ' GetRDAColumnCalc find them among the left columns when it turns DIMENSION::
                ' references into column numbers; otherwise such a reference would become empty
                ' text.
                Dim dimColsNeededForFXCalcsButNotSelectedAsLeftCols As List(Of StaticColumn) = GetDimensionColumnsNeededForFXsForReportMeasureColumnsButNotSelectedAsLeftColumns()

                For Each staticColDimRequiredForFXCalc As StaticColumn In dimColsNeededForFXCalcsButNotSelectedAsLeftCols
                    Dim dimColWithFNeededForFXCalcButNotSelectedAsLeftCol As New ReportColumn
                    dimColWithFNeededForFXCalcButNotSelectedAsLeftCol.Name = staticColDimRequiredForFXCalc.Name
                    dimColWithFNeededForFXCalcButNotSelectedAsLeftCol.Width = "0"
                    dimColWithFNeededForFXCalcButNotSelectedAsLeftCol.Type = ReportColumn.ReportColumnType.Dimension
                    colList.Add(dimColWithFNeededForFXCalcButNotSelectedAsLeftCol)
                Next

                For Each employee As ReportColumn In mobjReportDef.LeftColumns
                    colList.Add(employee)
                Next
                ' Overwrites the report definition's own left columns with the extended list, so
                ' every later reader of mobjReportDef, IsLeftColumn included, sees the hidden
                ' helpers.
                mobjReportDef.LeftColumns = colList.ToArray
                refColumns = colList.ToArray
            Else
                Dim lstReportMeasures As New List(Of ReportColumn)
                ' Computed before MeasureColumns is overwritten. Data columns needed by calc
                ' measures but not shown are put in front as zero-width columns of type Dimension,
                ' which in this pass makes them Measure render columns unless they are calc
                ' columns.
                Dim lstDatasetColsUsedInCalcs As List(Of StaticColumn) = GetDataColsWhichAreNotInReportRequiredForCalcs()

                For Each reportcol As StaticColumn In lstDatasetColsUsedInCalcs
                    Dim reptcolhidden As New ReportColumn
                    reptcolhidden.Name = reportcol.Name
                    reptcolhidden.Width = "0"
                    reptcolhidden.Type = ReportColumn.ReportColumnType.Dimension
                    lstReportMeasures.Add(reptcolhidden)
                Next

                For Each reportcol As ReportColumn In mobjReportDef.MeasureColumns
                    lstReportMeasures.Add(reportcol)
                Next
                mobjReportDef.MeasureColumns = lstReportMeasures.ToArray
                refColumns = mobjReportDef.MeasureColumns

                ' Only the measure pass repeats per group; left columns are built once.
                If Not mobjReportDef.HorizontalGroupByColumn Is Nothing Then
                    bGroupHorizontally = True
                    lngHGroupCount = lstHGroupValues.Count
                End If
            End If

            ' The outer loop runs over groups and the inner one over report columns, so columns
            ' are ordered group by group.
            For lngHG As Long = 1 To lngHGroupCount

                For Each refColumn In refColumns
                    renderColumn = New RDARenderColumn

                    'COLUMN IS MEASURE COL
                    If typeCount = 2 Then
                        If bFirstMeasureAdded = False Then
                            mobjFirstMeasureCol = renderColumn
                            bFirstMeasureAdded = True
                        End If

                        ' Set once only, so with grouping just the first visible measure of the
                        ' first group is recorded.
                        If mobjFirstVisibleMeasureCol Is Nothing And refColumn.Width <> "0" Then
                            mobjFirstVisibleMeasureCol = renderColumn
                        End If
                        mobjLastMeasureCol = renderColumn
                    End If

                    ' Group n (1-based) gets suffix "_n" plus the n-th value and display value;
                    ' for example, the second group turns Sales into ColumnName "Sales_2".
                    If bGroupHorizontally = True Then
                        sGroupSuffix = "_" & lngHG
                        renderColumn.GroupData = lstHGroupValues(lngHG - 1)
                        renderColumn.GroupDisplayData = lstHGroupDisplayValues(lngHG - 1)
                    Else
                        sGroupSuffix = ""
                    End If

                    'set width
                    renderColumn.Width = -1
                    If refColumn.Width = "0" Then renderColumn.Width = 0

                    'set props
                    renderColumn.CustomNumberFormat = refColumn.CustomNumberFormat
                    renderColumn.GroupSuffix = sGroupSuffix
                    renderColumn.ColumnName = refColumn.Name & renderColumn.GroupSuffix
                    ' Looked up by the base name without the group suffix; it is Nothing when the
                    ' column set has no such column.
                    renderColumn.NativeColumnSetColumn = GetNativeColumnSetColumn(refColumn.Name)

                    ' A calc column in the set becomes Calc and falls back to its own default
                    ' number format. Otherwise left-pass columns become Dimension and measure-pass
                    ' ones Measure, and a measure missing from the column set stops construction
                    ' with an exception.
                    If refColumn.Type = ReportColumn.ReportColumnType.Dimension Then
                        If TypeOf renderColumn.NativeColumnSetColumn Is CalcColumn Then
                            'calc
                            If String.IsNullOrEmpty(renderColumn.CustomNumberFormat) Then
                                renderColumn.CustomNumberFormat = DirectCast(renderColumn.NativeColumnSetColumn, CalcColumn).CustomDefaultNumberFormat
                            End If
                            renderColumn.ColType = RDARenderColumn.Type.Calc
                        ElseIf typeCount = 1 Then
                            'dim
                            renderColumn.ColType = RDARenderColumn.Type.Dimension
                        Else
                            'measure
                            renderColumn.ColType = RDARenderColumn.Type.Measure
                            If renderColumn.NativeColumnSetColumn Is Nothing Then Throw New Exception(renderColumn.ColumnName & " is specified in the report but does not exist. Maybe the column set has changed??")
                        End If
                    ElseIf refColumn.Type = ReportColumn.ReportColumnType.Spacer Then
                        renderColumn.ColType = RDARenderColumn.Type.Spacer 'Measure Spacer
                    Else
                        Throw New Exception(refColumn.Type.ToString & " not implemented for rendering")
                    End If

                    'set subttl
                    For Each col As ReportColumn In mobjReportDef.MeasureColumns
                        If col.Name = refColumn.Name And col.Type <> ReportColumn.ReportColumnType.Spacer Then
                            renderColumn.Subtotalled = True
                            Exit For
                        End If
                    Next

                    'set col num
                    renderColumn.ColumnNumber = lngColNumber

                    If typeCount = 1 Then
                        'set account columns
                        If Not renderColumn.NativeColumnSetColumn Is Nothing Then
                            ' Matched on the native column name, so a hidden helper column can
                            ' become an account column.
                            If renderColumn.NativeColumnSetColumn.Name = mobjColumnSet.AccountNumberColumnName Then
                                mobjAccountNumberColumn = renderColumn
                            End If
                            If renderColumn.NativeColumnSetColumn.Name = mobjColumnSet.AccountDescColumnName Then
                                mobjAccountDescriptionColumn = renderColumn
                            End If
                            If renderColumn.NativeColumnSetColumn.Name = mobjColumnSet.AccountAttributeColumnName Then
                                mobjAccountAttributeColumn = renderColumn
                            End If
                        End If
                        mlstLeftRenderColumns.Add(renderColumn)
                    End If

                    mlstRenderColumns.Add(renderColumn)
                    lngColNumber += 1
                Next
            Next
            typeCount += 1
        Loop While typeCount <= 2


        'initialise val calcs
        For Each renderColumn In mlstRenderColumns
            If renderColumn.ColType = RDARenderColumn.Type.Calc Then
                renderColumn.ValueCalc = Replace(GetCalc(renderColumn), "<SUFFIX>", renderColumn.GroupSuffix)
            ElseIf renderColumn.ColType = RDARenderColumn.Type.Measure Then
                renderColumn.ValueCalc = GetRawNumberCalc(renderColumn)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the data columns named by DIMENSION:: tokens in the warehouse functions of
    ''' data-column measures, leaving out those already among the left columns. The result is empty
    ''' when there is no report definition or no measure columns.
    ''' </summary>
    Private Function GetDimensionColumnsNeededForFXsForReportMeasureColumnsButNotSelectedAsLeftColumns() As List(Of StaticColumn)
        Dim reportMeasureColumn As ReportColumn
        Dim dimColsNeededForMeasureCalcsButNotSelectedAsLeftCols As New List(Of StaticColumn)

        'Note : NOT fns for calc columns... only for Report Measures which are actually COLUMNS.

        If mobjReportDef Is Nothing Then Return dimColsNeededForMeasureCalcsButNotSelectedAsLeftCols
        If mobjReportDef.MeasureColumns Is Nothing Then Return dimColsNeededForMeasureCalcsButNotSelectedAsLeftCols

        Dim lstFXsInReportMeasures As New List(Of String)
        Dim columnSetColumn As ColumnBase         'needed to find the calc

        For Each reportMeasureColumn In mobjReportDef.MeasureColumns
            columnSetColumn = GetNativeColumnSetColumn(reportMeasureColumn.Name)
            If Not columnSetColumn Is Nothing AndAlso TypeOf columnSetColumn Is StaticColumn Then
                ' Called only to collect dimension names. No left render columns exist yet at this
                ' point, so the formula text it returns is thrown away.
                GetRDAColumnCalc(DirectCast(columnSetColumn, StaticColumn), lstFXsInReportMeasures)
            End If
        Next

        ' Distinct collapses repeats, such as two measures both using Region, or several attribute
        ' references that were all reported as the account attribute column name.
        lstFXsInReportMeasures = lstFXsInReportMeasures.Distinct.ToList

        For Each fXColumnName As String In lstFXsInReportMeasures
            Dim bFXColumnNameIsUsedByMeasureColumnOrAlreadyAddedToLeftColumns As Boolean = False
            ' Compared by exact name against the report definition's left columns before they are
            ' extended.
            For Each renderColumn As ReportColumn In mobjReportDef.LeftColumns
                If renderColumn.Name = fXColumnName Then
                    bFXColumnNameIsUsedByMeasureColumnOrAlreadyAddedToLeftColumns = True
                    Exit For
                End If
            Next
            If Not bFXColumnNameIsUsedByMeasureColumnOrAlreadyAddedToLeftColumns Then
                columnSetColumn = GetNativeColumnSetColumn(fXColumnName)
                If Not columnSetColumn Is Nothing AndAlso TypeOf columnSetColumn Is StaticColumn Then
                    dimColsNeededForMeasureCalcsButNotSelectedAsLeftCols.Add(DirectCast(columnSetColumn, StaticColumn))
                End If
            End If
        Next
        Return dimColsNeededForMeasureCalcsButNotSelectedAsLeftCols
    End Function


    ''' <summary>
    ''' Returns the warehouse function with tokens resolved by GetRDAColumnCalc and every CR LF pair
    ''' removed, or an empty string when the native column isn't a data column.
    ''' </summary>
    Private Function GetRawNumberCalc(ByVal renderColumn As RDARenderColumn) As String
        If TypeOf renderColumn.NativeColumnSetColumn Is StaticColumn Then
            Dim sc As StaticColumn = DirectCast(renderColumn.NativeColumnSetColumn, StaticColumn)
            Return GetRDAColumnCalc(DirectCast(renderColumn.NativeColumnSetColumn, StaticColumn)).Replace(vbCrLf, "")
        End If
        Return ""
    End Function

    'The optional parameter returnDimensionsIntoThis, if given, is filled with
    'the name of each dimension column parsed from the function

    Private Function GetRDAColumnCalc(ByVal measureCol As StaticColumn, Optional ByRef returnDimensionsIntoThis As List(Of String) = Nothing) As String

        'this returns IF formula where PARAM:: is specified in the dims or cols

        Dim retCalc As String = ""
        ' Scans the warehouse function character by character. Text outside @@ pairs is copied,
        ' and text between them is collected in sDimension and rewritten when the closing @@
        ' arrives. PARAM::, placeholder and COLUMNVALUE:: tokens are kept as @@...@@, any other
        ' token kind is dropped, and an unclosed token at the end is lost.
        Dim sCalc As String = ""
        Dim sTmpRetCalc As String
        Dim bIsInDimension As Boolean
        Dim sDimension As String

        sCalc = measureCol.DatawarehouseFunction
        sTmpRetCalc = ""
        bIsInDimension = False
        sDimension = ""

        For n As Integer = 0 To sCalc.Length - 1
            ' A lone @ is ordinary text. A double @@ toggles in or out of a token, and n is moved
            ' on once more so the second @ is not read again.
            If sCalc(n) = "@" AndAlso n + 1 < sCalc.Length AndAlso sCalc(n + 1) = "@" Then
                If bIsInDimension = True Then
                    If sDimension Like "PARAM::*" Then
                        sDimension = Replace(sDimension, "PARAM::", "")
                        sTmpRetCalc = sTmpRetCalc & "@@PARAM::" & sDimension & "@@"
                    End If
                    If sDimension Like PLACEHOLDER_IFPARAMBLANKANDDETAILROWUSEACCATTRIBELSEUSEPARAM & "(*,*)" Then
                        sTmpRetCalc = sTmpRetCalc & "@@" & sDimension & "@@"
                    End If

                    If sDimension Like "DIMENSION::*" Then
                        Dim bFound As Boolean = False
                        Dim bIsAttrib As Boolean = False
                        sDimension = Replace(sDimension, "DIMENSION::", "")
                        Dim sDim As String = sDimension
                        ' An account attribute reference has the form AttributeColumn[Name]. It is
                        ' reported as the bare attribute column name but stays in the text as a
                        ' DIMENSION:: token.
                        If sDim Like mobjColumnSet.AccountAttributeColumnName & "[[]*[]]" Then
                            bIsAttrib = True
                        End If
                        If bIsAttrib = True Then sDim = mobjColumnSet.AccountAttributeColumnName
                        If Not returnDimensionsIntoThis Is Nothing Then
                            returnDimensionsIntoThis.Add(sDim)
                        End If
                        If bIsAttrib = True Then
                            sTmpRetCalc = sTmpRetCalc & "@@DIMENSION::" & sDimension & "@@"
                        Else
                            If Not mlstLeftRenderColumns Is Nothing Then
                                ' Other dimensions become RC followed by the matching left
                                ' column's number, which in Excel's R1C1 notation is the current
                                ' row at that column. For example, with Region at column 2,
                                ' SUM(@@DIMENSION::Region@@) becomes SUM(RC2). An unmatched name
                                ' leaves nothing in the text.
                                For Each renderCol As RDARenderColumn In mlstLeftRenderColumns
                                    If Not renderCol.NativeColumnSetColumn Is Nothing Then
                                        If renderCol.NativeColumnSetColumn.Name = sDimension Then
                                            bFound = True
                                            sDimension = "RC" & renderCol.ColumnNumber
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                            If bFound = False Then sDimension = ""
                            sTmpRetCalc = sTmpRetCalc & sDimension

                        End If

                    End If

                    If sDimension Like "COLUMNVALUE::*" Then
                        sDimension = Replace(sDimension, "COLUMNVALUE::", "")
                        Dim sConStr As String = measureCol.ColumnValuesString
                        Dim sVal As String = ""
                        Dim lngPos As Integer = sConStr.IndexOf(sDimension & ":") + sDimension.Length + 1
                        For charIndex As Integer = lngPos To sConStr.Length - 1
                            If sConStr(charIndex) = "," Then Exit For
                            If sConStr(charIndex) = "}" Then Exit For
                            sVal = sVal & sConStr(charIndex)
                        Next
                        sTmpRetCalc = sTmpRetCalc & "@@COLUMNVALUE::" & sDimension & "@@"
                    End If

                    ' Cleared so the next token starts empty.
                    sDimension = ""

                End If
                bIsInDimension = Not bIsInDimension
                n += 1
            Else
                If bIsInDimension Then
                    sDimension = sDimension & sCalc(n)
                Else
                    sTmpRetCalc = sTmpRetCalc & sCalc(n)
                End If
            End If
        Next
        sCalc = sTmpRetCalc
        Return sCalc
    End Function

    ''' <summary>
    ''' The top-level call passes only the render column and uses its calc column's Calculation;
    ''' recursive calls pass the expanded text in recursiveCalc. Returns the formula with data and
    ''' measure-calc names suffixed for the column's group and non-measure calc columns expanded
    ''' inline in brackets.
    ''' </summary>
    Private Function GetCalc(ByVal renderColumn As RDARenderColumn, Optional ByVal recursiveCalc As String = Nothing) As String
        'Checks columnSet for any calc colums in calc and substitues
        'their calc into its place...

        Dim bColIsMeasure As Boolean
        Dim dataworehouseMeasureColumn As StaticColumn 'the column set might not contain this
        Dim calcColumn As CalcColumn 'the column set might not contain this
        Dim refColumn As ReportColumn
        Dim workingCalc As String
        Dim workingCalcTokenizer As StringTokenizer
        Dim sSuffixToken As String = "<SUFFIX>"
        Dim workingCalcReturnString As String 'Final Calc with tokens and suffixes

        If String.IsNullOrEmpty(recursiveCalc) Then
            workingCalc = CType(renderColumn.NativeColumnSetColumn, CalcColumn).Calculation
            workingCalcReturnString = workingCalc
        Else
            workingCalc = recursiveCalc
            workingCalcReturnString = recursiveCalc
        End If


        'replace name with fieldnames in calc and calc with calcs

        'First we tokenize strings and remove the quotes
        workingCalcTokenizer = New StringTokenizer(workingCalc, """", """""")
        workingCalc = workingCalcTokenizer.ExpressionTokenized

        'Add "|" buffers around elements of the calc - quoted strings were removed in StringTokenizer
        workingCalc = Replace(workingCalc, "(", "|(|")
        workingCalc = Replace(workingCalc, ")", "|)|")
        workingCalc = Replace(workingCalc, "*", "|*|")
        workingCalc = Replace(workingCalc, "/", "|/|")
        workingCalc = Replace(workingCalc, "+", "|+|")
        workingCalc = Replace(workingCalc, "-", "|-|")

        ' With pipes at both ends every name sits between two pipes; for example, Profit/Sales
        ' becomes |Profit|/|Sales|, so a name matches only as a whole element and not inside a
        ' longer name.
        workingCalc = "|" & workingCalc
        workingCalc &= "|"

        'Deal with the default system data columns
        For Each dataworehouseMeasureColumn In mobjColumnSet.DataColumns
            ' With suffix "_2", |Sales| becomes Sales_2 and loses its pipes. With an empty suffix,
            ' the first replace parks every occurrence under the temporary token, so the text
            ' comes back unchanged.
            If InStr(workingCalc, "|" & dataworehouseMeasureColumn.Name & "|") > 0 Then
                'double substitution via a temporary token
                workingCalc = Replace(workingCalc, dataworehouseMeasureColumn.Name & renderColumn.GroupSuffix, "<GETCALCTOKEN>")
                workingCalc = Replace(workingCalc, "|" & dataworehouseMeasureColumn.Name & "|", dataworehouseMeasureColumn.Name & renderColumn.GroupSuffix)
                workingCalc = Replace(workingCalc, "<GETCALCTOKEN>", dataworehouseMeasureColumn.Name & renderColumn.GroupSuffix)
            End If
        Next

        ' A calc column that is itself a report measure is referenced by its suffixed name, which
        ' points at that measure's own column in the same group; any other calc column is expanded
        ' inline.
        For Each calcColumn In mobjColumnSet.CalcColumns
            If InStr(workingCalc, "|" & calcColumn.Name & "|") > 0 Then
                bColIsMeasure = False

                For Each refColumn In mobjReportDef.MeasureColumns
                    If refColumn.Name = calcColumn.Name Then
                        bColIsMeasure = True
                    End If
                Next
                If bColIsMeasure = False Then

                    'replace with calc text if calc column not present

                    workingCalc = Replace(workingCalc, "|" & calcColumn.Name & "|", "(" & calcColumn.Calculation & ")")

                    'remove buffered pipes before parsing
                    workingCalc = Replace(workingCalc, "|", "")
                    ' Pipes are removed and quoted strings restored before recursing, because the
                    ' recursive call tokenizes and buffers the text afresh.
                    workingCalc = workingCalcTokenizer.GetUntokenizedExpressionFromExpressionUsingCurrentTokens(workingCalc)

                    'recursively call this to parse the subcalcs
                    workingCalc = GetCalc(renderColumn, workingCalc)
                    ' The recursive result comes back with quoted strings restored and no pipe
                    ' buffers, so it is tokenized again with a new tokenizer, which the final
                    ' restore then uses.
                    workingCalcTokenizer = New StringTokenizer(workingCalc, """", """""")
                    workingCalc = workingCalcTokenizer.ExpressionTokenized
                Else
                    'add suffixes to column names to get correct sums
                    workingCalc = Replace(workingCalc, calcColumn.Name & renderColumn.GroupSuffix, "<GETCALCTOKEN>")
                    workingCalc = Replace(workingCalc, "|" & calcColumn.Name & "|", calcColumn.Name & renderColumn.GroupSuffix)
                    workingCalc = Replace(workingCalc, "<GETCALCTOKEN>", calcColumn.Name & renderColumn.GroupSuffix)
                End If
            End If
        Next

        workingCalcReturnString = workingCalc

        'remove all buffers and put the quoted strings back
        workingCalcReturnString = Replace(workingCalcReturnString, "|", "")
        workingCalcReturnString = workingCalcTokenizer.GetUntokenizedExpressionFromExpressionUsingCurrentTokens(workingCalcReturnString)

        Return workingCalcReturnString
    End Function

    ''' <summary>
    ''' Case-insensitive match against the report definition's current left columns, which include
    ''' any hidden helpers added during construction.
    ''' </summary>
    Private Function IsLeftColumn(ByVal reportColumn As ReportColumn) As Boolean
        Dim retValue As Boolean = False
        For Each refColumn As ReportColumn In mobjReportDef.LeftColumns
            If refColumn.Name.ToUpper = reportColumn.Name.ToUpper Then
                retValue = True
            End If
        Next

        Return retValue
    End Function

    ''' <summary>
    ''' Data columns are searched before calc columns, so a data column wins if both share the name;
    ''' returns Nothing when neither matches.
    ''' </summary>
    Private Function GetNativeColumnSetColumn(ByVal columnID As String) As ColumnBase
        Dim currentColumn As ColumnBase = Nothing
        Dim found As Boolean = False

        For Each col As ColumnBase In mobjColumnSet.DataColumns
            If col.Name = columnID Then
                currentColumn = col
                found = True
                Exit For
            End If
        Next

        If found = False Then
            For Each col As ColumnBase In mobjColumnSet.CalcColumns
                If col.Name = columnID Then
                    currentColumn = col
                    found = True
                    Exit For
                End If
            Next
        End If

        Return currentColumn
    End Function

    ''' <summary>
    ''' Returns the number of the last column whose native column has this name, which with
    ''' horizontal grouping is the copy in the last group, or 0 when none matches. Spacers and
    ''' columns missing from the column set have no native column and are never found.
    ''' </summary>
    Public Function GetColumnNumber(ByVal columnName As String)
        Dim colNum As Long = 0
        For Each col As RDARenderColumn In ColumnList
            If Not col.NativeColumnSetColumn Is Nothing Then
                If col.NativeColumnSetColumn.Name = columnName Then
                    colNum = col.ColumnNumber
                End If
            End If
        Next
        Return colNum
    End Function

    ''' <summary>
    ''' Returns the first column with this number, or Nothing; numbers run from 1 in list order.
    ''' </summary>
    Public Function GetRenderColumnFromColumnNumber(ByVal columnNumber As Long) As RDARenderColumn
        For Each col As RDARenderColumn In ColumnList
            If col.ColumnNumber = columnNumber Then
                Return col
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilt on each read. Each render column is added once for every measure column that shares
    ''' its native name, so all group copies of a measure appear, and so do hidden helper columns.
    ''' </summary>
    Public ReadOnly Property SubtotalledColumns() As List(Of RDARenderColumn)
        Get
            Dim retList As New List(Of RDARenderColumn)
            For Each renderColumn As RDARenderColumn In Me.ColumnList
                For Each refMeasureColumn As ReportColumn In mobjReportDef.MeasureColumns
                    If Not renderColumn.NativeColumnSetColumn Is Nothing Then
                        If refMeasureColumn.Name = renderColumn.NativeColumnSetColumn.Name Then
                            retList.Add(renderColumn)
                        End If
                    End If
                Next
            Next
            Return retList
        End Get
    End Property


End Class
