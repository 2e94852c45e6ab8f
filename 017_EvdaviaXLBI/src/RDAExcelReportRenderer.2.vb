' Renders a report layout into an Excel workbook by running a fixed sequence of steps through
' RunStep, raising ProgressDescription and Progress events between them. The steps share state
' held in class fields: the workbook, target sheet, render columns, row coordinates and the step
' log in mstrSteps. RenderReport switches the thread culture to en-US and changes some Excel
' application settings while rendering, then restores both in its Finally block whether or not a
' step fails. The report heading is handled in two stages: PrepareReportHeadingIfDefined turns
' each heading line into text or an Excel formula and inserts rows at the top, and
' SetReportHeadingTextHeadingIfDefined later writes those lines into the inserted rows.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Evdavia.NET.Publishing
Imports Evdavia.NET.ReportTreeInterfaces

Partial Public Class RDAExcelReportRenderer

    ' General variables

    Public Sub RenderReport(ByVal workbook As Object, ByVal reportName As String, ByVal afterRenderSaveAndClose As Boolean, _
                            Optional ByVal customFilterColumnNamedRange As String = "", Optional ByVal customFilterColumnValuesToFilter As List(Of String) = Nothing, _
                            Optional ByVal customRuntimeReportHeaderAddOn As String = "", Optional ByVal reportingTreeUnit As ReportTreeEntity = Nothing)

        ' Set only in the Catch block; while it is False, the Finally block selects the first data
        ' cell, which needs the target sheet and render columns the steps create.
        Dim blnStatusError As Boolean = False

        ' Captured before the Try so the Finally block can put the caller's culture back after the
        ' en-US switch below.
        Dim objCurCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture

        Dim tsw As New Stopwatch

        Dim blnScreenUpdating As Boolean
        Dim blnInteractive As Boolean
        Dim blnDisplayAlerts As Boolean
        ' Stays False until the three settings below have been read. If an earlier check throws,
        ' the Finally block skips the restore instead of writing these uninitialised False values
        ' back to Excel.
        Dim blnAppStateSaved As Boolean = False

        ' Checked before the Try, so a workbook in cell edit mode fails with no culture change, no
        ' log entry and no settings to restore.
        If IsExcelInEditMode(workbook.Application) Then
            Throw New Exception(LangResource.GetResValue("ERR_CELL_EDITED_EXCEL_LAYOUT_GENERATOR", "A cell is currently being edited in Excel, please finish editing this cell before trying again."))
        End If

        Try
            ' had to set this so that Excel doesn't add into brackets the left and right functions in the formulae
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")

            mstrCustomFilterColumnNamedRange = customFilterColumnNamedRange
            mlstCustomFilterColumnValuesToFilter = customFilterColumnValuesToFilter

            mstrCustomRuntimeHeaderAddOn = customRuntimeReportHeaderAddOn

            'Check that the user is allowed to run this report
            SecurityChecker.AssertGenieAllowedForWorkbook(workbook)
            ' These assertions run inside the Try, so a failure is recorded in mstrSteps and
            ' rethrown, while Excel settings are left alone because they have not been saved yet.
            WorkbookInspector.AssertWorkbookFirstSheetValid(workbook)

            tsw.Start()
            ' The step log and tick total are cleared for each render, so a second call on the
            ' same instance does not carry over the previous run's log.
            mstrSteps = ""
            mlngTotalTicks = 0

            mobjWB = workbook

            ' retain and restore the global application behaviour after the report has been generated 
            ' in case we change it during report renalder
            blnScreenUpdating = workbook.Application.ScreenUpdating
            blnInteractive = workbook.Application.Interactive
            ' DisplayAlerts is saved and restored even though it is not changed here, so the
            ' Finally block also undoes any change a step makes to it.
            blnDisplayAlerts = workbook.Application.DisplayAlerts
            blnAppStateSaved = True

            workbook.Application.ScreenUpdating = True
            ' Interactive is False for the whole render and is restored to its saved value in the
            ' Finally block.
            workbook.Application.Interactive = False

            mstrReportName = reportName

            mobjWB.Activate()

            ' Pre-run custom scripts run before Initiliase, before any progress event is raised.
            RunStep(AddressOf RunPreRunCustomScriptsIfAvailable, False, False)

            RaiseEvent ProgressDescription("Initialising")
            RunStep(AddressOf Me.Initiliase, False, False)     ' retrieves reportDef, first workbook
            RaiseEvent Progress(1)

            RaiseEvent ProgressDescription("Setting up columns")
            RunStep(AddressOf Me.SetUpRenderColumns, False, False)  ' sets up renderColumns collection and renderEquivColumns
            RaiseEvent Progress(2)

            ' Checked right after the columns are built and before any sheet or calculation
            ' setting is touched. A layout that produces more columns than GetExcelMaxColumns
            ' returns fails with both counts in the message.
            If mobjRenderCols.ColumnList.Count > GetExcelMaxColumns() Then
                Throw New Exception(String.Format(LangResource.GetResValue("ERR_REPORTDESIGNER_RENDERER_TOO_MANY_COLUMNS", "This layout has resulted in more columns ({0}) than Excel can handle ({1}) - please try removing some columns or if you have have used the Group field in your layout then try reducing the number of options selected"), mobjRenderCols.ColumnList.Count, GetExcelMaxColumns))
            End If

            RaiseEvent ProgressDescription("Switching off autocalculation")
            RunStep(AddressOf SwitchOffAutoCalculation, False, False)
            RaiseEvent Progress(3)

            RaiseEvent ProgressDescription("Setting up new layout sheet")
            RunStep(AddressOf SetUpReportSheet, False, False)
            RaiseEvent Progress(6)

            RaiseEvent ProgressDescription("Determine language specifics")
            RunStep(AddressOf DetermineLanguageSpecifics, False, False)
            RaiseEvent Progress(6)

            RaiseEvent ProgressDescription("Autocreating any distribution links")
            ' Distribution links are created only when a reporting tree unit with a directive is
            ' passed. This relies on mobjSheetTarget, which is set up by the earlier
            ' SetUpReportSheet step.
            If reportingTreeUnit IsNot Nothing AndAlso Not String.IsNullOrEmpty(reportingTreeUnit.DistributionDirective) Then
                Dim wpi As New WorkbookPublishingInfo(workbook)
                Dim blnCreatedNewLink As Boolean = False
                ' The directives are split on semicolon plus space exactly. For example, "A; B"
                ' gives two directives, while "A;B" stays as one.
                Dim arrDirectives() As String = Split(reportingTreeUnit.DistributionDirective, "; ")
                For Each strDirective In arrDirectives
                    Dim blnHaveLink As Boolean = False
                    Dim strName As String = GetDirectiveFileNameFromName(strDirective)
                    ' A link counts as existing only when both the sheet name and the derived
                    ' directive name match, so the same directive on another sheet still gets its
                    ' own link for this sheet.
                    For Each link In wpi.PublishingDirectiveLinks
                        If link.SheetName = mobjSheetTarget.Name And link.PublishingDirectiveName = strName Then
                            blnHaveLink = True
                            Exit For
                        End If
                    Next
                    If Not blnHaveLink Then
                        Dim newLink As New WorksheetPublishingDirectiveLink
                        newLink.PublishingDirectiveName = strName
                        newLink.SheetName = mobjSheetTarget.Name
                        wpi.PublishingDirectiveLinks.Add(newLink)
                        blnCreatedNewLink = True
                    End If
                Next
                ' The publishing info is saved once, and only when at least one link was added, so
                ' repeated renders with existing links write nothing.
                If blnCreatedNewLink Then
                    wpi.Save()
                End If
            End If
            RaiseEvent Progress(7)

            RaiseEvent ProgressDescription("Rendering columns")
            RunStep(AddressOf RenderColumns, True, False)  ' drops columns into the targetsheet
            RaiseEvent Progress(35)

            RaiseEvent ProgressDescription("Hiding hidden rows")
            RunStep(AddressOf HideHiddenRows, False, False)
            RaiseEvent Progress(35)

            RaiseEvent ProgressDescription("Rendering detail bands")
            RunStep(AddressOf RenderDetailBands, False, False)
            RaiseEvent Progress(36)

            RaiseEvent ProgressDescription("Tracking rows and groups")
            RunStep(AddressOf SetRowGroupCoordinates, False, False)
            RaiseEvent Progress(53)

            RaiseEvent ProgressDescription("Mapping data groups")
            RunStep(AddressOf MapDataGroups, False, True)
            RaiseEvent Progress(53)

            RaiseEvent ProgressDescription("Applying report display formats")
            RunStep(AddressOf StyleReport, False, False)     ' Corresponds to orange StyleGroups() methods of original RDA
            RaiseEvent Progress(54)

            RaiseEvent ProgressDescription("Applying data column display formats")
            RunStep(AddressOf StyleDataColumns, False, True)
            RaiseEvent Progress(55)

            RaiseEvent ProgressDescription("Applying group row display formats")
            RunStep(AddressOf StyleGroupRows, False, True)
            RaiseEvent Progress(57)

            RaiseEvent ProgressDescription("Setting up page field")
            RunStep(AddressOf RenderPageFieldRowIfHasPageField, False, False)
            RaiseEvent Progress(58)

            RaiseEvent ProgressDescription("Rendering column headings")
            RunStep(AddressOf RenderColumnHeadings, False, False)
            RaiseEvent Progress(59)

            RaiseEvent ProgressDescription("Rendering horizontally grouped columns")
            RunStep(AddressOf RenderColumnGroupHeadingsIfHaveHorizontalGroupBy, False, False)
            RaiseEvent Progress(60)

            RaiseEvent ProgressDescription("Applying heading display formats")
            RunStep(AddressOf FancifyHeadings, False, False)
            RaiseEvent Progress(61)

            RaiseEvent ProgressDescription("Rendering report heading")
            ' This inserts the heading rows at the top and shifts the stored row positions. Steps
            ' after it, such as the formula steps, work with the shifted rows, and the heading
            ' text itself is written later by SetReportHeadingTextHeadingIfDefined.
            RunStep(AddressOf PrepareReportHeadingIfDefined, False, False)
            RaiseEvent Progress(63)

            RaiseEvent ProgressDescription("Rendering report parameters")
            RunStep(AddressOf RenderReportParameters, False, False)
            RaiseEvent Progress(63)

            RaiseEvent ProgressDescription("Rendering column values")
            RunStep(AddressOf RenderColumnRDAMetaData, False, False)
            RaiseEvent Progress(63)

            RaiseEvent ProgressDescription("Hide column values")
            RunStep(AddressOf HideColumnRDAMetaData, False, False)
            RaiseEvent Progress(63)

            RaiseEvent ProgressDescription("Freezing panes")
            RunStep(AddressOf FreezePanesIfNecessary, False, False)
            RaiseEvent Progress(64)

            RaiseEvent ProgressDescription("Collapsing groupings")
            RunStep(AddressOf CollapseGroupings, False, False)
            RaiseEvent Progress(64)

            '29/08/08 begin auto-calculation again
            RaiseEvent ProgressDescription("Switching on auto calculation")
            ' Auto calculation is switched back on before the formula steps below, not at the very
            ' end.
            RunStep(AddressOf SwitchOnAutoCalculation, False, False)
            RaiseEvent Progress(65)

            RaiseEvent ProgressDescription("Rendering data row formulae")
            RunStep(AddressOf RenderColumnsFormulae, False, True)
            RaiseEvent Progress(70)

            RaiseEvent ProgressDescription("Rendering subtotal rows")
            RunStep(AddressOf RenderSubTotalRows, False, True)
            RaiseEvent Progress(76)

            RaiseEvent ProgressDescription("Rendering calculated row formulae")
            RunStep(AddressOf RenderCalculatedRowFormulae, False, True)
            RaiseEvent Progress(81)

            RaiseEvent ProgressDescription("Clearing spacer measure columns")
            RunStep(AddressOf ClearMeasureSpacerCols, False, False)
            RaiseEvent Progress(88)

            RaiseEvent ProgressDescription("Rendering report heading text")
            RunStep(AddressOf SetReportHeadingTextHeadingIfDefined, False, False)
            RaiseEvent Progress(93)

            RaiseEvent ProgressDescription("Removing parameter named ranges")
            RunStep(AddressOf RemoveParameterNamedRanges, False, False)
            RaiseEvent Progress(94)

            RaiseEvent ProgressDescription("Rendering autofitting text columns")
            RunStep(AddressOf AutoFitVisibleLeftCols, False, False)  ' ExecAutoFit
            RaiseEvent Progress(95)

            RaiseEvent ProgressDescription("Setting active cell")
            RunStep(AddressOf SetActiveCell, False, False)
            RaiseEvent Progress(96)

            RaiseEvent ProgressDescription("Turning off gridlines")
            RunStep(AddressOf SwitchOffGridLines, False, False)
            RaiseEvent Progress(97)

            RaiseEvent ProgressDescription("Running any custom scripts")
            RunStep(AddressOf RunCustomScriptsIfAvailable, False, False)
            RaiseEvent Progress(100)

        Catch ex As Exception
            ' The error text is appended to the step log, the error flag stops the final cell
            ' selection, and Throw rethrows the original exception with its stack.
            mstrSteps = mstrSteps & "ERROR" & vbCrLf & vbCrLf & ex.Message
            blnStatusError = True
            Throw
        Finally
            ' restore office
            System.Threading.Thread.CurrentThread.CurrentCulture = objCurCulture

            ' Settings are written back only if they were captured, including when a step has
            ' thrown.
            If blnAppStateSaved Then
                workbook.Application.ScreenUpdating = blnScreenUpdating
                workbook.Application.Interactive = blnInteractive
                workbook.Application.DisplayAlerts = blnDisplayAlerts
            End If

            If Not blnStatusError Then
                ' Selects the cell at DataStartRow, which already includes the rows inserted for
                ' the heading, in the first visible column.
                mobjSheetTarget.Cells(DataStartRow, mobjRenderCols.FirstVisibleColumn.ColumnNumber).Select()
            End If

        End Try

        ' Reached only on success, because the Catch rethrows; a failed run's log ends with the
        ' error text and has no total time.
        mstrSteps = mstrSteps & vbCrLf & vbCrLf & "TOTAL TIME : " & tsw.Elapsed.ToString()

    End Sub

    ''' <summary>
    ''' Writes each entry of marrReportHeadings into row index+1 of the first visible column, using
    ''' a fixed colour and font. It depends on PrepareReportHeadingIfDefined having filled the array
    ''' and inserted the rows. Entries starting with "=" become live formulas, and empty entries
    ''' leave blank rows.
    ''' </summary>
    Private Sub SetReportHeadingTextHeadingIfDefined()

        If String.IsNullOrEmpty(mobjReportDef.ReportHeading) Then
            Exit Sub
        End If

        Dim rStyle As New StyleInfo
        rStyle.Color = "#4D4F53"

        rStyle.Font = "name:Segoe UI Semibold;size:24"

        For x As Int16 = 0 To UBound(marrReportHeadings)
            Dim strHeading As String = marrReportHeadings(x)

            ' Index 0 goes to row 1, so three heading lines fill rows 1 to 3, which are the rows
            ' inserted earlier.
            mobjSheetTarget.Cells(x + 1, mobjRenderCols.FirstVisibleColumn.ColumnNumber).Value = strHeading

            RenderDisplayStyle(mobjWB, mobjSheetTarget.Cells(x + 1, mobjRenderCols.FirstVisibleColumn.ColumnNumber), rStyle)
        Next

    End Sub


    ''' <summary>
    ''' Builds marrReportHeadings from the report heading plus any runtime add-on, replacing
    ''' {VariableName} tokens with Excel formulas. It then inserts one sheet row per line at the top
    ''' and moves every stored row position down by the same count.
    ''' </summary>
    Private Sub PrepareReportHeadingIfDefined()

        If String.IsNullOrEmpty(mobjReportDef.ReportHeading) Then
            Exit Sub
        End If

        ' inspect for reportvariables

        Dim listVariableUsed As New List(Of Variable)
        Dim listVariableExcludedForBaseSheet As New List(Of Variable)

        Dim strReportHeading As String = mobjReportDef.ReportHeading
        ' The add-on follows two line feeds, which leaves one blank line. For example, "Sales" and
        ' "Region X" split into three entries, with an empty middle one.
        If Not String.IsNullOrEmpty(mstrCustomRuntimeHeaderAddOn) Then
            strReportHeading = strReportHeading & vbLf & vbLf & mstrCustomRuntimeHeaderAddOn
        End If
        ' The split is on line feed only, so a carriage return from a CRLF pair stays at the end
        ' of the preceding line's text.
        marrReportHeadings = Split(strReportHeading, vbLf)

        ' add global report variables
        For Each repVar As ReportVariable In mobjCS.GlobalReportVariables
            Dim var As New Variable
            var.Name = repVar.Name
            var.Calc = repVar.Calculation
            listVariableUsed.Add(var)
            listVariableExcludedForBaseSheet.Add(var)
        Next
        ' add common report variables
        For Each repVar As ReportVariable In mobjCS.CommonReportVariables
            Dim var As New Variable
            var.Name = repVar.Name
            var.Calc = repVar.Calculation
            listVariableUsed.Add(var)
            listVariableExcludedForBaseSheet.Add(var)
        Next

        Dim i As Int16 = 0

        For i = 0 To UBound(marrReportHeadings)
            Dim strOriginalHeading As String = marrReportHeadings(i)
            Dim strFormula As String = ""
            ' Empty lines are kept as "" so they still take up a row when the rows are inserted.
            If strOriginalHeading = "" Then Continue For ' carriage returns already set

            ' find variable names in heading and replace with formula

            Dim blnExcelFormula As Boolean = False

            Dim strHeadingCurrentChar As String = ""

            ' Scans the line from the left. At each position, every variable is tried as a
            ' case-insensitive "{Name}" prefix. On a match, pending literal text is flushed as a
            ' quoted string with its quotes doubled, the variable's formula is appended through
            ' CONCATENATE, and the token is consumed.
            While strOriginalHeading.Length <> 0
                Dim blnHaveFoundVariable As Boolean = False
                ' The loop keeps going after a match and tests the rest of the variables against
                ' the shortened text, so adjacent tokens can be consumed in one pass.
                For Each Var As Variable In listVariableUsed
                    Dim strVariable As String = "{" & Var.Name & "}"
                    If strOriginalHeading.ToUpper Like strVariable.ToUpper & "*" Then
                        blnHaveFoundVariable = True
                        blnExcelFormula = True
                        Dim strFormulaToSubstitute As String = VariableEvaluator.GetVariableExcelFormula("NOSOURCESHEETFORRDA", Var, listVariableExcludedForBaseSheet)
                        If strHeadingCurrentChar <> "" Then
                            If strFormula <> "" Then
                                strFormula = "CONCATENATE(" & strFormula & ",""" & strHeadingCurrentChar.Replace("""", """""") & """)"
                            Else
                                strFormula = """" & strHeadingCurrentChar.Replace("""", """""") & """"
                            End If
                            strHeadingCurrentChar = ""
                        End If
                        If strFormula <> "" Then
                            strFormula = "CONCATENATE(" & strFormula & "," & strFormulaToSubstitute & ")"
                        Else
                            strFormula = strFormulaToSubstitute
                        End If
                        strOriginalHeading = strOriginalHeading.Substring(strVariable.Length)
                    End If
                Next
                ' When no token starts here, one character moves into the literal buffer. Each
                ' pass therefore consumes at least one character, which ends the loop.
                If Not blnHaveFoundVariable Then
                    strHeadingCurrentChar &= strOriginalHeading(0)
                    strOriginalHeading = strOriginalHeading.Substring(1)
                End If
            End While

            ' Handles trailing literal text. For example, "Sales {Period} YTD" with Period mapped
            ' to F becomes CONCATENATE(CONCATENATE("Sales ",F)," YTD").
            If strHeadingCurrentChar <> "" Then
                If strFormula <> "" Then
                    strFormula = "CONCATENATE(" & strFormula & ",""" & strHeadingCurrentChar.Replace("""", """""") & """)"
                Else
                    ' A line with no variables keeps its raw text unquoted, and because no "=" is
                    ' added below it is written as plain text.
                    strFormula = strHeadingCurrentChar
                End If
            End If

            ' The "=" prefix is added only when at least one variable was replaced; the cell then
            ' evaluates the built expression.
            If blnExcelFormula Then
                strFormula = "=" & strFormula
            End If

            marrReportHeadings(i) = strFormula

        Next

        ' The inserted row count includes blank lines. For example, with three heading lines,
        ' DataStartRow moving from 5 to 8 keeps later steps pointing at the rows that were pushed
        ' down.
        InsertMultipleRows(mobjSheetTarget.Rows(1), marrReportHeadings.Length)

        ' The row group coordinates, heading row, data start row and horizontal group value row
        ' all shift by the same count, which keeps them in line with the moved sheet rows.
        mobjRowGroupCoords.ShiftCoords(marrReportHeadings.Length)

        HeadingRow += marrReportHeadings.Length
        DataStartRow += marrReportHeadings.Length

        HorizontalGroupByColumnValuesRow += marrReportHeadings.Length
    End Sub


End Class
