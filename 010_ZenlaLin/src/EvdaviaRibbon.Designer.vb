Partial Class EvdaviaRibbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())
        
        'This call is required by the Component Designer.
        InitializeComponent()

        AddHandler Me.Load, AddressOf EvdaviaRibbon_Load
    End Sub

    'Component overrides Dispose to clean up the component list. Inheriting classes
    'should override Dispose to clean up any components created by the inheriting class.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso (Not components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Tab1 = Me.Factory.CreateRibbonTab
        Me.grpWizard = Me.Factory.CreateRibbonGroup
        Me.grpDistribution = Me.Factory.CreateRibbonGroup
        Me.grpSageERPX3 = Me.Factory.CreateRibbonGroup
        Me.grpData = Me.Factory.CreateRibbonGroup
        Me.grpDocument = Me.Factory.CreateRibbonGroup
        Me.grpOptions = Me.Factory.CreateRibbonGroup
        Me.grpDevMode = Me.Factory.CreateRibbonGroup
        Me.grpReportTools = Me.Factory.CreateRibbonGroup
        Me.btnLaunchWizard = Me.Factory.CreateRibbonButton
        Me.sepOne = Me.Factory.CreateRibbonSeparator
        Me.btnDataSetup = Me.Factory.CreateRibbonButton
        Me.btnChangeMonth = Me.Factory.CreateRibbonButton
        Me.labNotLoaded = Me.Factory.CreateRibbonLabel
        Me.labDistNotLoaded = Me.Factory.CreateRibbonLabel
        Me.sepTwo = Me.Factory.CreateRibbonSeparator
        Me.btnWhatIf = Me.Factory.CreateRibbonButton
        Me.menuGenerate = Me.Factory.CreateRibbonMenu
        Me.menuEdit = Me.Factory.CreateRibbonMenu
        Me.btnClean = Me.Factory.CreateRibbonButton
        Me.btnMappingTool = Me.Factory.CreateRibbonButton
        Me.btnReportingTrees = Me.Factory.CreateRibbonButton
        Me.btnPublishing = Me.Factory.CreateRibbonButton
        Me.btnSendNow = Me.Factory.CreateRibbonButton
        Me.btnDistSettings = Me.Factory.CreateRibbonButton
        Me.btnSetupDistribution = Me.Factory.CreateRibbonButton
        Me.btnConnect = Me.Factory.CreateRibbonButton
        Me.btnServerSettings = Me.Factory.CreateRibbonButton
        Me.btnSettings = Me.Factory.CreateRibbonButton
        Me.btnRefreshAll = Me.Factory.CreateRibbonButton
        Me.btnSaveToX3 = Me.Factory.CreateRibbonButton
        Me.chkShowActionPanel = Me.Factory.CreateRibbonCheckBox
        Me.dropDownDelete = Me.Factory.CreateRibbonDropDown
        Me.dropDownInsert = Me.Factory.CreateRibbonDropDown
        Me.btnNewReport = Me.Factory.CreateRibbonButton
        Me.btnExistingReport = Me.Factory.CreateRibbonButton
        Me.btnSageIntelligenceSettings = Me.Factory.CreateRibbonButton
        Me.menuFinancialReport = Me.Factory.CreateRibbonMenu
        Me.btnNewLayout = Me.Factory.CreateRibbonButton
        Me.btnManageLayouts = Me.Factory.CreateRibbonButton
        Me.btnShowTaskPane = Me.Factory.CreateRibbonButton
        Me.menuReportTools = Me.Factory.CreateRibbonMenu
        Me.btnDrillDown = Me.Factory.CreateRibbonButton
        Me.btnConnectTest = Me.Factory.CreateRibbonButton
        Me.btnGetData = Me.Factory.CreateRibbonButton
        Me.btnGetDocumentTest = Me.Factory.CreateRibbonButton
        Me.btnSaveDocumentTest = Me.Factory.CreateRibbonButton
        Me.Tab1.SuspendLayout()
        Me.grpDistribution.SuspendLayout()
        Me.SuspendLayout()
        '
        'Tab1
        '
        Me.Tab1.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Custom
        Me.Tab1.Groups.Add(Me.grpSageERPX3)
        Me.Tab1.Groups.Add(Me.grpData)
        Me.Tab1.Groups.Add(Me.grpDocument)
        Me.Tab1.Groups.Add(Me.grpOptions)
        Me.Tab1.Groups.Add(Me.grpWizard)
        Me.Tab1.Groups.Add(Me.grpReportTools)
        Me.Tab1.Groups.Add(Me.grpDistribution)
        Me.Tab1.Groups.Add(Me.grpDevMode)
        Me.Tab1.Label = GetResValue("RIBBONDESIGNER_BI_TOOLS", "BI Tools")
        Me.Tab1.Name = "Tab1"
        '
        'grpSageERPX3
        '
        Me.grpSageERPX3.Items.Add(Me.btnConnect)
        Me.grpSageERPX3.Items.Add(Me.btnServerSettings)
        Me.grpSageERPX3.Label = GetResValue("RIBBONDESIGNER_GROUP_SAGEERPX3", "  Sage ERP X3  ")
        Me.grpSageERPX3.Name = "grpSageERPX3"
        '
        'grpData
        '
        Me.grpData.Items.Add(Me.btnSettings)
        Me.grpData.Items.Add(Me.btnRefreshAll)
        Me.grpData.Label = GetResValue("RIBBONDESIGNER_GROUP_DATA", "Data")
        Me.grpData.Name = "grpData"
        '
        'grpDocument
        '
        Me.grpDocument.Items.Add(Me.btnSaveToX3)
        Me.grpDocument.Label = GetResValue("RIBBONDESIGNER_GROUP_DOCUMENT", "   Document   ")
        Me.grpDocument.Name = "grpDocument"
        '
        'grpOptions
        '
        Me.grpOptions.Items.Add(Me.chkShowActionPanel)
        Me.grpOptions.Items.Add(Me.dropDownInsert)
        Me.grpOptions.Items.Add(Me.dropDownDelete)
        Me.grpOptions.Label = GetResValue("RIBBONDESIGNER_GROUP_OPTIONS", "Options")
        Me.grpOptions.Name = "grpOptions"
        '
        'grpDevMode
        '
        Me.grpDevMode.Label = GetResValue("RIBBONDESIGNER_GROUP_DEVELOPERMODE", "Developer Mode")
        Me.grpDevMode.Name = "grpDevMode"
        '
        'grpReportTools
        '
        Me.grpReportTools.Items.Add(Me.btnDrillDown)
        Me.grpReportTools.Items.Add(Me.menuReportTools)
        Me.grpReportTools.Label = GetResValue("RIBBONDESIGNER_GROUP_TOOLS", "   Tools   ")
        Me.grpReportTools.Name = "grpReportTools"
        '
        'btnDrillDown
        '
        Me.btnDrillDown.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeRegular
        Me.btnDrillDown.Label = GetResValue("RIBBONDESIGNER_GROUP_DRILLDOWN", "Drill Down")
        Me.btnDrillDown.Name = "btnDrillDown"
        Me.btnDrillDown.ScreenTip = GetResValue("ZENLALIN_THISADDIN_ADDDRILLDOWNMENUITEMTOCONTEXTMENU_DRILL_DOWN_SCREENTIP", "Drill Down")
        Me.btnDrillDown.SuperTip = ""
        Me.btnDrillDown.Image = My.Resources.Resources.drillDown
        Me.btnDrillDown.ShowImage = True
        '
        'btnConnect
        '
        Me.btnConnect.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnConnect.Label = GetResValueLocal("RIBBONDESIGNER_BUTTON_CONNECT", "Connect")
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.ScreenTip = GetResValueLocal("RIBBONDESIGNER_BUTTON_CONNECT_SCREENTIP", "Connect")
        Me.btnConnect.Image = My.Resources.Resources.connect
        '
        'btnServerSettings
        '
        Me.btnServerSettings.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnServerSettings.Label = GetResValue("RIBBONDESIGNER_BUTTON_SERVERSETTINGS", "Server settings")
        Me.btnServerSettings.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_SERVERSETTINGS_SCREENTIP", "Server settings")
        Me.btnServerSettings.Image = My.Resources.Resources.server_settings
        '
        'btnSettings
        '
        Me.btnSettings.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnSettings.Label = GetResValue("RIBBONDESIGNER_BUTTON_SETTINGS", "Settings")
        Me.btnSettings.Name = "btnSettings"
        Me.btnSettings.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_SETTINGS_SCREENTIP", "Settings")
        Me.btnSettings.Image = My.Resources.Resources.settings
        '
        'btnRefreshAll
        '
        Me.btnRefreshAll.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnRefreshAll.Label = GetResValue("RIBBONDESIGNER_BUTTON_REFRESHALL", "Refresh All")
        Me.btnRefreshAll.Name = "btnRefreshAll"
        Me.btnRefreshAll.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_REFRESHALL_SCREENTIP", "Refresh All")
        Me.btnRefreshAll.Image = My.Resources.Resources.refresh
        '
        'btnSaveToX3
        '
        Me.btnSaveToX3.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnSaveToX3.Label = GetResValue("RIBBONDESIGNER_BUTTON_SAVETOX3", "Save to X3")
        Me.btnSaveToX3.Name = "btnSaveToX3"
        Me.btnSaveToX3.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_SAVETOX3_SCREENTIP", "Save to X3")
        Me.btnSaveToX3.Image = My.Resources.Resources.save
        '
        'chkShowActionPanel
        '
        Me.chkShowActionPanel.Label = GetResValue("RIBBONDESIGNER_BUTTON_SHOWACTIONPANEL", "Show action panel")
        Me.chkShowActionPanel.Name = "chkShowActionPanel"
        Me.chkShowActionPanel.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_SHOWACTIONPANEL", "Show action panel")
        Me.chkShowActionPanel.Checked = True
        '
        'dropDownInsert
        '
        Me.dropDownInsert.Label = GetResValue("RIBBONDESIGNER_FIELD_ONTABLEGROW", "On table grow")
        Me.dropDownInsert.ShowItemLabel = True
        '
        'dropDownDelete
        '
        Me.dropDownDelete.Label = GetResValue("RIBBONDESIGNER_FIELD_ONTABLESHRINK", "On table shrink")
        Me.dropDownDelete.ShowLabel = True
        '
        'btnNewReport
        '
        Me.btnNewReport.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnNewReport.Label = GetResValue("RIBBONDESIGNER_MENU_FINANCIALREPORT_NEWREPORT", "New Report")
        Me.btnNewReport.Name = "btnNewReport"
        Me.btnNewReport.ScreenTip = GetResValue("RIBBONDESIGNER_MENU_FINANCIALREPORT_NEWREPORT_SCREENTIP", "New Report")
        Me.btnNewReport.Image = My.Resources.Resources.financial_report
        '
        'btnExistingReport
        '
        Me.btnExistingReport.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnExistingReport.Label = GetResValue("RIBBONDESIGNER_MENU_FINANCIALREPORT_EXISTINGREPORT", "Existing Report")
        Me.btnExistingReport.Name = "btnExistingReport"
        Me.btnExistingReport.ScreenTip = GetResValue("RIBBONDESIGNER_MENU_FINANCIALREPORT_EXISTINGREPORT_SCREENTIP", "Existing Report")
        Me.btnExistingReport.Image = My.Resources.Resources.financial_report
        Me.btnExistingReport.ShowImage = True
        '
        'btnNewLayout
        '
        Me.btnNewLayout.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnNewLayout.Label = GetResValue("RIBBONDESIGNER_BUTTON_NEWLAYOUT", "New Layout")
        Me.btnNewLayout.Name = "btnNewLayout"
        Me.btnNewLayout.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_NEWLAYOUT_SCREENTIP", "New Layout")
        Me.btnNewLayout.Image = My.Resources.Resources.new_layout
        Me.btnNewLayout.ShowImage = True
        '
        'btnManageLayouts
        '
        Me.btnManageLayouts.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnManageLayouts.Label = GetResValue("RIBBONDESIGNER_BUTTON_MANAGELAYOUTS", "Manage Layouts")
        Me.btnManageLayouts.Name = "btnManageLayouts"
        Me.btnManageLayouts.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_MANAGELAYOUTS_SCREENTIP", "Manage Layouts")
        Me.btnManageLayouts.Image = My.Resources.Resources.manage_layouts
        Me.btnManageLayouts.ShowImage = True
        '
        'btnShowTaskPane
        '
        Me.btnShowTaskPane.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnShowTaskPane.Label = GetResValue("RIBBONDESIGNER_BUTTON_SHOWTASKPANE", "Show Task Pane")
        Me.btnShowTaskPane.Name = "btnShowTaskPane"
        Me.btnShowTaskPane.ScreenTip = GetResValue("RIBBONDESIGNER_BUTTON_SHOWTASKPANE_SCREENTIP", "Show Task Pane")
        Me.btnShowTaskPane.Image = My.Resources.Resources.task_panel
        Me.btnShowTaskPane.ShowImage = True
        '
        'menuFinancialReport
        '
        Me.menuFinancialReport.Label = GetResValue("RIBBONDESIGNER_MENU_FINANCIALREPORT", "Financial Report")
        Me.menuFinancialReport.Name = "menuFinancialReport"
        Me.menuFinancialReport.Dynamic = True
        Me.menuFinancialReport.ScreenTip = GetResValue("RIBBONDESIGNER_MENU_FINANCIALREPORT_SCREENTIP", "Financial Report")
        Me.menuFinancialReport.Image = My.Resources.Resources.financial_report
        Me.menuFinancialReport.ShowImage = True
        Me.menuFinancialReport.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        '
        'menuReportTools
        '
        Me.menuReportTools.Label = GetResValue("ZENLALIN_THISADDIN_MORETOOLSMENUITEMTOCONTEXTMENU_DRILL_DOWN_SCREENTIP", "More")
        Me.menuReportTools.Name = "menuReportTools"
        Me.menuReportTools.Dynamic = True
        Me.menuReportTools.ScreenTip = GetResValue("ZENLALIN_THISADDIN_MORETOOLSMENUITEMTOCONTEXTMENU_DRILL_DOWN_SCREENTIP", "More")
        Me.menuReportTools.SuperTip = GetResValue("ZENLALIN_THISADDIN_MORETOOLSMENUITEMTOCONTEXTMENU_DRILL_DOWN_SUPERTIP", "More Tools")
        Me.menuReportTools.Image = My.Resources.Resources.quickgenerate
        Me.menuReportTools.ShowImage = True
        '
        'grpDistribution
        '
        Me.grpDistribution.Items.Add(Me.btnSendNow)
        Me.grpDistribution.Items.Add(Me.btnSetupDistribution)
        Me.grpDistribution.Items.Add(Me.btnPublishing)
        Me.grpDistribution.Items.Add(Me.btnDistSettings)
        Me.grpDistribution.Items.Add(Me.labDistNotLoaded)
        Me.grpDistribution.Label = GetResValue("RIBBONDESIGNER_DISTRIBUTION", "Distribution")
        Me.grpDistribution.Name = "grpDistribution"
        Me.grpDistribution.Visible = False
        '
        'btnSendNow
        '
        Me.btnSendNow.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnSendNow.Label = GetResValue("RIBBONDESIGNER_SEND_NOW", "   Send        Now     ")
        Me.btnSendNow.Name = "btnSendNow"
        Me.btnSendNow.ScreenTip = GetResValue("RIBBONDESIGNER_SEND_NOW_TIP", "Send Now")
        Me.btnSendNow.SuperTip = GetResValue("RIBBONDESIGNER_DISTRIBUTES_ANY_WORKSHEETS", "Distributes any worksheets in the current workbook that have been selected for distribution.")
        Me.btnSendNow.Image = My.Resources.Resources.send_now
        Me.btnSendNow.ShowImage = True
        '
        'btnPublishing
        '
        Me.btnPublishing.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnPublishing.Label = GetResValue("RIBBONDESIGNER_MANAGE_INSTRUCTIONS", "Manage Instructions")
        Me.btnPublishing.Name = "btnPublishing"
        Me.btnPublishing.ScreenTip = GetResValue("RIBBONDESIGNER_MANAGE_DISTRIBUTION_INSTRUCTIONS", "Manage Distribution Instructions")
        Me.btnPublishing.SuperTip = GetResValue("RIBBONDESIGNER_CREATE_NEW_AND_MANAGE_EXISTING_DISTRIBUTION_INSTUCTIONS", "Create new and manage existing Distribution Instructions.")
        Me.btnPublishing.Image = My.Resources.Resources.manage_instructions
        Me.btnPublishing.ShowImage = True
        '
        'btnSetupDistribution
        '
        Me.btnSetupDistribution.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnSetupDistribution.Label = GetResValue("RIBBONDESIGNER_SELECT_INSTRUCTIONS", "Select Instructions")
        Me.btnSetupDistribution.Name = "btnSetupDistribution"
        Me.btnSetupDistribution.ScreenTip = GetResValue("RIBBONDESIGNER_SELECT_DISTRIBUTION_INSTRUCTIONS", "Select Distribution Instructions")
        Me.btnSetupDistribution.SuperTip = GetResValue("RIBBONDESIGNER_SELECT_WHICH_DISTRIBUTION_INSTRUCTIONS", "Select which Distribution Instruction(s) must be used and specify which worksheets within the current workbook must be sent via each Distribution Instruction.")
        Me.btnSetupDistribution.Image = My.Resources.Resources.select_instructions
        Me.btnSetupDistribution.ShowImage = True
        '
        'btnDistSettings
        '
        Me.btnDistSettings.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnDistSettings.Label = GetResValue("RIBBONDESIGNER_DISTRIBUTION_SETTINGS", "Distribution Settings")
        Me.btnDistSettings.Name = "btnDistSettings"
        Me.btnDistSettings.ScreenTip = GetResValue("RIBBONDESIGNER_DISTRIBUTION_SETTINGS_TIP", "Distribution Settings")
        Me.btnDistSettings.SuperTip = GetResValue("RIBBONDESIGNER_CONFIGURE_SETTINGS", "Configure settings for email distribution.")
        Me.btnDistSettings.Image = My.Resources.Resources.distribution_settings
        Me.btnDistSettings.ShowImage = True
        '
        'labDistNotLoaded
        '
        Me.labDistNotLoaded.Label = GetResValue("RIBBONDESIGNER_NO_BI_REPORT_LOADED1", "  No BI Report Loaded  ")
        Me.labDistNotLoaded.Name = "labDistNotLoaded"
        '
        'btnConnectTest
        '
        Me.btnConnectTest.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnConnectTest.Label = GetResValue("RIBBONDESIGNER_EOM_CONNECT", "Connect")
        Me.btnConnectTest.Name = "btnConnectTest"
        Me.btnConnectTest.Image = My.Resources.Resources.PlaceHolderIcon
        Me.btnConnectTest.ShowImage = True
        '
        'btnGetData
        '
        Me.btnGetData.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnGetData.Label = GetResValue("RIBBONDESIGNER_EOM_GETDATA", "Get Data")
        Me.btnGetData.Name = "btnGetData"
        Me.btnGetData.Image = My.Resources.Resources.PlaceHolderIcon
        Me.btnGetData.ShowImage = True
        '
        'btnGetDocumentTest
        '
        Me.btnGetDocumentTest.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnGetDocumentTest.Label = GetResValue("RIBBONDESIGNER_EOM_GETDOCUMENT", "Get Document")
        Me.btnGetDocumentTest.Name = "btnGetDocumentTest"
        Me.btnGetDocumentTest.Image = My.Resources.Resources.PlaceHolderIcon
        Me.btnGetDocumentTest.ShowImage = True
        '
        'btnSaveDocumentTest
        '
        Me.btnSaveDocumentTest.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnSaveDocumentTest.Label = GetResValue("RIBBONDESIGNER_EOM_SAVEDOCUMENT", "Save Document")
        Me.btnSaveDocumentTest.Name = "btnSaveDocumentTest"
        Me.btnSaveDocumentTest.Image = My.Resources.Resources.PlaceHolderIcon
        Me.btnSaveDocumentTest.ShowImage = True
        '
        'grpDevMode
        '
        Me.grpDevMode.Items.Add(Me.btnConnectTest)
        Me.grpDevMode.Items.Add(Me.btnGetDocumentTest)
        Me.grpDevMode.Items.Add(Me.btnGetData)
        Me.grpDevMode.Items.Add(Me.btnSaveDocumentTest)
        '
        'grpWizard
        '
        Me.grpWizard.Items.Add(Me.menuFinancialReport)
        Me.grpWizard.Items.Add(Me.btnNewLayout)
        Me.grpWizard.Items.Add(Me.btnLaunchWizard)
        Me.grpWizard.Items.Add(Me.btnDataSetup)
        Me.grpWizard.Items.Add(Me.btnChangeMonth)
        Me.grpWizard.Items.Add(Me.btnWhatIf)
        Me.grpWizard.Items.Add(Me.btnMappingTool)
        Me.grpWizard.Items.Add(Me.btnReportingTrees)
        Me.grpWizard.Items.Add(Me.labNotLoaded)
        Me.grpWizard.Items.Add(Me.menuGenerate)
        Me.grpWizard.Items.Add(Me.menuEdit)
        Me.grpWizard.Items.Add(Me.btnManageLayouts)
        Me.grpWizard.Items.Add(Me.btnShowTaskPane)
        Me.grpWizard.Label = "     " & GetResValue("RIBBONDESIGNER_BI_REPORTS", "BI Reports") & "     "
        Me.grpWizard.Name = "grpWizard"
        '
        'btnLaunchWizard
        '
        Me.btnLaunchWizard.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnLaunchWizard.Label = GetResValue("RIBBONDESIGNER_LAUNCH", "Launch")
        Me.btnLaunchWizard.Name = "btnLaunchWizard"
        Me.btnLaunchWizard.ScreenTip = GetResValue("RIBBONDESIGNER_LAUNCH_REPORT_GENERATOR", "Launch Report Generator")
        Me.btnLaunchWizard.SuperTip = GetResValue("RIBBONDESIGNER_LAUNCH_REPORT_DESIGNER", "Launch the Report Designer to create new report layouts or edit, copy and delete existing report layouts.")
        Me.btnLaunchWizard.Image = My.Resources.Resources.new_layout
        Me.btnLaunchWizard.ShowImage = True
        '
        'sepOne
        '
        Me.sepOne.Name = "sepOne"
        '
        'btnDataSetup
        '
        Me.btnDataSetup.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnDataSetup.Label = GetResValue("RIBBONDESIGNER_REFRESH_DATA", "Refresh Data")
        Me.btnDataSetup.Name = "btnDataSetup"
        Me.btnDataSetup.ScreenTip = GetResValue("RIBBONDESIGNER_REFRESH_DATA_TIP", "Refresh Data")
        Me.btnDataSetup.SuperTip = GetResValue("RIBBONDESIGNER_REFRESH_REPORT_DATA", "Refresh report data from data source.")
        Me.btnDataSetup.Image = My.Resources.Resources.refresh_data1
        Me.btnDataSetup.ShowImage = True
        '
        'btnChangeMonth
        '
        Me.btnChangeMonth.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnChangeMonth.Label = GetResValue("RIBBONDESIGNER_CHANGE_MONTH", "Change Month")
        Me.btnChangeMonth.Name = "btnChangeMonth"
        Me.btnChangeMonth.ScreenTip = GetResValue("RIBBONDESIGNER_CHANGE_MONTH_TIP", "Change Month")
        Me.btnChangeMonth.Image = My.Resources.Resources.calendar
        Me.btnChangeMonth.ShowImage = True
        '
        'labNotLoaded
        '
        Me.labNotLoaded.Label = GetResValue("RIBBONDESIGNER_NO_BI_REPORT_LOADED2", "No BI Report Loaded")
        Me.labNotLoaded.Name = "labNotLoaded"
        '
        'sepTwo
        '
        Me.sepTwo.Name = "sepTwo"
        '
        'btnWhatIf
        '
        Me.btnWhatIf.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnWhatIf.Label = GetResValue("RIBBONDESIGNER_WHAT_IF_ANALYZER", "What If Analyzer")
        Me.btnWhatIf.Name = "btnWhatIf"
        Me.btnWhatIf.ScreenTip = GetResValue("RIBBONDESIGNER_WHAT_IF_ANALYZER_TIP", "What If Analyzer")
        Me.btnWhatIf.SuperTip = GetResValue("RIBBONDESIGNER_DYNAMICALLY_CHANGE_FIGURES", "Dynamically change figures in your generated layouts and thus assist you when forecasting/ budgeting or creating projections.")
        Me.btnWhatIf.Image = My.Resources.Resources.what_if1
        Me.btnWhatIf.ShowImage = True
        '
        'btnMappingTool
        '
        Me.btnMappingTool.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnMappingTool.Label = GetResValue("RIBBONDESIGNER_MAPPING_TOOL", "Mapping Tool")
        Me.btnMappingTool.Name = "btnMappingTool"
        Me.btnMappingTool.ScreenTip = GetResValue("RIBBONDESIGNER_MAPPING_TOOL_TIP", "Mapping Tool")
        Me.btnMappingTool.SuperTip = GetResValue("RIBBONDESIGNER_MAP_SOURCE_SYSTEM_CATEGORIES", "Map source system categories to reporting groups.")
        Me.btnMappingTool.Image = My.Resources.Resources.mapping_tool
        Me.btnMappingTool.ShowImage = True
        '
        'btnReportingTrees
        '
        Me.btnReportingTrees.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnReportingTrees.Label = GetResValue("RIBBONDESIGNER_REPORTING_TREES", "Reporting Trees")
        Me.btnReportingTrees.Name = "btnReportingTrees"
        Me.btnReportingTrees.ScreenTip = GetResValue("RIBBONDESIGNER_REPORTING_TREES_TIP", "Reporting Trees")
        Me.btnReportingTrees.SuperTip = GetResValue("RIBBONDESIGNER_CREATE_NEW_AND_MANAGE_EXISTING_REPORTING_TREES", "Create new and manage existing Reporting Trees for organizational reporting.")
        Me.btnReportingTrees.Image = My.Resources.Resources.reporting_tree
        Me.btnReportingTrees.ShowImage = True
        '
        'menuGenerate
        '
        Me.menuGenerate.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.menuGenerate.Label = GetResValue("RIBBONDESIGNER_QUICK_GENERATE", "Quick Generate")
        Me.menuGenerate.Name = "menuGenerate"
        Me.menuGenerate.Dynamic = True
        Me.menuGenerate.ScreenTip = GetResValue("RIBBONDESIGNER_GENERATE_A_SAVED_LAYOUT", "Generate a Saved Layout")
        Me.menuGenerate.SuperTip = GetResValue("RIBBONDESIGNER_IMMEDIATELY_GENERATE_EXISTING_REPORT", "Immediately generate an existing report layout.")
        Me.menuGenerate.Image = My.Resources.Resources.quick_generate
        Me.menuGenerate.ShowImage = True
        '
        'menuEdit
        '
        Me.menuEdit.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.menuEdit.Label = GetResValue("RIBBONDESIGNER_QUICK_EDIT", "Quick" & vbCrLf & "    Edit   ")
        Me.menuEdit.Name = "menuEdit"
        Me.menuEdit.Dynamic = True
        Me.menuEdit.ScreenTip = GetResValue("RIBBONDESIGNER_EDIT_A_SAVED_LAYOUT", "Edit a Saved Layout")
        Me.menuEdit.SuperTip = GetResValue("RIBBONDESIGNER_EDIT_AN_EXISTING_REPORT_LAYOUT", "Edit an existing report layout.")
        Me.menuEdit.Image = My.Resources.Resources.edit
        Me.menuEdit.ShowImage = True
        '
        'btnClean
        '
        Me.btnClean.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeRegular
        Me.btnClean.Label = GetResValue("RIBBONDESIGNER_CLEAN", "Clean")
        Me.btnClean.Name = "btnClean"
        Me.btnClean.ScreenTip = GetResValue("RIBBONDESIGNER_CLEAN_UP_RESOURCES", "Clean Up Resources")
        Me.btnClean.Visible = False
        '
        'EvdaviaRibbon
        '
        Me.Name = "EvdaviaRibbon"
        Me.RibbonType = "Microsoft.Excel.Workbook"
        Me.Tabs.Add(Me.Tab1)
        Me.Tab1.ResumeLayout(False)
        Me.Tab1.PerformLayout()
        Me.grpDistribution.ResumeLayout(False)
        Me.grpDistribution.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Tab1 As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents grpWizard As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents grpDistribution As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents grpSageERPX3 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents grpData As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents grpDocument As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents grpOptions As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents grpDevMode As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents grpReportTools As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents btnLaunchWizard As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnSendNow As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnDistSettings As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents sepOne As Microsoft.Office.Tools.Ribbon.RibbonSeparator
    Friend WithEvents btnDataSetup As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnChangeMonth As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents sepTwo As Microsoft.Office.Tools.Ribbon.RibbonSeparator
    Friend WithEvents btnWhatIf As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents menuGenerate As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents menuEdit As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents labNotLoaded As Microsoft.Office.Tools.Ribbon.RibbonLabel
    Friend WithEvents labDistNotLoaded As Microsoft.Office.Tools.Ribbon.RibbonLabel
    Friend WithEvents btnClean As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnMappingTool As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnReportingTrees As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnPublishing As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnSetupDistribution As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnConnect As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnServerSettings As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnSettings As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnRefreshAll As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnSaveToX3 As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents chkShowActionPanel As Microsoft.Office.Tools.Ribbon.RibbonCheckBox
    Friend WithEvents dropDownInsert As Microsoft.Office.Tools.Ribbon.RibbonDropDown
    Friend WithEvents dropDownDelete As Microsoft.Office.Tools.Ribbon.RibbonDropDown
    Friend WithEvents btnNewReport As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnExistingReport As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnSageIntelligenceSettings As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents menuFinancialReport As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents btnNewLayout As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnManageLayouts As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnShowTaskPane As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents menuReportTools As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents btnDrillDown As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnConnectTest As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnGetData As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnGetDocumentTest As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnSaveDocumentTest As Microsoft.Office.Tools.Ribbon.RibbonButton
End Class
