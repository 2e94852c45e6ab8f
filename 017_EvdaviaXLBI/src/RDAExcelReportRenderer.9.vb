' Builds the renderer's row layout from the workbook. Initiliase loads the report definition, the
' master row set and the company filter values. It then walks the definition's custom group order,
' filling mobjRST with rows in that order and adding a matching top-level node to mobjRowTree for
' each one, with account detail rows fetched over the RDA bridge as child nodes. Rows that
' calculation rows depend on but the order omits are pulled into the front of the order and
' hidden. RunStep wraps each rendering step with timing, a text log in mstrSteps and an optional
' pause of Excel screen updating, while IsCalcColumn relies on the column set Initiliase creates.
Partial Public Class RDAExcelReportRenderer

    ''' <summary>
    ''' Assigns mobjCS, mobjParamSet, mobjRST and mobjRSMaster, loads mobjReportDef and appends
    ''' nodes to mobjRowTree, which must already exist before this runs.
    ''' </summary>
    Private Sub Initiliase()
        Dim prmCompany As Parameter = Nothing
        Dim mCompanyValues As New List(Of String)

        mobjCS = New ColumnSet(mobjWB, "")
        mobjParamSet = New ParameterSet(mobjWB.Application)
        ' Only the first parameter flagged as a company is used; any later company parameters are
        ' ignored.
        For Each prm As Parameter In mobjParamSet.Parameters
            If prm.IsCompany Then
                prmCompany = prm
                Exit For
            End If
        Next

        mobjReportDef.LoadFromWorkbook(mobjWB, mstrReportName)

        'Other code PROBABLY requires us to load the reportdef first (relies on hidden columns being set)
        'However, we must find the Company values from the workbook... to filter on when RDA Attribute drilldowns
        'are used
        If Not prmCompany Is Nothing Then
            If Not String.IsNullOrEmpty(prmCompany.Name) Then
                If Not mobjReportDef.Parameters Is Nothing Then
                    For Each rp As ReportParameter In mobjReportDef.Parameters
                        If Not String.IsNullOrEmpty(rp.Name) Then
                            ' Names are compared case-insensitively and only the first matching
                            ' report parameter supplies values; if that match has no values,
                            ' mCompanyValues stays empty, which later turns company filtering off.
                            If rp.Name.ToUpper = prmCompany.Name.ToUpper Then
                                If rp.Values Is Nothing Then Exit For
                                For Each strValue As String In rp.Values
                                    mCompanyValues.Add(strValue)
                                Next
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
        End If

        Me.SubtotalsAtBottom = mobjReportDef.SubtotalsAtBottom

        ' Detail rows appear only when the definition asks for them and SuppressShowDetail is off.
        Me.ShowDetail = mobjReportDef.ShowDetailRows And Not Me.SuppressShowDetail

        mobjRST = New RowSet
        mobjRSMaster = New RowSet

        ' The master row set is keyed by the first vertical group-by column, so an empty
        ' VerticalGroupByColumns makes this index fail.
        mobjRSMaster.LoadFromWorkbook(mobjWB, mobjReportDef.VerticalGroupByColumns(0).Name)
        '  If the mobjReportDef.CustomGroupOrderItems is Nothing use the order of the rows in mobjRSMaster
        If mobjReportDef.CustomGroupOrderItems Is Nothing OrElse mobjReportDef.CustomGroupOrderItems.Length = 0 Then
            ' With no custom order, every master row goes into the order with its ID used for both
            ' ID and Name, so the layout follows workbook row order.
            For Each rowBase As RowSetRowBase In mobjRSMaster.Rows
                mobjReportDef.AddCustomGroupOrderItem(New ReportGroupOrderItem With {.ID = rowBase.ID, .Name = rowBase.ID})
            Next
        End If

        Dim afterCustomGroupRows As New List(Of RowSetRowBase)

        Dim changedGroupBy As Boolean
        If mobjReportDef.CustomGroupOrderItems IsNot Nothing Then

            changedGroupBy = False
            ' Example: order [C] where calc row C uses A and B, neither of which is in the order.
            ' Pass 1 queues A and B, the order becomes [A, B, C] and changedGroupBy is False. Pass
            ' 2 finds both present, adds nothing, and the loop ends.
            Do While changedGroupBy = False
                changedGroupBy = True

                ' Where calculation rows in mobjReportDef.CustomGroupOrderItems refer to rows
                ' that are not in the group order, we add the missing rows as new entries
                ' at the start of the mobjReportDef.CustomGroupOrderItems array.
                ' These rows might refer to further rows, so we repeat the following loop
                ' until we DO NOT have to add any more rows


                'Find the rows in the grouped rowset
                Dim listRST As New List(Of RowSetDataRow)
                Dim listRSM As New List(Of RowSetCalcRow)

                ' Calc rows are gathered from the whole current order on each pass, including rows
                ' prepended by earlier passes, so references made by newly added calc rows are
                ' followed too.
                For i As Integer = 0 To mobjReportDef.CustomGroupOrderItems.Length - 1
                    For Each rowBaseX As RowSetRowBase In mobjRSMaster.Rows
                        If rowBaseX.ID = mobjReportDef.CustomGroupOrderItems(i).ID Then
                            If TypeOf rowBaseX Is RowSetDataRow Then
                                listRST.Add(CType(rowBaseX, RowSetDataRow))

                            ElseIf TypeOf rowBaseX Is RowSetCalcRow Then
                                listRSM.Add(CType(rowBaseX, RowSetCalcRow))

                            End If
                        End If
                    Next
                Next

                ' Check for any rows in calculations not included 
                Dim listAddToGroupOrder As New List(Of RowSetRowBase)
                For Each RowSR As RowSetCalcRow In listRSM
                    ' Only calculation elements that are RowSetRowBase objects are checked against
                    ' the order; other elements are ignored.
                    Dim lstObjs As List(Of Object) = mobjRSMaster.GetCalculationElements(RowSR.Calculation)
                    If Not lstObjs Is Nothing Then
                        For Each rowObj As Object In lstObjs
                            'clear changedGroupBy if at least one object was causing us to add to the GroupOrder
                            If TypeOf rowObj Is RowSetRowBase Then
                                Dim addToGroup As Boolean = False

                                For Each rgoi As ReportGroupOrderItem In mobjReportDef.CustomGroupOrderItems
                                    If rgoi.ID = (CType(rowObj, RowSetRowBase)).ID Then
                                        addToGroup = True
                                        Exit For
                                    End If
                                Next
                                ' The Exists check stops a row referenced by several calculations
                                ' from being queued twice in one pass; changedGroupBy only becomes
                                ' False when something new is queued, and that forces another
                                ' pass.
                                If addToGroup = False AndAlso Not listAddToGroupOrder.Exists(Function(addedRow) addedRow.ID = CType(rowObj, RowSetRowBase).ID) Then
                                    listAddToGroupOrder.Add(CType(rowObj, RowSetRowBase))
                                    changedGroupBy = False
                                End If
                            End If

                        Next
                    End If
                Next

                ' Collects every row pulled in across all passes; later these rows are hidden and
                ' are never expanded into account detail.
                afterCustomGroupRows.AddRange(listAddToGroupOrder)

                Dim lstReportGroupOrderItems As New List(Of ReportGroupOrderItem)

                For Each rowBase As RowSetRowBase In listAddToGroupOrder
                    lstReportGroupOrderItems.Add(New ReportGroupOrderItem With {.ID = rowBase.ID, .Name = rowBase.ID})
                Next

                ' Each pass's additions are placed before everything already in the order, so rows
                ' found in a later pass end up ahead of rows found in an earlier pass.
                For Each reportGroupOrderItm As ReportGroupOrderItem In mobjReportDef.CustomGroupOrderItems
                    lstReportGroupOrderItems.Add(reportGroupOrderItm)
                Next
                mobjReportDef.CustomGroupOrderItems = lstReportGroupOrderItems.ToArray()
            Loop

        End If

        'Sort the rows as defined by the Reportdef.CustomGroupOrderitems 
        If Not mobjReportDef.CustomGroupOrderItems Is Nothing AndAlso mobjReportDef.CustomGroupOrderItems.Length > 0 Then
            ' Order items whose ID matches no master row produce no row and no tree node.
            mobjRST.Name = mobjRSMaster.Name
            mobjRST.ID = mobjRSMaster.ID
            For Each reportGroupOrderItem As ReportGroupOrderItem In mobjReportDef.CustomGroupOrderItems
                ' A spacer adds a blank text row to both the row set and the tree, keeping the two
                ' in step.
                If (reportGroupOrderItem.Type = ReportGroupOrderItem.ReportGroupType.spacer) Then
                    mobjRST.AddRow(New RowSetTextRow(""))
                    Dim treeNode As New KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String))(New RowSetTextRow(""), Nothing)
                    mobjRowTree.Nodes.Add(New TreeNode(Of KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String)))(treeNode, Nothing, mobjRowTree))

                ElseIf (reportGroupOrderItem.Type = ReportGroupOrderItem.ReportGroupType.normal) Then

                    Dim isNewRow As Boolean = False
                    For Each lstObj As RowSetRowBase In afterCustomGroupRows
                        If lstObj.ID = reportGroupOrderItem.ID Then
                            isNewRow = True
                            Exit For
                        End If
                    Next

                    ' Every master row with a matching ID is emitted, so duplicate IDs in the
                    ' master set produce repeated rows and nodes.
                    For Each rowsetRow As RowSetRowBase In mobjRSMaster.Rows
                        If rowsetRow.ID = reportGroupOrderItem.ID Then
                            Dim treeNode As New KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String))(rowsetRow, Nothing)
                            mobjRowTree.Nodes.Add(New TreeNode(Of KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String)))(treeNode, Nothing, mobjRowTree))
                            ' SubtotalsAtBottom decides whether the parent row is added before its
                            ' detail rows or after them at the end of this block.
                            If Not Me.SubtotalsAtBottom Then
                                mobjRST.AddRow(rowsetRow)
                            End If
                            ' Rows pulled in only for calculations are hidden, and every other
                            ' matched row is explicitly set visible.
                            If (isNewRow) Then
                                rowsetRow.Hidden = True 'used for collapsing leaf/non leaf detail rows in an outline group item
                            Else
                                rowsetRow.Hidden = False
                            End If
                            If Me.ShowDetail = True AndAlso isNewRow = False AndAlso TypeOf rowsetRow Is RowSetDataRow Then

                                Dim drow As RowSetDataRow = CType(rowsetRow, RowSetDataRow)
                                Dim accts As List(Of String())
                                Dim bridge As Sage.BI.ExcelFunctions.RDAtoRDBridge.RDAIPCClient
                                ' An out-of-process invoker passes Excel's process ID to the
                                ' client. A new client is created for each expanded row.
                                If Me.OutofProcessInvoker Then
                                    bridge = New Sage.BI.ExcelFunctions.RDAtoRDBridge.RDAIPCClient(modExcel.GetExcelProcessID(mobjWB.Application))
                                Else
                                    bridge = New Sage.BI.ExcelFunctions.RDAtoRDBridge.RDAIPCClient
                                End If
                                ' Rule links look up accounts by the link alone; other link types
                                ' also pass the link type name.
                                If drow.DataLinkType = RowSetDataRow.DataLinkTypes.rule Then
                                    accts = bridge.GetAccountsForLink(drow.DataLink)
                                Else
                                    accts = bridge.GetAccountsForAttribute(drow.DataLinkTypeName, drow.DataLink)
                                End If
                                ' The bridge reports failure through its Error property instead of
                                ' throwing, so it is rethrown here to abort initialisation.
                                If Not bridge.Error Is Nothing Then
                                    Throw bridge.Error
                                End If
                                If Not accts Is Nothing AndAlso accts.Count > 0 Then
                                    Dim sCompanyID As String
                                    Dim bInCompany As Boolean = False
                                    For Each acctDetails As String() In accts
                                        ' Element 2 of each account array is the company ID.
                                        ' Example: with company values {"a"}, an account whose
                                        ' company is "A" passes because both sides are
                                        ' upper-cased; with no company values, every account
                                        ' passes.
                                        sCompanyID = acctDetails(2)
                                        If sCompanyID Is Nothing Then sCompanyID = ""
                                        bInCompany = False
                                        If mCompanyValues.Count > 0 Then
                                            'Filter on company
                                            For Each strCompany As String In mCompanyValues
                                                ' A Nothing company value is treated as an empty
                                                ' string, so it matches accounts that have no
                                                ' company ID.
                                                If strCompany Is Nothing Then strCompany = ""
                                                If sCompanyID.ToUpper = strCompany.ToUpper Then bInCompany = True : Exit For
                                            Next
                                        Else
                                            bInCompany = True
                                        End If
                                        If bInCompany = False Then Continue For
                                        ' Built from elements 1 and 0 of the account array; detail
                                        ' rows are always rule-linked and take SwitchSign from
                                        ' their parent row.
                                        Dim dataRowDetail As New RowSetDataRow(acctDetails(1), acctDetails(0), RowSetDataRow.DataLinkTypes.rule, "")
                                        dataRowDetail.SwitchSign = drow.SwitchSign
                                        Dim attributes As Object = GetAccountAttributesDictionaryFromAccountDetailsArray(acctDetails)
                                        Dim newValue As New KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String))(dataRowDetail, attributes)
                                        ' The last top-level node is the one just added for
                                        ' rowsetRow, so the detail row becomes a child of its
                                        ' parent row.
                                        mobjRowTree.Nodes(mobjRowTree.Nodes.Count - 1).Nodes.Add(New TreeNode(Of KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String)))(newValue, mobjRowTree.Nodes(mobjRowTree.Nodes.Count - 1), mobjRowTree))
                                        mobjRST.AddRow(dataRowDetail)
                                    Next

                                End If
                            End If

                            If Me.SubtotalsAtBottom Then
                                mobjRST.AddRow(rowsetRow)
                            End If

                        End If

                    Next
                Else
                    ' Any group type other than spacer or normal stops initialisation.
                    Throw New Exception("Unhandled ReportGroupOrderItem.ReportGroupType")
                End If

            Next


        End If

    End Sub

    Private Function IsCalcColumn(ByVal name As String) As Boolean
        ' Nothing or empty names are never calc columns; matching is case-insensitive against
        ' mobjCS, which Initiliase must have created.
        If String.IsNullOrEmpty(name) Then Return False
        For Each cc As CalcColumn In mobjCS.CalcColumns
            If cc.Name IsNot Nothing AndAlso cc.Name.ToUpper = name.ToUpper Then Return True
        Next
        Return False
    End Function

    Private Sub RunStep(ByVal x As ReportStep, Optional ByVal turnOffScreenUpdate As Boolean = False, Optional ByVal SkipIfNoData As Boolean = False)

        Dim sw As New Stopwatch
        ' Nothing gives False here; the value is only read when turnOffScreenUpdate is set, after
        ' the real setting has been saved into it.
        Dim appval As Boolean = Nothing
        sw.Start()
        If turnOffScreenUpdate Then
            appval = mobjWB.Application.ScreenUpdating
            mobjWB.Application.ScreenUpdating = False
        End If
        ' The step name is logged before the call. If the step throws, Finally still restores
        ' screen updating, but no elapsed time is appended, mlngTotalTicks is not increased, and
        ' the exception propagates.
        mstrSteps &= vbNewLine & x.Method.Name & " -> "
        Try
            x.Invoke()
        Finally
            If turnOffScreenUpdate Then
                mobjWB.Application.ScreenUpdating = appval
            End If
        End Try
        sw.Stop()
        ' mlngTotalTicks accumulates the time of every completed step.
        mlngTotalTicks += sw.Elapsed.Ticks
        mstrSteps &= sw.Elapsed.ToString
    End Sub

    Private Sub Recalculate()
        ' Only the target sheet is recalculated, not the whole workbook.
        mobjSheetTarget.Calculate()
    End Sub

    Private Function GetExcelVersion() As Long
        ' Swaps the dot in the version string for the separator from
        ' LanguageSpecifics.GetDecimalPoint before CLng converts it, so for example "16.0" becomes
        ' 16; CLng rounds any fractional part.
        Return CLng(mobjWB.Application.Version.ToString.Replace(".", LanguageSpecifics.GetDecimalPoint()))
    End Function

End Class
