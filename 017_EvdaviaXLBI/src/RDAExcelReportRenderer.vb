' Holds the state for writing a report into an Excel worksheet through late-bound workbook and
' sheet objects, with helpers that insert parameter rows and column-value rows and hide rows. The
' row-position fields act as a shared layout cursor. Any helper that inserts rows above the data
' also shifts HeadingRow, DataStartRow and mobjRowGroupCoords, so later steps write to the correct
' rows. RenderColumnRDAMetaData records where its rows start and how many there are, and
' HideColumnRDAMetaData later collapses exactly that band. Parameter named ranges are tracked as
' they are added so that RemoveParameterNamedRanges can delete the same set.
Option Strict Off
Option Explicit On

Imports EvdaviaNet.Publishing.Distribution
Imports Evdavia.XLBI.AnalysisServices
Imports Sage.BI.ExcelFunctions.RDAtoRDBridge
Imports Evdavia.NET.ReportingTrees
Imports System.Collections.ObjectModel
Imports DBNull = System.DBNull

Partial Public Class RDAExcelReportRenderer

#Region "Member Declarations"

#Region "General Property backing stores"
	''' <summary>
	''' Late-bound workbook object, passed to RenderDisplayStyle when cells are styled; Option
	''' Strict Off is what allows these untyped member calls.
	''' </summary>
	Private mobjWB As Object
	Private mstrReportName As String
	Private mobjReportDef As New ReportDefinition
	Private mobjCS As ColumnSet
	Private mobjRST As RowSet
	Private mobjParamSet As ParameterSet
	Private mobjRSMaster As RowSet
	''' <summary>
	''' Late-bound worksheet; every Cells, Rows, Range and Names call in this class goes through it.
	''' </summary>
	Private mobjSheetTarget As Object
	Private mobjRenderCols As RDARenderColumns
	''' <summary>
	''' Written only by the UsedRows setter; the UsedRows getter reads the sheet and ignores this
	''' value.
	''' </summary>
	Private mlngUsedRows As Int64
	Private mlngColHeadingRow As Int64
	Private mlngDataStartRow As Int64
	''' <summary>
	''' Set by RenderColumnRDAMetaData and read by HideColumnRDAMetaData; zero means no column-value
	''' rows were rendered.
	''' </summary>
	Private mlngColumnValuesStartRow As Int64
	Private mlngMaxNumberOfColumnValues As Int64
	''' <summary>
	''' Held as Int64 but exposed through an Object-typed property, so arithmetic on it is
	''' late-bound.
	''' </summary>
	Private mlngHorizontalGroupByColumnValuesRow As Int64
	Private mlngPageFieldRow As Int64

	'Render Columns collection - used across collating all column information as well as two diff rendering routines
	Private mlstRenderColumns As List(Of RDARenderColumn)

	Private mblnSubTotalsAtBottom As Boolean = False
	Private mobjRowGroupCoords As RowGroupCoordinates
	''' <summary>
	''' Returned unchanged by RunInfo.
	''' </summary>
	Private mstrSteps As String = ""
	Private mlngTotalTicks As Long
	Private mblnFreezePanes As Boolean = True
	Private mblnDontNameSheetsForReportingTrees As Boolean  'This is passed in for output dispatch renders.
	''' <summary>
	''' Its length is the number of sheet rows above the parameter rows; for example, two headings
	''' put the first parameter on row 3.
	''' </summary>
	Private marrReportHeadings() As String
	Private mstrCustomRuntimeHeaderAddOn As String = ""
	Private mstrCustomFilterColumnNamedRange As String = ""
	Private mlstCustomFilterColumnValuesToFilter As List(Of String)
	''' <summary>
	''' Pairs of (named range, parameter name) added in RenderReportParameters, so
	''' RemoveParameterNamedRanges can delete exactly those names.
	''' </summary>
	Private mlstParameterNamedRanges As New List(Of KeyValuePair(Of String, String))
	Private mlstPageFieldValues As New List(Of String)
	Private mobjRowTree As New Tree(Of KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String)))
	Private mdictParamNamedRanges As New Dictionary(Of String, Tuple(Of Integer, Integer, String))

#End Region

	Private Const REPORTINGTREE_FILE_EXTENSION As String = ".tre"
	Private Const DISTRIBUTIONDIRECTIVE_FILE_EXTENSION As String = ".rul"
	Private Const REPUNIT_DISTRIBUTION_DIRECTIVE_DELIM As String = ";"
	Private Const PIVOTTABLE_ALLWORD_MULTILANGUAGE_NAMED_RANGE As String = "XLGENIE_GLOBAL_PIVOT_ALLWORD"

#End Region

#Region "Public Proeprty Declarations"
	Public Event Progress As ProgressEventHandler
	Public Event ProgressDescription As ProgressDescriptionEventHandler

	''' <summary>
	''' Stores the caller's list reference itself, so later changes the caller makes to that list
	''' are visible here.
	''' </summary>
	Public Sub SetPageFieldValues(ByVal pageFieldValues As List(Of String))
		mlstPageFieldValues = pageFieldValues
	End Sub

	Public Property FreezePanes() As Boolean
		Get
			Return mblnFreezePanes
		End Get
		Set(ByVal Value As Boolean)
			mblnFreezePanes = Value
		End Set
	End Property

	Friend Property SubtotalsAtBottom() As Boolean
		Get
			Return Me.mblnSubTotalsAtBottom
		End Get
		Set(ByVal Value As Boolean)
			Me.mblnSubTotalsAtBottom = Value
		End Set
	End Property

	Friend Property ShowDetail() As Boolean
	Public Property SuppressShowDetail() As Boolean
#End Region

#Region "Private Properties"
	Private Property HeadingRow() As Int64
		Get
			HeadingRow = mlngColHeadingRow
		End Get
		Set(ByVal Value As Int64)
			mlngColHeadingRow = Value
		End Set
	End Property

	''' <summary>
	''' Computes the last used sheet row: with UsedRange spanning rows 3 to 10, Rows.Count is 8 and
	''' Rows(8).Row gives 10; an empty count returns the default 0.
	''' </summary>
	Private Property UsedRows() As Int64
		Get
			If mobjSheetTarget.UsedRange.Rows.Count > 0 Then
				UsedRows = mobjSheetTarget.UsedRange.Rows(mobjSheetTarget.UsedRange.Rows.Count).Row
			End If
		End Get
		Set(ByVal Value As Int64)
			mlngUsedRows = Value
		End Set
	End Property

	Private Property DataStartRow() As Int64
		Get
			DataStartRow = mlngDataStartRow
		End Get
		Set(ByVal Value As Int64)
			mlngDataStartRow = Value
		End Set
	End Property

	''' <summary>
	''' Typed Object, so the addition in RenderReportParameters is evaluated late-bound and the
	''' setter converts the result back to Int64.
	''' </summary>
	Private Property HorizontalGroupByColumnValuesRow() As Object
		Get
			Return mlngHorizontalGroupByColumnValuesRow
		End Get
		Set(ByVal Value As Object)
			mlngHorizontalGroupByColumnValuesRow = Value
		End Set
	End Property

	Private Property ColumnValuesStartRow() As Int64
		Get
			Return mlngColumnValuesStartRow
		End Get
		Set(ByVal Value As Int64)
			mlngColumnValuesStartRow = Value
		End Set
	End Property

	Private Property MaxNumberOfColumnValues() As Int64
		Get
			Return mlngMaxNumberOfColumnValues
		End Get
		Set(ByVal Value As Int64)
			mlngMaxNumberOfColumnValues = Value
		End Set
	End Property

	Private Property PageFieldRow() As Int64
		Get
			Return mlngPageFieldRow
		End Get
		Set(ByVal Value As Int64)
			mlngPageFieldRow = Value
		End Set
	End Property

	Private ReadOnly Property FirstMeasureColumnNumber() As Int64
		Get
			Return mobjRenderCols.FirstMeasureColumn.ColumnNumber
		End Get
	End Property

	Private ReadOnly Property LastMeasureColumnNumber() As Int64
		Get
			Return mobjRenderCols.LastMeasureColumn.ColumnNumber
		End Get
	End Property

#End Region

#Region "Public Properties"
	Public ReadOnly Property RunInfo() As String
		Get
			Return mstrSteps
		End Get
	End Property

	Public Property OutofProcessInvoker() As Boolean

#End Region

#Region "Constructor"

	Public Sub New()
		Me.SuppressShowDetail = False
	End Sub

#End Region

#Region "Private Methods"

	''' <summary>
	''' Appends ".rul" unless the name already ends with it, so "Monthly" becomes "Monthly.rul";
	''' null or empty input is returned as is. With no As clause, the return type is Object.
	''' </summary>
	Private Function GetDirectiveFileNameFromName(ByVal directiveName As String)

		If String.IsNullOrEmpty(directiveName) Then
			Return directiveName
		End If

		If Not directiveName.EndsWith(DISTRIBUTIONDIRECTIVE_FILE_EXTENSION) Then
			Return directiveName & DISTRIBUTIONDIRECTIVE_FILE_EXTENSION
		Else
			Return directiveName
		End If
	End Function

	Private Sub RenderReportParameters()
		' With no parameters, no rows are inserted and the layout positions stay unchanged.
		If Me.mobjParamSet.Parameters Is Nothing Then Exit Sub

		' Inserts one row per parameter at the top and shifts each tracked position by the same
		' count; for example, 3 parameters move heading row 5 to 8.
		InsertMultipleRowsWithFormatCopiedFromAbove(mobjSheetTarget.Rows(1), Me.mobjParamSet.Parameters.Length)
		mobjRowGroupCoords.ShiftCoords(Me.mobjParamSet.Parameters.Length)
		Me.HeadingRow = Me.HeadingRow + Me.mobjParamSet.Parameters.Length
		Me.DataStartRow = Me.DataStartRow + Me.mobjParamSet.Parameters.Length
		Me.HorizontalGroupByColumnValuesRow = Me.HorizontalGroupByColumnValuesRow + Me.mobjParamSet.Parameters.Length

		Dim blnNoParams As Boolean
		Dim strHorizontalGroupByColumnName As String
		Dim intCurHeaderRow As Integer = 0
		Dim styHeaderDisplay As New StyleInfo
		Dim rpmCheck As ReportParameter
		blnNoParams = False

		styHeaderDisplay.Color = "#4D4F53"
		styHeaderDisplay.Font = "name:Segoe UI;size:10"

		'The order of the report parameter needs to match the order in the ReportDefinition;
		'this can change if a new pivot field is added
		strHorizontalGroupByColumnName = ""
		If Me.mobjReportDef.HorizontalGroupByColumn IsNot Nothing Then
			strHorizontalGroupByColumnName = Me.mobjReportDef.HorizontalGroupByColumn.Name
		End If

		' blnNoParams ends True unless at least one definition parameter carries a non-empty
		' Values array.
		If Me.mobjReportDef.Parameters Is Nothing OrElse Me.mobjReportDef.Parameters.Length = 0 Then
			blnNoParams = True
		Else
			blnNoParams = True
			For Each rpmCheck In Me.mobjReportDef.Parameters
				If rpmCheck.Values IsNot Nothing AndAlso rpmCheck.Values.Length > 0 Then
					blnNoParams = False
					Exit For
				End If
			Next
		End If

		If Me.marrReportHeadings IsNot Nothing Then
			intCurHeaderRow = Me.marrReportHeadings.Length
		End If
		For Each prm As Parameter In Me.mobjParamSet.Parameters
			' The horizontal group-by parameter gets no label, so its inserted row stays empty and
			' the later parameters move up one row.
			If strHorizontalGroupByColumnName <> prm.Name Then
				'print the parameter name
				Dim rpmCur As ReportParameter
				Dim strParamValues As String = ""
				Dim rsAllowed As Sage.BI.Data.MemoryDB.IResultSet

				If blnNoParams Then
					' With no stored values, a mandatory lookup parameter that is not a
					' reporting-tree selection defaults to the first lookup row, and that
					' selection is applied to prm itself.
					If prm.IsMandatory AndAlso prm.Lookup IsNot Nothing AndAlso prm.Lookup.Type <> ParameterLookup.LookupTypes.ReportingTreeUnitSelect Then
						rsAllowed = prm.Lookup.GetLookupData().ResultSet
						If Not rsAllowed Is Nothing AndAlso rsAllowed.Rows.Count > 0 Then
							prm.SelectValuesFromResultSet(New Integer() {0}, rsAllowed)
							strParamValues = prm.DisplayValuesString
						End If
					End If
				Else
					For Each rpmCur In Me.mobjReportDef.Parameters
						If Not String.IsNullOrEmpty(rpmCur.Name) Then
							If Not String.IsNullOrEmpty(prm.Name) Then
								' Names are matched case-insensitively through ToUpper. Values
								' {"100","200"} become '100,200, where the leading apostrophe
								' makes Excel keep the cell as text.
								If rpmCur.Name.ToUpper() = prm.Name.ToUpper() Then
									If rpmCur.Values Is Nothing OrElse rpmCur.Values.Length = 0 Then
										strParamValues = ""
									Else
										strParamValues = "'" & String.Join(",", rpmCur.Values)
									End If
									Exit For
								End If
							Else
								Continue For
							End If
						End If
					Next
				End If

				' The name goes in the first visible column and the values in the column to its
				' right.
				With mobjSheetTarget.Cells(intCurHeaderRow + 1, mobjRenderCols.FirstVisibleColumn.ColumnNumber)
					.Value = "'" & prm.Name
				End With

				With mobjSheetTarget.Cells(intCurHeaderRow + 1, mobjRenderCols.FirstVisibleColumn.ColumnNumber + 1)
					.Value = strParamValues
				End With

				RenderDisplayStyle(mobjWB, mobjSheetTarget.Cells(intCurHeaderRow + 1, mobjRenderCols.FirstVisibleColumn.ColumnNumber), styHeaderDisplay)
				RenderDisplayStyle(mobjWB, mobjSheetTarget.Cells(intCurHeaderRow + 1, mobjRenderCols.FirstVisibleColumn.ColumnNumber + 1), styHeaderDisplay)

				Dim strParamRangeName As String = GetParameterRangeName(prm.Name)
				' Creates a sheet-level name "PARAM_" plus the parameter name, pointing at the
				' value cell.
				mobjSheetTarget.Names.Add(Name:=strParamRangeName, RefersToR1C1:=mobjSheetTarget.Cells(intCurHeaderRow + 1, mobjRenderCols.FirstVisibleColumn.ColumnNumber + 1))
				mlstParameterNamedRanges.Add(New KeyValuePair(Of String, String)(strParamRangeName, prm.Name))

				intCurHeaderRow = intCurHeaderRow + 1
			End If
		Next
	End Sub

	Private Function GetParameterRangeName(ByVal parameterName As String) As String
		Dim strParamRangeName As String
		strParamRangeName = "PARAM_" & parameterName
		Return strParamRangeName
	End Function

	Private Sub RemoveParameterNamedRanges()
		Dim kvp As KeyValuePair(Of String, String)
		For Each kvp In mlstParameterNamedRanges
			' Deletes each recorded name, then empties the list so a repeat call does nothing.
			mobjSheetTarget.Names(kvp.Key).Delete()
		Next
		mlstParameterNamedRanges.Clear()
	End Sub

	Private Sub RenderColumnRDAMetaData()
		Dim intCurRow As Integer
		Dim intRowCount As Integer = 0
		Dim colCur As RDARenderColumn
		Dim scCur As StaticColumn
		Dim intValueRow As Integer
		' First pass finds the largest ColumnValues count among static columns; for example,
		' columns with 2 and 3 values give 3 rows.
		For Each colCur In Me.mobjRenderCols.ColumnList
			If colCur.NativeColumnSetColumn IsNot Nothing AndAlso TypeOf colCur.NativeColumnSetColumn Is StaticColumn Then
				scCur = colCur.NativeColumnSetColumn
				If scCur.ColumnValues IsNot Nothing AndAlso scCur.ColumnValues.Count > 0 Then
					If scCur.ColumnValues.Count > intRowCount Then
						intRowCount = scCur.ColumnValues.Count
					End If
				End If
			End If
		Next colCur

		If intRowCount = 0 Then
			Exit Sub
		End If

		intCurRow = Me.HeadingRow

		' Rows are inserted at the heading row, so the column values take the heading's old
		' position; with heading 5 and 3 values, rows 5 to 7 hold values and the heading moves to
		' 8.
		InsertMultipleRowsWithFormatCopiedFromAbove(mobjSheetTarget.Rows(Me.HeadingRow), intRowCount)
		mobjRowGroupCoords.ShiftCoords(intRowCount)
		Me.HeadingRow = Me.HeadingRow + intRowCount
		Me.DataStartRow = Me.DataStartRow + intRowCount

		Me.ColumnValuesStartRow = intCurRow
		Me.MaxNumberOfColumnValues = intRowCount

		' Removes the formatting that the insert copied from the row above.
		mobjSheetTarget.Range(intCurRow & ":" & (intCurRow + intRowCount - 1)).ClearFormats()

		For Each colCur In Me.mobjRenderCols.ColumnList
			If colCur.NativeColumnSetColumn IsNot Nothing AndAlso TypeOf colCur.NativeColumnSetColumn Is StaticColumn Then
				scCur = colCur.NativeColumnSetColumn
				If scCur.ColumnValues IsNot Nothing AndAlso scCur.ColumnValues.Count > 0 Then
					intValueRow = intCurRow
					' Values are written one per row, in the dictionary's key enumeration order,
					' starting at the band's first row; shorter columns leave their lower cells
					' blank.
					For Each strKey As String In scCur.ColumnValues.Keys
						mobjSheetTarget.Cells(intValueRow, colCur.ColumnNumber).Value = "'" & scCur.ColumnValues(strKey)
						intValueRow = intValueRow + 1
					Next
				End If
			End If
		Next
	End Sub

	Private Sub HideColumnRDAMetaData()

		' No column-value band was recorded, so there is nothing to hide.
		If Me.ColumnValuesStartRow <= 0 Then
			Exit Sub
		End If

		If mlngMaxNumberOfColumnValues <= 0 Then
			Exit Sub
		End If

		' A row height of zero hides the whole band without deleting it, so the row positions stay
		' valid.
		mobjSheetTarget.Range(Me.ColumnValuesStartRow & ":" & (Me.ColumnValuesStartRow + Me.MaxNumberOfColumnValues - 1)).RowHeight = 0
	End Sub

	Private Sub HideHiddenRows()
		Dim intRowCtr As Integer
		Dim rowCur As RowSetRowBase
		' RowSet index i maps to sheet row DataStartRow + i, which assumes one sheet row per
		' RowSet row.
		For intRowCtr = 0 To Me.mobjRST.Rows.Length - 1
			rowCur = Me.mobjRST.Rows(intRowCtr)
			If rowCur.Hidden Then
				' hide the row in the report
				mobjSheetTarget.Rows(Me.DataStartRow + intRowCtr).RowHeight = 0
			End If
		Next
	End Sub


	Private Function GetExcelMaxColumns() As Long
		' 16384 is the worksheet column limit of current Excel workbooks (last column XFD).
		Return 16384
	End Function

#End Region

End Class
