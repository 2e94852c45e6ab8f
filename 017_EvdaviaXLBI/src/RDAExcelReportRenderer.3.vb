' Applies the finishing touches to a rendered Excel report. It freezes panes at the first data
' cell, collapses row groupings, hides gridlines, autofits columns and clears spacer columns among
' the measures. It also runs optional workbook macros and works out which data columns the
' calculated measures depend on without being shown. All methods work on the renderer's shared
' workbook, target sheet and render-column state. Some use the application's active window, so
' they act on whichever sheet is active at that moment.
Imports System.Runtime.InteropServices
Imports Evdavia.XLBI.Rendering.Data
Imports Evdavia.XLBI.Security
Imports Sage.BI.Shared
Imports Sage.BI.ALX.ApplicationControl

Partial Public Class RDAExcelReportRenderer

	Private Sub FreezePanesIfNecessary()

		If mblnFreezePanes = True Then
			' Selecting the first measure cell of the first data row sets the freeze point, so the
			' rows above and the columns to its left stay fixed while scrolling.
			mobjSheetTarget.Cells(DataStartRow, FirstMeasureColumnNumber).Select()
			mobjWB.Application.ActiveWindow.FreezePanes = True

		End If

	End Sub

	Private Sub CollapseGroupings()
		' Row level 1 leaves only the outermost outline level visible, so all grouped detail rows
		' are collapsed.
		mobjSheetTarget.Outline.ShowLevels(RowLevels:=1)
	End Sub


	Private Sub RunPreRunCustomScriptsIfAvailable()

		' Calling a macro the workbook does not define raises an error, which Resume Next skips.
		' Each named macro therefore runs only if present, and its result is ignored.
		On Error Resume Next

		Dim macResults = mobjWB.Application.Run("GenieBefore1")
		macResults = mobjWB.Application.Run("GenieBefore2")
		macResults = mobjWB.Application.Run("GenieBefore3")
		macResults = mobjWB.Application.Run("GenieBefore4")
		macResults = mobjWB.Application.Run("GenieBefore5")


	End Sub


	Private Sub RunCustomScriptsIfAvailable()

		' Missing macros are skipped here as well, and the rest run in the order listed.
		On Error Resume Next

		Dim macResults = mobjWB.Application.Run("GenieCustomization")
		macResults = mobjWB.Application.Run("Genie1")
		macResults = mobjWB.Application.Run("Genie2")
		macResults = mobjWB.Application.Run("Genie3")
		macResults = mobjWB.Application.Run("Genie4")
		macResults = mobjWB.Application.Run("Genie5")

	End Sub


	''' <summary>
	''' Returns the data columns referenced by calculated measure columns that are not themselves
	''' measure columns, with duplicates removed by name.
	''' </summary>
	Private Function GetDataColsWhichAreNotInReportRequiredForCalcs() As List(Of StaticColumn)

		Dim listNeeded = New List(Of StaticColumn)

		Dim listAllColumnsInDataSet As New List(Of ColumnBase)

		Dim listReportingTreeDataColumnsHidden = New List(Of StaticColumn)


		For Each col In mobjCS.DataColumns
			listAllColumnsInDataSet.Add((col))
		Next
		For Each col In mobjCS.CalcColumns
			listAllColumnsInDataSet.Add((col))
		Next

		' The parser is given every data and calc column in the set, so names in a calculation are
		' looked up against the full column list.
		Dim clindataSet = New ColumnCalculationParser(listAllColumnsInDataSet, ColumnCalculationParser.ColumnPropertyUsedInCalc.calculation)

		For Each col In mobjReportDef.MeasureColumns
			Dim measureCol = GetNativeColumnSetColumn(col.Name)

			If TypeOf (measureCol) Is CalcColumn Then
				listNeeded.AddRange(clindataSet.GetAllDataColumnsForCalc(CType((measureCol), CalcColumn).Calculation))
			End If
		Next

		' Deduplicates by name, so two calcs that both use the same data column leave one entry.
		For Each colNeeded In listNeeded
			Dim alreadyAdded = False
			For Each colalreadyAdded In listReportingTreeDataColumnsHidden
				If colalreadyAdded.Name = colNeeded.Name Then
					alreadyAdded = True
					Exit For
				End If
			Next
			If alreadyAdded = False Then
				listReportingTreeDataColumnsHidden.Add((colNeeded))
			End If
		Next

		For Each measureCols In mobjReportDef.MeasureColumns
			For Each datacol In listReportingTreeDataColumnsHidden
				If measureCols.Name = datacol.Name Then
					' Exit For must follow Remove, because continuing a For Each over a list that
					' has just changed throws.
					listReportingTreeDataColumnsHidden.Remove(datacol)
					Exit For
				End If
			Next
		Next
		Return listReportingTreeDataColumnsHidden

	End Function

	Private Sub SwitchOffGridLines()
		mobjWB.Application.ActiveWindow.DisplayGridlines = False
	End Sub


	Private Sub SetActiveCell()
		mobjSheetTarget.Cells(1, 2).Select()
	End Sub

	Private Sub AutoFitMeasureCols()
		If mobjRenderCols.FirstVisibleMeasureColumn IsNot Nothing Then
			' Autofit starts at the first visible measure column when there is one, otherwise at
			' the first measure column, and ends at the last measure column.
			mobjSheetTarget.Columns(GetXLCol(CInt(mobjRenderCols.FirstVisibleMeasureColumn.ColumnNumber)) & ":" & GetXLCol(CInt(mobjRenderCols.LastMeasureColumn.ColumnNumber))).EntireColumn.AutoFit()
		Else
			mobjSheetTarget.Columns(GetXLCol(CInt(mobjRenderCols.FirstMeasureColumn.ColumnNumber)) & ":" & GetXLCol(CInt(mobjRenderCols.LastMeasureColumn.ColumnNumber))).EntireColumn.AutoFit()
		End If
	End Sub

	Private Sub AutoFitVisibleLeftCols()
		' Set any nonhidden cols to autofit
		Dim lngCount As Integer = 0

		For Each rrc As RDARenderColumn In mobjRenderCols.LeftRenderColumns
			If rrc.ColType <> RDARenderColumn.Type.Spacer Then
				If Not rrc.Hidden And rrc.Width = -1 Then lngCount += 1
			End If
		Next

		For Each rrc As RDARenderColumn In mobjRenderCols.LeftRenderColumns
			If rrc.ColType <> RDARenderColumn.Type.Spacer Then
				' Only visible columns with no set width (-1) are autofitted, one column at a
				' time.
				If Not rrc.Hidden And rrc.Width = -1 Then
					mobjSheetTarget.Columns(GetXLCol(CInt(rrc.ColumnNumber)) & ":" & GetXLCol(CInt(rrc.ColumnNumber))).EntireColumn.AutoFit()
				End If
			End If
		Next
	End Sub

	Private Sub ClearMeasureSpacerCols()
		Dim mobjRange As Object = Nothing ' Excel.Range

		For lngCol As Long = mobjRenderCols.FirstMeasureColumn.ColumnNumber To mobjRenderCols.LastMeasureColumn.ColumnNumber
			If mobjRenderCols.GetRenderColumnFromColumnNumber(lngCol).ColType = RDARenderColumn.Type.Spacer Then
				' A spacer column is cleared of both content and formatting from DataStartRow down
				' to UsedRows.
				mobjRange = mobjSheetTarget.Range(GetXLCol(CInt(lngCol)) & CStr(DataStartRow) & ":" & GetXLCol(CInt(lngCol)) & CStr(UsedRows))
				mobjRange.ClearContents()
				mobjRange.ClearFormats()
			End If
		Next lngCol

	End Sub

End Class
