' Starts the add-in inside Excel and holds the state its handlers share. Excel-DNA calls AutoOpen
' once on load. AutoOpen captures the Excel application object, runs the setup steps, and then
' wires workbook, sheet, window and right-click events to handlers. The Shared fields below track
' the current workbook, sheet, memory store and account set, so one set of this state exists per
' loaded add-in. _app stays Nothing until AutoOpen has run.
Imports ExcelDna.Integration
Imports Sage.BI.Data
Imports Sage.BI.ExcelFunctions.UI
Imports EXCEL = Microsoft.Office.Interop.Excel

Partial Public Class ThisAddIn
    Implements IExcelAddIn

    Private Const TRACE_MODE As Boolean = True

    Private Shared _ctp As ExcelDna.Integration.CustomUI.CustomTaskPane
    Private Shared _itp As IntelligenceTaskPaneWinPhoneStyle

    Private Const DRILLDOWN_MENU_ID_1_0 As String = "5b8ae128-7136-4b63-8a72-21076cde83c0"
    Private Const DRILLDOWN_MENU_ID As String = "b7a5bbf9-5eb0-4e9d-b770-7b3db7106048"
    Private Const SHOWTASKPANE_MENU_ID As String = "b7a5bbf9-5eb0-4e9d-b770-7b3db7106048"
    Private Const EXCEL_CELLCONTEXTMENU_COMMANDBAR_NAME As String = "Cell"
    Private Const EXCEL_TABLECONTEXTMENU_COMMANDBAR_NAME As String = "List Range Popup"
    Private Const RDA_VERSION As Integer = 2
    Private Const MISSING_ACCOUNTS_SHEETNAME As String = "Missing Accounts"

    Private Shared _curritp As MemStore
    Private Shared _currmemstore As MemStore
    Private Shared _curraccsetmanager As AccountSetManager
    Private Shared mstrRDAMultiVersionConfig_ActiveConfig As String
    Private Shared _app As EXCEL.Application
    Private Shared _currwb As EXCEL.Workbook
    ''' <summary>
    ''' Set by SheetActivated. It becomes Nothing when a chart sheet or another non-worksheet is
    ''' activated, because the event lambda uses TryCast.
    ''' </summary>
    Private Shared _currsheet As EXCEL.Worksheet
    Private Shared _currwbisvalidforfunctions As Boolean
    Private Shared _currwbready As Boolean
    Private Shared _currwbrdareportingtreeconfigtype As Type
    Private Shared _currwbrdamissingaccountsconfigtype As Type
    Private Shared mstrTraceFile As String
    Private Shared mBeforeGoodViewingHeightAutoScrollPos As System.Drawing.Point
    Private Shared mAfterGoodViewingHeight As System.Drawing.Point

    Dim _scrollBarTimer As New System.Windows.Forms.Timer

    Private Shared _MemoryReclaimed As Boolean

    ''' <summary>
    ''' Excel-DNA calls this when Excel loads the add-in: the language map, the plug-ins' functions (X.dll beside
    ''' X.rdaconfig), the memory monitor, the server the other add-in calls, Excel's events and, where Excel shows
    ''' all workbooks in one window (before Excel 2013), the one task pane.
    ''' </summary>
    Public Sub AutoOpen() _
               Implements IExcelAddIn.AutoOpen
        _app = CType(ExcelDnaUtil.Application, EXCEL.Application)
        ' Major version 15 is Excel 2013, the first version to give each workbook its own window.
        ' This flag decides whether the single shared task pane is set up at the end of AutoOpen.
        mblnExcelUsingSDI = GetExcelVersion(_app) >= 15
        SetupLanguageMap()
        SetDefaultLanguage()
        LoadReportingAssembliesAndTheirConfigurations()
        MemoryMonitor.Initialise()
        IPCServer.EnsureServerStarted()
        AddHandler _app.WorkbookOpen, AddressOf WorkbookOpened
        AddHandler _app.WorkbookActivate, Sub(wb As EXCEL.Workbook) WorkbookActivated(wb)
        AddHandler _app.SheetActivate, Sub(sh As Object) SheetActivated(TryCast(sh, EXCEL.Worksheet))
        AddHandler _app.WorkbookBeforeClose, AddressOf WorkbookBeforeClose
        AddHandler _app.SheetCalculate, Sub(sh As Object) SheetCalculated(TryCast(sh, EXCEL.Worksheet))
        AddHandler _app.WindowResize, AddressOf ExcelWindowResize
        ' Cancel is passed ByRef so that Sheet_BeforeRightClick can suppress Excel's own context
        ' menu for the clicked range.
        AddHandler _app.SheetBeforeRightClick, Sub(sh As Object, target As EXCEL.Range, ByRef cancel As Boolean) Sheet_BeforeRightClick(target, cancel)
        AddHandler _scrollBarTimer.Tick, AddressOf scrollBarTimer_Tick
        If Not mblnExcelUsingSDI Then
            SetupTaskPaneForExcelMDIMode()
        End If
    End Sub

    Private Shared Sub SheetActivated(ByVal sheet As EXCEL.Worksheet)
        _currsheet = sheet
    End Sub

    ''' <summary>
    ''' Excel-DNA calls this when the add-in is unloaded. Its body is empty, so the handlers
    ''' attached in AutoOpen are not detached here.
    ''' </summary>
    Public Sub AutoClose() _
               Implements IExcelAddIn.AutoClose

    End Sub

End Class
