Imports System.Reflection
Imports Evdavia.XLBI

''' <summary>
''' 017's render steps of RenderReport after its licence check and Initiliase, run on a renderer whose state the test has
''' set; shared with ZenlaLin.Tests (linked there), which renders the layouts the designer's engine saves.
''' </summary>
Friend Module RenderSteps
    ''' <summary>
    ''' Sets a private instance field of the renderer by name. An unknown name makes GetField return
    ''' Nothing, and the call then fails with a NullReferenceException.
    ''' </summary>
    Friend Sub SetField(renderer As RDAExcelReportRenderer, name As String, value As Object)
        GetType(RDAExcelReportRenderer).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(renderer, value)
    End Sub

    ''' <summary>
    ''' Each step is a private parameterless method invoked by reflection in this fixed order. Each
    ''' one works on the renderer and sheet state that the earlier steps left, so the order matters.
    ''' </summary>
    Friend Sub RunStepsAfterInitiliase(renderer As RDAExcelReportRenderer)
        For Each strStep In {"SetUpRenderColumns", "SwitchOffAutoCalculation", "SetUpReportSheet", "DetermineLanguageSpecifics", "RenderColumns",
                             "HideHiddenRows", "RenderDetailBands", "SetRowGroupCoordinates", "MapDataGroups", "StyleReport", "StyleDataColumns",
                             "StyleGroupRows", "RenderPageFieldRowIfHasPageField", "RenderColumnHeadings", "RenderColumnGroupHeadingsIfHaveHorizontalGroupBy",
                             "FancifyHeadings", "PrepareReportHeadingIfDefined", "RenderReportParameters", "RenderColumnRDAMetaData", "HideColumnRDAMetaData",
                             "FreezePanesIfNecessary", "CollapseGroupings", "SwitchOnAutoCalculation", "RenderColumnsFormulae", "RenderSubTotalRows",
                             "RenderCalculatedRowFormulae", "ClearMeasureSpacerCols", "SetReportHeadingTextHeadingIfDefined", "RemoveParameterNamedRanges",
                             "AutoFitVisibleLeftCols", "SetActiveCell", "SwitchOffGridLines", "RunCustomScriptsIfAvailable"}
            Try
                GetType(RDAExcelReportRenderer).GetMethod(strStep, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(renderer, Nothing)
            Catch ex As TargetInvocationException
                ' Reflection wraps a step's exception in TargetInvocationException. The step name
                ' is put in front of the inner message and the inner exception is kept, so a
                ' failing test names the step.
                Throw New Exception(strStep & ": " & ex.InnerException.Message, ex.InnerException)
            End Try
        Next
    End Sub
End Module
