' Builds and drives an Excel add-in ribbon: it localizes every label, shows or hides button groups
' according to whether a report workbook is loaded and which mode is active (IsRDAMode, IsX3Mode,
' IsX3Connected), and routes clicks to shared helpers. X3 buttons each build a fresh
' X3AddInIPCClient on Globals.ThisAddIn.clientPipe from PipeName and make one call over it.
' LoadExcelIntegrationLibraries scans the add-in's base directory for DLLs paired with
' .excelconfig files, creates one integrator per DLL, subscribes to its events and stores it in
' Globals.ThisAddIn.ExcelBridges. Integrator events are queued onto Globals.ThisAddIn.Dispatcher
' with BeginInvoke, so the same helpers the ribbon buttons use run on the dispatcher's thread;
' only GetLayouts waits for its result.
Partial Public Class EvdaviaRibbon

    ''' <summary>
    ''' Backing flag for Loaded; no method in this class reads or writes it except through the
    ''' property, so its value is whatever callers assign.
    ''' </summary>
    Private gBlnLoaded As Boolean
    ''' <summary>
    ''' Backing flag for DistLoaded, set and read only through the property.
    ''' </summary>
    Private gBlnDistLoaded As Boolean
    ''' <summary>
    ''' Backing flag for X3RibbonLoaded; assigning it changes no controls, unlike
    ''' ToggleX3ConnectedMode.
    ''' </summary>
    Private gX3RibbonLoaded As Boolean


    Public Property Loaded() As Boolean
        Get
            Return gBlnLoaded
        End Get
        Set(ByVal value As Boolean)
            gBlnLoaded = value
        End Set
    End Property

    Public Property DistLoaded() As Boolean
        Get
            Return gBlnDistLoaded
        End Get
        Set(ByVal value As Boolean)
            gBlnDistLoaded = value
        End Set
    End Property

    Public Property X3RibbonLoaded() As Boolean
        Get
            Return gX3RibbonLoaded
        End Get
        Set(ByVal value As Boolean)
            gX3RibbonLoaded = value
        End Set
    End Property

    ''' <summary>
    ''' Pass True when no report is loaded: the mode-specific buttons and the Generate and Edit
    ''' menus are hidden and the not-loaded label is shown; False does the reverse. Example: RDA
    ''' mode with switch False shows New Layout, Manage Layouts and Show Task Pane, while the
    ''' classic buttons stay hidden. The label text is reloaded on every call, and the icon set is
    ''' chosen again from IsRDAMode each time.
    ''' </summary>
    Public Sub ToggleNoDocumentLoaded(ByVal switch As Boolean)
        'BI Reports tab
        labNotLoaded.Label = GetResValue("NO_BI_REPORT_LOADED", "No BI Report Loaded")
        ' Every button from both sets is hidden first, so a mode that changed since the last call
        ' cannot leave the other set's buttons showing.
        Me.btnNewLayout.Visible = False
        Me.btnManageLayouts.Visible = False
        Me.btnShowTaskPane.Visible = False
        Me.btnLaunchWizard.Visible = False
        Me.sepOne.Visible = False
        Me.btnDataSetup.Visible = False
        Me.btnChangeMonth.Visible = False
        Me.btnMappingTool.Visible = False
        Me.btnReportingTrees.Visible = False
        Me.btnWhatIf.Visible = False
        Me.sepTwo.Visible = False

        'show appropriate BI Tools Ribbons
        If IsRDAMode() Then
            ' RDA mode shows only these three buttons; the classic set stays hidden from the reset
            ' above.
            Me.btnNewLayout.Visible = Not switch
            Me.btnManageLayouts.Visible = Not switch
            Me.btnShowTaskPane.Visible = Not switch
        Else 'in EoM mode, we use the classic UI, so we activate the classic Ribbon buttons
            ' Non-RDA mode shows the classic set, including both separators, and leaves the three
            ' RDA buttons hidden.
            Me.btnLaunchWizard.Visible = Not switch
            Me.sepOne.Visible = Not switch
            Me.btnDataSetup.Visible = Not switch
            Me.btnChangeMonth.Visible = Not switch
            Me.btnMappingTool.Visible = Not switch
            Me.btnReportingTrees.Visible = Not switch
            Me.btnWhatIf.Visible = Not switch
            Me.sepTwo.Visible = Not switch
        End If

        ' The Generate and Edit menus follow switch in both modes, for both Enabled and Visible.
        Me.menuGenerate.Enabled = Not switch
        Me.menuGenerate.Visible = Not switch

        Me.menuEdit.Enabled = Not switch
        Me.menuEdit.Visible = Not switch

        ' The label is the exact opposite of the buttons: visible only when switch is True.
        Me.labNotLoaded.Visible = switch

        'change icons to appropriate set
        SwitchOldNewIcons(IsRDAMode())

        'X3
        If Globals.ThisAddIn.IsX3Mode Then
            ' X3 mode overrides the result above. The not-loaded label is always hidden. The
            ' Financial Report menu follows switch only in RDA mode and is hidden otherwise.
            Me.grpWizard.Visible = Not switch
            labNotLoaded.Visible = False
            If IsRDAMode() Then
                Me.menuFinancialReport.Visible = Not switch
            Else
                Me.menuFinancialReport.Visible = False
            End If

            ' This check must stay last because it overwrites the assignments above. Example: X3
            ' mode, not RDA, connected, switch True ends with grpWizard and menuFinancialReport
            ' both visible.
            If Globals.ThisAddIn.IsX3Connected Then
                Me.menuFinancialReport.Visible = True
                Me.grpWizard.Visible = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' True assigns the new image set to six controls. False assigns the old set to twelve
    ''' controls: the same six plus the six classic buttons. The classic buttons are only updated in
    ''' the False branch, which is the branch ToggleNoDocumentLoaded uses when those buttons can be
    ''' shown.
    ''' </summary>
    Private Sub SwitchOldNewIcons(ByVal ShowNewIcons As Boolean)
        If ShowNewIcons Then
            'new SI icon set
            menuGenerate.Image = My.Resources.quick_generate
            menuEdit.Image = My.Resources.edit
            btnSendNow.Image = My.Resources.send_now
            btnSetupDistribution.Image = My.Resources.select_instructions
            btnPublishing.Image = My.Resources.manage_instructions
            btnDistSettings.Image = My.Resources.distribution_settings
        Else
            'old EoM icon set 
            btnLaunchWizard.Image = My.Resources.LaunchLogo
            btnDataSetup.Image = My.Resources.refresh_data
            btnChangeMonth.Image = My.Resources.change_month
            btnWhatIf.Image = My.Resources.what_if
            btnMappingTool.Image = My.Resources.mappingTool
            btnReportingTrees.Image = My.Resources.repTreeFull
            menuGenerate.Image = My.Resources.quickgenerate
            menuEdit.Image = My.Resources.quickedit
            btnSendNow.Image = My.Resources.distribution
            btnSetupDistribution.Image = My.Resources.linkSheet
            btnPublishing.Image = My.Resources.directives
            btnDistSettings.Image = My.Resources._32_settingsArrow
        End If

    End Sub

    ''' <summary>
    ''' Distribution tab counterpart of ToggleNoDocumentLoaded. The four distribution buttons follow
    ''' Not switch and the label follows switch. No mode is checked here.
    ''' </summary>
    Public Sub ToggleNoDistDocumentLoaded(ByVal switch As Boolean)
        'Distribution tab
        labDistNotLoaded.Label = GetResValue("NO_BI_REPORT_LOADED_WITH_BLANKS", "  No BI Report Loaded  ")
        Me.btnSendNow.Visible = Not switch
        Me.btnSetupDistribution.Visible = Not switch
        Me.btnPublishing.Visible = Not switch
        Me.btnDistSettings.Visible = Not switch
        Me.labDistNotLoaded.Visible = switch
    End Sub
    
    ''' <summary>
    ''' The Connect button is forced visible whatever switch is. The server-settings button, the
    ''' data, document and options groups, the Financial Report menu and grpWizard all follow
    ''' switch.
    ''' </summary>
    Public Sub ToggleX3ConnectedMode(ByVal switch As Boolean)
        Me.btnConnect.Visible = True
        Me.btnServerSettings.Visible = switch
        grpData.Visible = switch
        grpDocument.Visible = switch
        grpOptions.Visible = switch
        ' Stores the state on the add-in, where ToggleNoDocumentLoaded reads it to force the
        ' Financial Report menu and grpWizard visible while connected.
        Globals.ThisAddIn.IsX3Connected = switch

        Me.menuFinancialReport.Visible = switch
        grpWizard.Visible = switch
    End Sub

    ''' <summary>
    ''' Hides the X3 group, its three sub-groups and the Financial Report menu. grpWizard and
    ''' btnConnect keep their current visibility.
    ''' </summary>
    Public Sub HideX3Buttons()
        grpSageERPX3.Visible = False
        grpData.Visible = False
        grpDocument.Visible = False
        grpOptions.Visible = False
        Me.menuFinancialReport.Visible = False
    End Sub

    Public Sub EnableDisableSaveToX3(ByVal blnEnable As Boolean)
        btnSaveToX3.Enabled = blnEnable
    End Sub

#Region "BI Report Ribbon Items"

    ''' <summary>
    ''' Ribbon entry to the report wizard. Any exception from LaunchWizard is reported through
    ''' AppErrorHandler2 with a localized title.
    ''' </summary>
    Private Sub btnLaunchWizard_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnLaunchWizard.Click
        Try

            ' Both flags are cleared before the launch so that a value left by another entry path
            ' does not carry into this one.
            IsEvoMode = False
            IsPartnerMode = False


            LaunchWizard()

        Catch ex As Exception
            AppErrorHandler2(ex, GetResValue("ERROR_OCCURRED_BTN_LAUNCH_WIZARD", "Error Occurred"))
        Finally

        End Try
    End Sub

    Private Sub btnDataSetup_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnDataSetup.Click
        Try
            RefreshData()
        Catch ex As Exception
            AppErrorHandler2(ex, GetResValue("REFRESH_DATA_ERROR", "Refresh Data"))
        Finally

        End Try
    End Sub

    Private Sub btnWhatIf_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnWhatIf.Click
        Try
            ShowTaskPaneWhatIf(500, 264, False)
        Catch ex As Exception
            AppErrorHandler2(ex, GetResValue("ERROR_OCCURRED_BTNWHATIF_CLICK", "Error Occurred"))
        Finally

        End Try
    End Sub

    Private Sub btnChangeMonth_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnChangeMonth.Click
        Try
            ShowChangeMonth()
        Catch ex As Exception
            AppErrorHandler2(ex, GetResValue("ERROR_OCCURRED_BTNCHANGEMONTH_CLICK", "Error Occurred"))
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Forces a full collection and waits for pending finalizers, so objects that are no longer
    ''' referenced, and their finalizers, are processed before the click returns.
    ''' </summary>
    Private Sub btnClean_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnClean.Click
        Try
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.WaitForFullGCComplete()
        Catch ex As Exception
            AppErrorHandler2(ex, GetResValue("ERROR_OCCURRED_BTNCLEAN_CLICK", "Error Occurred"))
        Finally

        End Try
    End Sub

    Private Sub btnMappingTool_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnMappingTool.Click
        ' Starts as Nothing so that the Finally block can clear it whether or not acquisition
        ' succeeded.
        Dim appExcel As Object = Nothing
        Try
            ' A failure to get Excel is shown in a critical message box here. Execution then
            ' continues to ShowMapper, and anything raised from that point is absorbed by the
            ' outer Catch without a second dialog.
            Try
                appExcel = GetExcelApplication("")
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, GetResValue("ERROR_ACQUIRING_EXCEL", "Error Acquiring Excel"))
            End Try
            Globals.ThisAddIn.ShowMapper(appExcel.ActiveWorkbook)
        Catch ex As Exception
        Finally
            ' Drops the reference and forces a collection so the runtime wrapper around the Excel
            ' object can be finalized before the handler returns.
            appExcel = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.WaitForFullGCComplete()
        End Try
    End Sub

    ''' <summary>
    ''' Opens the reporting-trees form modally, but only when AssertNoOtherReportingTreeWindowsOpen
    ''' returns True.
    ''' </summary>
    Private Sub btnReportingTrees_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnReportingTrees.Click
        Dim objFrmManageReportingTrees As frmManageReportingTrees = Nothing
        Try
            If AssertNoOtherReportingTreeWindowsOpen() Then
                objFrmManageReportingTrees = New frmManageReportingTrees
                objFrmManageReportingTrees.ShowDialog()
            End If
        Catch ex As Exception
            AppErrorHandler2(ex, GetResValue("ERROR_OCCURRED_BTNREPORTINGTREES_CLICK", "Error Occurred"))
        Finally
            ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
            ' The Nothing check covers the case where the gate refused and no form was created.
            If Not objFrmManageReportingTrees Is Nothing Then
                objFrmManageReportingTrees.Dispose()
                objFrmManageReportingTrees = Nothing
            End If
        End Try
    End Sub

#End Region

#Region "Sage ERP X3 Ribbon Items"

    ''' <summary>
    ''' Each X3 handler follows one pattern: build a new X3AddInIPCClient for PipeName, store it on
    ''' the add-in, make one call. Any exception, including a failed connection, is discarded
    ''' without a message.
    ''' </summary>
    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnConnect.Click
        Try
            ' The new client replaces whatever client was held before, so other add-in code that
            ' reads clientPipe sees the one created by the latest click.
            Globals.ThisAddIn.clientPipe = New ZenlaLintoSyracuseBridge.X3AddInIPCClient(Globals.ThisAddIn.PipeName)

            Globals.ThisAddIn.clientPipe.Connect()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnServerSettings_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnServerSettings.Click
        Try
            Globals.ThisAddIn.clientPipe = New ZenlaLintoSyracuseBridge.X3AddInIPCClient(Globals.ThisAddIn.PipeName)

            Globals.ThisAddIn.clientPipe.ServerSettings()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnSettings_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnSettings.Click
        Try
            Globals.ThisAddIn.clientPipe = New ZenlaLintoSyracuseBridge.X3AddInIPCClient(Globals.ThisAddIn.PipeName)

            Globals.ThisAddIn.clientPipe.Settings()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnRefreshAll_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnRefreshAll.Click
        Try
            Globals.ThisAddIn.clientPipe = New ZenlaLintoSyracuseBridge.X3AddInIPCClient(Globals.ThisAddIn.PipeName)

            Globals.ThisAddIn.clientPipe.RefreshAll()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnSaveToX3_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnSaveToX3.Click
        Try
            Globals.ThisAddIn.clientPipe = New ZenlaLintoSyracuseBridge.X3AddInIPCClient(Globals.ThisAddIn.PipeName)

            Globals.ThisAddIn.clientPipe.SaveToX3()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub chkShowActionPanel_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles chkShowActionPanel.Click
        Try
            Globals.ThisAddIn.clientPipe = New ZenlaLintoSyracuseBridge.X3AddInIPCClient(Globals.ThisAddIn.PipeName)

            ' Sends the checkbox's state after the click, so True means the box was just ticked.
            Globals.ThisAddIn.clientPipe.ToggleShowActionPanel(chkShowActionPanel.Checked)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub dropDownInsert_SelectionChanged(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles dropDownInsert.SelectionChanged
        Try
            Globals.ThisAddIn.clientPipe = New ZenlaLintoSyracuseBridge.X3AddInIPCClient(Globals.ThisAddIn.PipeName)

            ' SelectedItemIndex is the zero-based position of the chosen entry in the list that
            ' LoadOnTableGrowMenu filled in LoadFields. That fill order is what the receiver gets.
            Globals.ThisAddIn.clientPipe.OnTableGrow(dropDownInsert.SelectedItemIndex)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub dropDownDelete_SelectionChanged(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles dropDownDelete.SelectionChanged
        Try
            Globals.ThisAddIn.clientPipe = New ZenlaLintoSyracuseBridge.X3AddInIPCClient(Globals.ThisAddIn.PipeName)

            ' Same as the insert dropdown, using the order from LoadOnTableShrinkMenu.
            Globals.ThisAddIn.clientPipe.OnTableShrink(dropDownDelete.SelectedItemIndex)
        Catch ex As Exception

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' In developer mode the user is warned first, but the workflow flag is still set afterwards.
    ''' </summary>
    Private Sub btnNewReport_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnNewReport.Click
        Try
            If Globals.ThisAddIn.IsDevMode Then
                AppInfoMessage(GetResValue("ZENLALIN_RIBBON_NEWRERORTINDEVMODE",
                                           "You are running in Developer Mode, please note that the standard application workflow may not function correctly in this mode."),
                               GetResValue("ZENLALIN_RIBBON_NEWRERORTINDEVMODE_TITLE",
                                           "Developer Mode"))
            End If
            ' Records the new-report choice on the add-in; btnExistingReport_Click sets the same
            ' flag back to False.
            Globals.ThisAddIn.NewReportWorkflow = True
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the flag set by btnNewReport_Click.
    ''' </summary>
    Private Sub btnExistingReport_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnExistingReport.Click
        Try
            Globals.ThisAddIn.NewReportWorkflow = False
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This button and the three that follow call the same helpers as the integrator's NewLayout,
    ''' ManageLayouts and ShowTaskPane events, so a click and a bridge event do the same work.
    ''' </summary>
    Private Sub btnNewLayout_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnNewLayout.Click
        LaunchWizard()
    End Sub

    Private Sub btnManageLayouts_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnManageLayouts.Click
        LaunchWizardForLoad()
    End Sub

    Private Sub btnShowTaskPane_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnShowTaskPane.Click
        ShowTaskPane()
    End Sub

    ''' <summary>
    ''' Starts RDAIPCClient.ShowTaskPane on a new thread, then checks objRDA.Error after a fixed
    ''' pause. A timeout is replaced with the error from GetRDABridgeTimeOutError; any other error
    ''' is rethrown as is. Both end up in AppErrorHandler2.
    ''' </summary>
    Private Sub ShowTaskPane()
        Try
            Dim objRDA As New Sage.BI.ExcelFunctions.RDAtoRDBridge.RDAIPCClient()
            Dim thestartThread As System.Threading.ThreadStart
            Dim theThread As System.Threading.Thread
            ' The thread is left as a foreground thread, unlike the one in TriggerDataLoad, so it
            ' is not ended automatically when the process shuts down.
            thestartThread = AddressOf objRDA.ShowTaskPane
            theThread = New System.Threading.Thread(thestartThread)
            theThread.Start()
            ' Only errors recorded within this 1200 ms window are seen. Example: a failure at 300
            ' ms is reported; one at 2000 ms is not.
            System.Threading.Thread.Sleep(1200)
            ' TypeOf on the stored exception decides which error to raise; the inner call's
            ' exception is never caught directly on this thread.
            If objRDA.Error IsNot Nothing Then
                If TypeOf (objRDA.Error) Is TimeoutException Then
                    Throw GetRDABridgeTimeOutError()
                Else
                    Throw objRDA.Error
                End If
            End If
        Catch ex As Exception
            AppErrorHandler2(ex, GetResValue("ERROR_OCCURRED_BTNSHOWTASKPANE_CLICK", "Error Occurred"))
        End Try
    End Sub

    Private Sub btnSageIntelligenceSettings_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnSageIntelligenceSettings.Click
        Try
            Globals.ThisAddIn.clientPipe = New ZenlaLintoSyracuseBridge.X3AddInIPCClient(Globals.ThisAddIn.PipeName)

            Globals.ThisAddIn.clientPipe.SageIntelligenceSettings()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnPublishing_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnPublishing.Click
        RunManageInstructions()
    End Sub

    ''' <summary>
    ''' Shared by the Manage Instructions button and the integrator's ManageInstructions event. It
    ''' uses the same gate, modal display and dispose-in-Finally pattern as the reporting-trees
    ''' form.
    ''' </summary>
    Private Sub RunManageInstructions()
        Dim objFrmManageDistributionDirectives As frmManageDistributionDirectives = Nothing

        Try
            ' When another distribution window is open, nothing is shown and
            ' objFrmManageDistributionDirectives stays Nothing for the Finally block.
            If AssertNoOtherDistributionWindowsOpen() Then
                objFrmManageDistributionDirectives = New frmManageDistributionDirectives
                objFrmManageDistributionDirectives.ShowDialog()
            End If
        Catch ex As Exception
            AppErrorHandler2(ex, GetResValue("ERROR_OCCURRED_BTNPUBLISHING_CLICK", "Error Occurred"))
        Finally
            If Not objFrmManageDistributionDirectives Is Nothing Then
                objFrmManageDistributionDirectives.Dispose()
                objFrmManageDistributionDirectives = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Any exception from DistributeReports or from the error dialog reaches this Catch. The bridge
    ''' path through RunSendNow has no such handler around it.
    ''' </summary>
    Private Sub btnSendNow_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnSendNow.Click
        Try
            RunSendNow()
        Catch ex As Exception
            AppErrorHandler2(ex, GetResValue("ERROR_OCCURRED_BTNSENDNOW_CLICK", "Error Occurred"))
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' DistributeReports does the sending. Its results are then read back from three AppDomain data
    ''' slots, which act as the channel between that call and this dialog.
    ''' </summary>
    Private Sub RunSendNow()
        DistributeReports()

        ' Kept as Object because GetData returns Object. If the slot was never set, GetData
        ' returns Nothing and CBool(Nothing) is False, so no dialog appears.
        Dim blnPublishingErrorsOccurred As Object = AppDomain.CurrentDomain.GetData("PublishingErrorsOccurred")
        Dim strPublishingErrors As String = CStr(AppDomain.CurrentDomain.GetData("PublishingErrors"))
        Dim strPublishingErrorsDetailed As String = CStr(AppDomain.CurrentDomain.GetData("PublishingErrorsDetailed"))

        ' The dialog appears only when the slot holds a value that converts to True; a send with
        ' no errors returns silently.
        If CBool(blnPublishingErrorsOccurred) Then
            Dim objfrmScrollableMsgBox As frmScrollableMsgBox
            ' The summary text in strPublishingErrors is passed as the dialog body, with localized
            ' title, button captions and heading.
            objfrmScrollableMsgBox = New frmScrollableMsgBox(GetResValue("SEND_COMPLETE", "Send Complete"), strPublishingErrors, GetResValue("ZENLALIN_RIBBON_SENDNOWCOMPLETE_OK", "OK"), GetResValue("ZENLALIN_RIBBON_SENDNOWCOMPLETE_CANCEL", "Cancel"), GetResValue("SEND_COMPLETED_AND_FOLLOWING_ERRORS", "The send completed and the following errors occurred during sending"), "", True)
            objfrmScrollableMsgBox.ShowDialog()
            ' Disposed explicitly because forms shown with ShowDialog are not disposed on close.
            objfrmScrollableMsgBox.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Drill-down via a COM component created by its ProgID and called late-bound, so the method
    ''' names are only resolved at run time. Errors, including failure to create the object, go to
    ''' AppErrorHandler2.
    ''' </summary>
    Private Sub btnDrillDown_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnDrillDown.Click
        Try
            'Get current language
            Dim CurrentLanguage As String = GetLanguageCodeFromExcel()

            Dim objReportTools As Object
            ' The empty server name requests a local instance.
            objReportTools = CreateObject("PLDRILLWrapper.Connect", "")

            If Not objReportTools Is Nothing Then
                ' Init_Class must run before ReportTools_Drill and receives the language code read
                ' from Excel.
                objReportTools.Init_Class(CurrentLanguage)
                objReportTools.ReportTools_Drill(Globals.ThisAddIn.Application.ActiveWorkbook)
            End If

        Catch ex As Exception
            AppErrorHandler2(ex, GetResValue("ERROR_OCCURRED_BTNDRILLDOWN_CLICK", "Error Occurred"))
        Finally

        End Try
    End Sub

    Private Sub btnSetupDistribution_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnSetupDistribution.Click
        Try
            RunSetupDistribution()
        Catch ex As Exception
            AppErrorHandler2(ex, GetResValue("ERROR_OCCURRED_BTNSETUPDISTRIBUTION_CLICK", "Error Occurred"))
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the Select Instructions button and the integrator's SelectInstructions event. When
    ''' HasDistributionInstructions is False, the user is pointed to Manage Instructions instead of
    ''' seeing an empty setup form.
    ''' </summary>
    Private Sub RunSetupDistribution()
        If HasDistributionInstructions() Then
            ShowSetupDistribution()
        Else
            AppInfoMessage(GetResValue("NO_DISTRIBUTION_INSTRUCTIONS", "No Distribution Instructions available. Please create Distribution Instruction(s) using Manage Instructions."),
                           GetResValue("SELECT_DISTRIBUTION_INSTRUCTIONS_EVDAVIARIBBON_BTNSETUPDISTRIBUTION_CLICK", "Select Distribution Instruction(s)"))
        End If
    End Sub

    ''' <summary>
    ''' ShowSettingsDistribution is also the target of the integrator's DistributionSettings event.
    ''' </summary>
    Private Sub btnDistSettings_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnDistSettings.Click
        Try
            ShowSettingsDistribution()
        Catch ex As Exception
            AppErrorHandler2(ex, GetResValue("ERROR_OCCURRED_BTNDISTSETTINGS_CLICK", "Error Occurred"))
        End Try
    End Sub

    ''' <summary>
    ''' Sets only the labels of the drill-down and tools controls through GetResValueLocal.
    ''' LoadFields sets their screen tips but not these labels.
    ''' </summary>
    Public Sub LoadToolsFields()
        'Contextmenu
        btnDrillDown.Label = GetResValueLocal("RIBBONDESIGNER_DRILL_DOWN", "Drill Down")
        menuReportTools.Label = GetResValueLocal("RIBBONDESIGNER_MORE_TOOLS", "More")
        grpReportTools.Label = GetResValueLocal("RIBBONDESIGNER_TOOLS", "Tools")
    End Sub

    ''' <summary>
    ''' Applies localized text to every ribbon control. Each GetResValue call pairs a resource key
    ''' with English text. It also fills the two table dropdowns, whose item order defines the
    ''' indexes sent over the pipe.
    ''' </summary>
    Public Sub LoadFields()

        'Change Ribbon Fields for BI Tools
        Me.Tab1.Label = GetResValue("RIBBONDESIGNER_BI_TOOLS", "BI Tools")
        Me.grpDistribution.Label = GetResValue("RIBBONDESIGNER_DISTRIBUTION", "Distribution")
        btnSendNow.Label = GetResValue("RIBBONDESIGNER_SEND_NOW", "   Send        Now     ")
        btnSendNow.ScreenTip = GetResValue("RIBBONDESIGNER_SEND_NOW_TIP", "Send Now")
        btnSendNow.SuperTip = GetResValue("RIBBONDESIGNER_DISTRIBUTES_ANY_WORKSHEETS", "Distributes any worksheets in the current workbook that have been selected for distribution.")
        btnPublishing.Label = GetResValue("RIBBONDESIGNER_MANAGE_INSTRUCTIONS", "Manage Instructions")
        btnPublishing.ScreenTip = GetResValue("RIBBONDESIGNER_MANAGE_DISTRIBUTION_INSTRUCTIONS", "Manage Distribution Instructions")
        btnPublishing.SuperTip = GetResValue("RIBBONDESIGNER_CREATE_NEW_AND_MANAGE_EXISTING_DISTRIBUTION_INSTRUCTIONS", "Create new and manage existing Distribution Instructions.")
        btnSetupDistribution.Label = GetResValue("RIBBONDESIGNER_SELECT_INSTRUCTIONS", "Select Instructions")
        btnSetupDistribution.ScreenTip = GetResValue("RIBBONDESIGNER_SELECT_DISTRIBUTION_INSTRUCTIONS", "Select Distribution Instructions")
        btnSetupDistribution.SuperTip = GetResValue("RIBBONDESIGNER_SELECT_WHICH_DISTRIBUTION_INSTRUCTIONS", "Select which Distribution Instruction(s) must be used and specify which worksheets within the current workbook must be sent via each Distribution Instruction.")
        btnDistSettings.Label = GetResValue("RIBBONDESIGNER_DISTRIBUTION_SETTINGS", "Distribution Settings")
        btnDistSettings.ScreenTip = GetResValue("RIBBONDESIGNER_DISTRIBUTION_SETTINGS_TIP", "Distribution Settings")
        btnDistSettings.SuperTip = GetResValue("RIBBONDESIGNER_CONFIGURE_SETTINGS", "Configure settings for email distribution.")

        'Set Labels
        labDistNotLoaded.Label = GetResValue("RIBBONDESIGNER_NO_BI_REPORT_LOADED1", "  No BI Report Loaded  ")
        'BI Reports
        grpWizard.Label = GetResValue("SKIN_RIBBON_GROUP_HEADING_TEXT", "BI Reports")
        btnLaunchWizard.Label = GetResValue("RIBBONDESIGNER_LAUNCH", "Launch")
        btnLaunchWizard.ScreenTip = GetResValue("RIBBONDESIGNER_LAUNCH_REPORT_GENERATOR", "Launch Report Generator")
        btnLaunchWizard.SuperTip = GetResValue("RIBBONDESIGNER_LAUNCH_REPORT_DESIGNER", "Launch the Report Designer to create new report layouts or edit, copy and delete existing report layouts.")
        btnDataSetup.Label = GetResValue("RIBBONDESIGNER_REFRESH_DATA", "Refresh Data")
        btnDataSetup.ScreenTip = GetResValue("RIBBONDESIGNER_REFRESH_DATA_TIP", "Refresh Data")
        btnDataSetup.SuperTip = GetResValue("RIBBONDESIGNER_REFRESH_REPORT_DATA", "Refresh report data from data source.")
        btnChangeMonth.Label = GetResValue("RIBBONDESIGNER_CHANGE_MONTH", "Change Month")
        btnChangeMonth.ScreenTip = GetResValue("RIBBONDESIGNER_CHANGE_MONTH_TIP", "Change Month")
        labNotLoaded.Label = GetResValue("RIBBONDESIGNER_NO_BI_REPORT_LOADED2", "No BI Report Loaded")
        btnWhatIf.Label = GetResValue("RIBBONDESIGNER_WHAT_IF_ANALYZER", "What If Analyzer")
        btnWhatIf.ScreenTip = GetResValue("RIBBONDESIGNER_WHAT_IF_ANALYZER_TIP", "What If Analyzer")
        btnWhatIf.SuperTip = GetResValue("RIBBONDESIGNER_DYNAMICALLY_CHANGE_FIGURES", "Dynamically change figures in your generated layouts and thus assist you when forecasting/ budgeting or creating projections.")
        btnMappingTool.Label = GetResValue("RIBBONDESIGNER_MAPPING_TOOL", "Mapping Tool")
        btnMappingTool.ScreenTip = GetResValue("RIBBONDESIGNER_MAPPING_TOOL_TIP", "Mapping Tool")
        btnMappingTool.SuperTip = GetResValue("RIBBONDESIGNER_MAP_SOURCE_SYSTEM_CATEGORIES", "Map source system categories to reporting groups.")
        btnReportingTrees.Label = GetResValue("RIBBONDESIGNER_REPORTING_TREES", "Reporting Trees")
        btnReportingTrees.ScreenTip = GetResValue("RIBBONDESIGNER_REPORTING_TREES_TIP", "Reporting Trees")
        btnReportingTrees.SuperTip = GetResValue("RIBBONDESIGNER_CREATE_NEW_AND_MANAGE_EXISTING_REPORTING_TREES", "Create new and manage existing Reporting Trees for organizational reporting.")
        menuGenerate.Label = GetResValue("RIBBONDESIGNER_QUICK_GENERATE", "Quick Generate")
        menuGenerate.ScreenTip = GetResValue("RIBBONDESIGNER_GENERATE_A_SAVED_LAYOUT", "Generate a Saved Layout")
        menuGenerate.SuperTip = GetResValue("RIBBONDESIGNER_IMMEDIATELY_GENERATE_EXISTING_REPORT", "Immediately generate an existing report layout.")
        ' vbCrLf in the English text splits the Quick Edit label across two lines.
        menuEdit.Label = GetResValue("RIBBONDESIGNER_QUICK_EDIT", "Quick" & vbCrLf & "    Edit   ")
        menuEdit.ScreenTip = GetResValue("RIBBONDESIGNER_EDIT_A_SAVED_LAYOUT", "Edit a Saved Layout")
        menuEdit.SuperTip = GetResValue("RIBBONDESIGNER_EDIT_AN_EXISTING_REPORT_LAYOUT", "Edit an existing report layout.")
        btnClean.Label = GetResValue("RIBBONDESIGNER_CLEAN", "Clean")
        btnDrillDown.ScreenTip = GetResValue("ZENLALIN_THISADDIN_ADDDRILLDOWNMENUITEMTOCONTEXTMENU_DRILL_DOWN_SCREENTIP", "Drill Down")
        menuReportTools.ScreenTip = GetResValue("ZENLALIN_THISADDIN_MORETOOLSMENUITEMTOCONTEXTMENU_DRILL_DOWN_SCREENTIP", "More")
        menuReportTools.SuperTip = GetResValue("ZENLALIN_THISADDIN_MORETOOLSMENUITEMTOCONTEXTMENU_DRILL_DOWN_SUPERTIP", "More Tools")

        'SageERPX3 tab
        grpSageERPX3.Label = GetResValue("RIBBONDESIGNER_GROUP_SAGEERPX3", "Sage ERP X3")
        grpData.Label = GetResValue("RIBBONDESIGNER_GROUP_DATA", "Data")
        grpDocument.Label = GetResValue("RIBBONDESIGNER_GROUP_DOCUMENT", "Document")
        grpOptions.Label = GetResValue("RIBBONDESIGNER_GROUP_OPTIONS", "Options")
        btnConnect.Label = GetResValueLocal("RIBBONDESIGNER_BUTTON_CONNECT", "Connect")
        btnConnect.ScreenTip = GetResValueLocal("RIBBONDESIGNER_BUTTON_CONNECT_SCREENTIP", "Connect")
        btnServerSettings.Label = GetResValue("RIBBONDESIGNER_BUTTON_SERVERSETTINGS", "Server Settings")
        btnServerSettings.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_SERVERSETTINGS_SCREENTIP", "Server Settings")
        btnSettings.Label = GetResValue("RIBBONDESIGNER_BUTTON_SETTINGS", "Settings")
        btnSettings.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_SETTINGS_SCREENTIP", "Settings")
        btnRefreshAll.Label = GetResValue("RIBBONDESIGNER_BUTTON_REFRESHALL", "Refresh All")
        btnRefreshAll.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_REFRESHALL_SCREENTIP", "Refresh All")
        btnSaveToX3.Label = GetResValue("RIBBONDESIGNER_BUTTON_SAVETOX3", "Save to X3")
        btnSaveToX3.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_SAVETOX3_SCREENTIP", "Save to X3")
        chkShowActionPanel.Label = GetResValue("RIBBONDESIGNER_BUTTON_SHOWACTIONPANEL", "Show Action Panel")
        chkShowActionPanel.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_SHOWACTIONPANEL_SCREENTIP", "Show Action Panel")
        dropDownInsert.Label = GetResValue("RIBBONDESIGNER_FIELD_ONTABLEGROW", "On table grow")
        ' The dropdown must be filled before a selection can fire dropDownInsert_SelectionChanged.
        ' Without this call there is no index to send.
        LoadOnTableGrowMenu(dropDownInsert)
        dropDownDelete.Label = GetResValue("RIBBONDESIGNER_FIELD_ONTABLESHRINK", "On table shrink")
        ' Fills the shrink dropdown whose SelectedItemIndex dropDownDelete_SelectionChanged
        ' forwards.
        LoadOnTableShrinkMenu(dropDownDelete)
        ' The label and the screen tip on the next line use the same resource key, so both always
        ' show the same text.
        menuFinancialReport.Label = GetResValue("RIBBONDESIGNER_MENU_FINANCIALREPORT", "Financial Report")
        menuFinancialReport.ScreenTip = GetResValue("RIBBONDESIGNER_MENU_FINANCIALREPORT", "Financial Report")
        btnNewLayout.Label = GetResValue("RIBBONDESIGNER_BUTTON_NEWLAYOUT", "New Layout")
        btnNewLayout.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_NEWLAYOUT_SCREENTIP", "New Layout")
        btnExistingReport.Label = GetResValue("RIBBONDESIGNER_MENU_FINANCIALREPORT_EXISTINGREPORT", "Existing Report")
        btnExistingReport.ScreenTip = GetResValue("RIBBONDESIGNER_MENU_FINANCIALREPORT_EXISTINGREPORT_SCREENTIP", "Existing Report")
        btnNewReport.Label = GetResValue("RIBBONDESIGNER_MENU_FINANCIALREPORT_NEWREPORT", "New Report")
        btnNewReport.ScreenTip = GetResValue("RIBBONDESIGNER_MENU_FINANCIALREPORT_NEWREPORT_SCREENTIP", "New Report")
        btnManageLayouts.Label = GetResValue("RIBBONDESIGNER_BUTTON_MANAGELAYOUTS", "Manage Layouts")
        btnManageLayouts.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_MANAGELAYOUTS_SCREENTIP", "Manage Layouts")
        btnShowTaskPane.Label = GetResValue("RIBBONDESIGNER_BUTTON_SHOWTASKPANE", "Show Task Pane")
        btnShowTaskPane.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_SHOWTASKPANE_SCREENTIP", "Show Task Pane")

    End Sub

#Region "Load DLL's"

    ''' <summary>
    ''' Public entry point for loading integrators; all the work is in
    ''' LoadValidConfigurationAssemblies.
    ''' </summary>
    Public Sub LoadExcelIntegrationLibraries()
        LoadValidConfigurationAssemblies()
    End Sub

    ''' <summary>
    ''' For each *.excelconfig file in the add-in's base directory, it looks for a DLL with the same
    ''' base name, loads it, and picks the first type whose direct base class is
    ''' Integration.Excel.Base. Files without a matching DLL, and DLLs that fail to load, are
    ''' skipped.
    ''' </summary>
    Private Sub LoadValidConfigurationAssemblies()
        Dim myAssembly As System.Reflection.Assembly
        Dim currentDirectory As String = System.AppDomain.CurrentDomain.BaseDirectory
        ' Only the top level of BaseDirectory is searched; subfolders are not.
        Dim excelConfigFiles As String() = System.IO.Directory.GetFiles(currentDirectory, "*.excelconfig")
        If Not excelConfigFiles Is Nothing Then
            If excelConfigFiles.Length = 0 Then Exit Sub
            For Each file As String In excelConfigFiles
                ' Example: "Ledger.excelconfig" becomes "Ledger.dll". Replace acts on the whole
                ' path string, not only the extension.
                Dim assemblyPath As String = file.Replace(".excelconfig", ".dll")
                If System.IO.File.Exists(assemblyPath) Then
                    ' A DLL that LoadFile rejects is skipped and the scan continues. GetTypes and
                    ' LoadExcelIntegrationLibrary sit outside this Try, so an exception from
                    ' either leaves the method and stops the scan of the remaining files.
                    Try
                        myAssembly = System.Reflection.Assembly.LoadFile(assemblyPath)
                    Catch ex As Exception
                        Continue For
                    End Try
                    ' Types with no base type, such as interfaces, are skipped in the loop below.
                    Dim allTypes As Type() = myAssembly.GetTypes()
                    Dim hasExcelConfig As Boolean = False
                    For Each ty As Type In allTypes
                        If ty.BaseType Is Nothing Then
                            Continue For
                        End If
                        ' IsNot compares against the exact direct base class, so a class that
                        ' derives from Base through an intermediate class is not picked up.
                        If ty.BaseType IsNot GetType(Global.Evdavia.NET.Integration.Excel.Base) Then
                            Continue For
                        Else
                            ' hasExcelConfig is declared inside the file loop, so it resets for
                            ' each DLL. Example: a DLL with two direct subclasses of Base loads
                            ' only the first one in GetTypes order.
                            If Not hasExcelConfig Then
                                LoadExcelIntegrationLibrary(assemblyPath, ty.FullName)
                                'counter so that we only load one excel config per dll
                                hasExcelConfig = True
                            End If
                        End If
                    Next
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Creates the named class from the assembly file, subscribes this ribbon's handlers to its 15
    ''' events, and registers it in ExcelBridges. It can be called directly with any assembly path
    ''' and class name, not only from the directory scan.
    ''' </summary>
    Public Sub LoadExcelIntegrationLibrary(ByVal AssemblyName As String,
                                           ByVal IntegrationClassName As String)
        Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFile(AssemblyName)
        Dim bridge As Global.Evdavia.NET.Integration.Interfaces.IExcelIntegrator
        ' CreateInstance uses the public parameterless constructor and returns Nothing when the
        ' type name is not found. The assignment to the interface variable fails with a cast error
        ' if the class does not implement IExcelIntegrator.
        bridge = myAssembly.CreateInstance(IntegrationClassName)
        ' A missing class stops here, before any handler is attached or the integrator is
        ' registered.
        If bridge Is Nothing Then Throw New Exception("Could not load " &
                                                      IntegrationClassName &
                                                      " from the assembly " &
                                                      AssemblyName &
                                                      ". Please make sure the class exists in the assembly.")
        'hook new event handlers here
        AddHandler bridge.ExcelEvents.SaveDocumentComplete, AddressOf bridge_SaveDocumentComplete
        ' The handlers are attached before the integrator is added to ExcelBridges, so it is fully
        ' wired by the time other code can reach it through the list.
        AddHandler bridge.ExcelEvents.GetDocumentComplete, AddressOf bridge_GetDocumentComplete
        AddHandler bridge.ExcelEvents.GetDataComplete, AddressOf bridge_GetDataComplete
        AddHandler bridge.ExcelEvents.ConnectComplete, AddressOf bridge_ConnectComplete
        AddHandler bridge.RibbonUI.NewLayout, AddressOf bridge_RibbonUI_NewLayout
        AddHandler bridge.RibbonUI.ManageLayouts, AddressOf bridge_RibbonUI_ManageLayouts
        AddHandler bridge.RibbonUI.QuickGenerateLayout, AddressOf bridge_RibbonUI_QuickGenerateLayout
        AddHandler bridge.RibbonUI.QuickEditLayout, AddressOf bridge_RibbonUI_QuickEditLayout
        AddHandler bridge.RibbonUI.ShowTaskPane, AddressOf bridge_RibbonUI_ShowTaskPane
        ' GetLayouts is an event with a return value; the integrator receives the list that
        ' bridge_RibbonUI_GetLayouts returns.
        AddHandler bridge.RibbonUI.GetLayouts, AddressOf bridge_RibbonUI_GetLayouts
        AddHandler bridge.RibbonUI.SendNow, AddressOf bridge_RibbonUI_SendNow
        AddHandler bridge.RibbonUI.SelectInstructions, AddressOf bridge_RibbonUI_SelectInstructions
        AddHandler bridge.RibbonUI.ManageInstructions, AddressOf bridge_RibbonUI_ManageInstructions
        AddHandler bridge.RibbonUI.DistributionSettings, AddressOf bridge_RibbonUI_DistributionSettings
        AddHandler bridge.WorkbookEvents.TriggerDataLoad, AddressOf bridge_WorkbookEvents_TriggerDataLoad

        ' GetBIToolsVisibility iterates this list.
        Globals.ThisAddIn.ExcelBridges.Add(bridge)
    End Sub

    ''' <summary>
    ''' Returns True when no integrator is registered, or when at least one integrator's
    ''' RibbonUI.ShowBITools is True. Example: two integrators reporting False and True give True;
    ''' two reporting False give False.
    ''' </summary>
    Private Function GetBIToolsVisibility() As Boolean
        Dim blnBIToolsVisibility As Boolean = False
        'If no bridges are loaded, the BI Tools are shown so that users
        'always have a way to operate the add-ins
        If Globals.ThisAddIn.ExcelBridges.Count = 0 Then
            ' With an empty list, True is returned so the BI tools remain reachable even when no
            ' integrator loaded.
            Return True
        Else
            ' The loop stops at the first integrator that asks for the tools; the rest are not
            ' queried.
            For Each bridge As Global.Evdavia.NET.Integration.Interfaces.IExcelIntegrator In Globals.ThisAddIn.ExcelBridges
                If bridge.RibbonUI.ShowBITools Then
                    blnBIToolsVisibility = True
                    Exit For
                End If
            Next
        End If

        Return blnBIToolsVisibility

    End Function

    ''' <summary>
    ''' This handler and the other bridge handlers below queue their work with BeginInvoke and
    ''' return at once. Their Try only catches failures to queue; exceptions inside the queued
    ''' method surface on the dispatcher's thread.
    ''' </summary>
    Private Sub bridge_RibbonUI_NewLayout()
        Try
            ' LaunchWizard runs on the dispatcher's thread, the same work the ribbon's New Layout
            ' button triggers.
            Globals.ThisAddIn.Dispatcher.BeginInvoke(New ParameterlessDelegate(AddressOf LaunchWizard))
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub bridge_RibbonUI_ManageLayouts()
        Try
            Globals.ThisAddIn.Dispatcher.BeginInvoke(New ParameterlessDelegate(AddressOf LaunchWizardForLoad))
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The layout name travels as the BeginInvoke argument, so StringParameterDelegate has to match
    ''' GenerateLayout's single String parameter.
    ''' </summary>
    Private Sub bridge_RibbonUI_QuickGenerateLayout(ByVal LayoutName As String)
        Try
            ' EditLayout on the next handler receives the layout name the same way.
            Globals.ThisAddIn.Dispatcher.BeginInvoke(New StringParameterDelegate(AddressOf GenerateLayout), LayoutName)
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub bridge_RibbonUI_QuickEditLayout(ByVal LayoutName As String)
        Try
            Globals.ThisAddIn.Dispatcher.BeginInvoke(New StringParameterDelegate(AddressOf EditLayout), LayoutName)
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The queued ShowTaskPane also includes its 1200 ms pause, which then runs on the dispatcher's
    ''' thread.
    ''' </summary>
    Private Sub bridge_RibbonUI_ShowTaskPane()
        Try
            Globals.ThisAddIn.Dispatcher.BeginInvoke(New ParameterlessDelegate(AddressOf ShowTaskPane))
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Queues TriggerDataLoad so that its background thread is started from the dispatcher's
    ''' thread.
    ''' </summary>
    Private Sub bridge_WorkbookEvents_TriggerDataLoad()
        Try
            Globals.ThisAddIn.Dispatcher.BeginInvoke(New ParameterlessDelegate(AddressOf TriggerDataLoad))

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Starts RDAIPCClient.StartRDAddInDataLoad and does not wait for it or check its result. Any
    ''' exception while creating or starting the thread is discarded.
    ''' </summary>
    Private Sub TriggerDataLoad()
        Try
            Dim objClient As New Sage.BI.ExcelFunctions.RDAtoRDBridge.RDAIPCClient()
            Dim thestartThread As System.Threading.ThreadStart
            Dim theThread As System.Threading.Thread
            thestartThread = AddressOf objClient.StartRDAddInDataLoad
            theThread = New System.Threading.Thread(thestartThread)
            ' As a background thread it does not keep the process alive at shutdown. Unlike
            ' ShowTaskPane, no Error property is checked afterwards.
            theThread.IsBackground = True
            theThread.Start()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The only bridge handler that blocks: it queues GetLayoutList on the dispatcher, waits for
    ''' it, and returns the list to the integrator. The result is never Nothing.
    ''' </summary>
    Private Function bridge_RibbonUI_GetLayouts() As System.Collections.Generic.List(Of String)
        Dim Layouts As System.Collections.Generic.List(Of String) = Nothing

        Try
            ' BeginInvoke is paired with Wait so the list is produced on the dispatcher's thread
            ' while the caller still gets a synchronous answer.
            Dim ar As System.Windows.Threading.DispatcherOperation = Globals.ThisAddIn.Dispatcher.BeginInvoke(New ParameterlessReturnsStringListDelegate(AddressOf GetLayoutList))

            ' Wait blocks the raising thread until GetLayoutList has finished.
            ar.Wait()
            Layouts = CType(ar.Result, System.Collections.Generic.List(Of String))

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try

        ' A failure or a Nothing result yields an empty list. Example: if GetLayoutList throws,
        ' the error is shown and the integrator receives a list with zero entries.
        If Layouts Is Nothing Then Layouts = New System.Collections.Generic.List(Of String)()

        Return Layouts

    End Function

    ''' <summary>
    ''' RunSendNow shows its error dialog on the dispatcher's thread; its exceptions are not caught
    ''' by this Try.
    ''' </summary>
    Private Sub bridge_RibbonUI_SendNow()
        Try
            Globals.ThisAddIn.Dispatcher.BeginInvoke(New ParameterlessDelegate(AddressOf RunSendNow))
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub bridge_RibbonUI_SelectInstructions()
        Try
            Globals.ThisAddIn.Dispatcher.BeginInvoke(New ParameterlessDelegate(AddressOf RunSetupDistribution))
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub bridge_RibbonUI_ManageInstructions()
        Try
            Globals.ThisAddIn.Dispatcher.BeginInvoke(New ParameterlessDelegate(AddressOf RunManageInstructions))
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub bridge_RibbonUI_DistributionSettings()
        Try
            Globals.ThisAddIn.Dispatcher.BeginInvoke(New ParameterlessDelegate(AddressOf ShowSettingsDistribution))
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

#End Region

#Region "Handle Sample Call for Get Data"

    'handles get data event from supporting excel bridges
    Private Sub btnGetData_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnGetData.Click
        Try
            executeBridgeGetData()
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub executeBridgeGetData()

    End Sub

    ''' <summary>
    ''' Writes the rows of sheetData into a newly added hidden worksheet of the active workbook.
    ''' When sheetData is Nothing, nothing happens. The new sheet keeps the name Excel gives it.
    ''' </summary>
    Private Sub loadDataIntoExcel(ByRef sheetData As Global.Evdavia.NET.Integration.Interfaces.IExcelSheet)
        If Not sheetData Is Nothing Then
            Dim normWS As Microsoft.Office.Interop.Excel.Worksheet
            ' Worksheets.Add inserts the sheet into the active workbook, so a workbook must be
            ' open.
            normWS = CType(Globals.ThisAddIn.Application.ActiveWorkbook.Worksheets.Add(), Microsoft.Office.Interop.Excel.Worksheet)
            ' The sheet is hidden as soon as it is created, before any data is written.
            normWS.Visible = Microsoft.Office.Interop.Excel.XlSheetVisibility.xlSheetHidden

            ' Rows and columns are zero-based in sheetData but Excel cells are one-based, hence
            ' the +1. Example: rw 0, cl 2 is written to Cells(1, 3).
            For rw As Integer = 0 To sheetData.Rows.Count - 1
                Dim currentRow As List(Of String) = sheetData.Rows(rw)
                For cl As Integer = 0 To currentRow.Count - 1
                    normWS.Cells(rw + 1, cl + 1).Value = currentRow(cl)
                    ' Only the first row is made bold, and only when FirstRowHeadings is True.
                    If rw = 0 And sheetData.FirstRowHeadings = True Then
                        normWS.Cells(rw + 1, cl + 1).Font.Bold = True
                    End If
                Next
            Next

            ' After the write, the first sheet named exactly "oACC" is renamed to "ACC" and the
            ' method ends. If no sheet has that name, nothing is renamed.
            For Each ws As Microsoft.Office.Interop.Excel.Worksheet In Globals.ThisAddIn.Application.ActiveWorkbook.Worksheets
                ' Excel rejects a rename to a name already used in the workbook, so an existing
                ' "ACC" sheet makes this step throw.
                If ws.Name = "oACC" Then
                    ws.Name = "ACC"
                    Exit Sub
                End If
            Next

        End If


    End Sub

    Private Sub bridge_GetDataComplete(ByVal SheetData As Global.Evdavia.NET.Integration.Interfaces.IExcelSheet)
        Try

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Starts StartRDAddInDataLoad on a background thread without waiting for it, the same way
    ''' TriggerDataLoad does.
    ''' </summary>
    Private Sub afterDataLoad()
        Try
            Dim objRDA As New Sage.BI.ExcelFunctions.RDAtoRDBridge.RDAIPCClient()
            Dim thestartThread As System.Threading.ThreadStart
            Dim theThread As System.Threading.Thread
            thestartThread = AddressOf objRDA.StartRDAddInDataLoad
            theThread = New System.Threading.Thread(thestartThread)
            theThread.IsBackground = True
            theThread.Start()
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Connect to X3"

    Private Sub btnConnectTest_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnConnectTest.Click
        Try

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    'Handles the Connect To X3 Event
    Private Sub bridge_ConnectComplete(ByVal Authorized As Boolean)
        Try
            connectComplete(Authorized)
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Enables the three test buttons when Authorized is True. False leaves them exactly as they
    ''' were; nothing is disabled.
    ''' </summary>
    Private Sub connectComplete(ByVal Authorized As Boolean)
        If Authorized Then
            btnGetData.Enabled = True
            btnGetDocumentTest.Enabled = True
            btnSaveDocumentTest.Enabled = True
        End If
    End Sub
#End Region

#Region "Get Document"

    Private Sub btnGetDocumentTest_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnGetDocumentTest.Click
        Try

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the integrator's GetDocumentComplete event. It runs on the thread that raised the
    ''' event, because this handler does not go through the Dispatcher.
    ''' </summary>
    Private Sub bridge_GetDocumentComplete(ByVal DocumentPath As String)
        Try
            loadDocumentIntoExcel(DocumentPath)
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the file at Path as a workbook only when it exists; a missing path is ignored without
    ''' a message. Errors from Workbooks.Open go to the caller's AppErrorHandler.
    ''' </summary>
    Private Sub loadDocumentIntoExcel(ByVal Path As String)
        If System.IO.File.Exists(Path) Then
            Globals.ThisAddIn.Application.Workbooks.Open(Path)
        End If

    End Sub
#End Region

#Region "Save Document"

    Private Sub btnSaveDocumentTest_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnSaveDocumentTest.Click
        Try

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub bridge_SaveDocumentComplete()
        Try
            saveDocumentComplete()
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub saveDocumentComplete()

    End Sub
#End Region

    ''' <summary>
    ''' Concrete delegate types for Dispatcher.BeginInvoke, which takes a Delegate instance rather
    ''' than a bare AddressOf.
    ''' </summary>
    Private Delegate Sub ParameterlessDelegate()
    ''' <summary>
    ''' Lets bridge_RibbonUI_GetLayouts read GetLayoutList's return value from
    ''' DispatcherOperation.Result.
    ''' </summary>
    Private Delegate Function ParameterlessReturnsStringListDelegate() As System.Collections.Generic.List(Of String)
    ''' <summary>
    ''' Matches GenerateLayout and EditLayout, which each take one String argument passed through
    ''' BeginInvoke.
    ''' </summary>
    Private Delegate Sub StringParameterDelegate(ByVal Parameter As String)
End Class
