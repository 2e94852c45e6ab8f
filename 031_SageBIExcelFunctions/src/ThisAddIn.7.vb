' Holds per-workbook state for an Excel-DNA add-in in shared fields. The read-only Current
' properties first call EnsureWBLoaded, which compares Excel's active workbook with the cached one
' and calls WorkbookActivated when they differ. SetCurrentWBMemStore and SetCurrentWBAccSetManager
' fetch or create the cached MemStore and AccountSetManager for a workbook. The MemStore's load
' events feed the task pane's progress display, and HandleError reports failures in that pane or
' in a message box when no pane exists.
Imports Microsoft.VisualBasic.ApplicationServices
Imports ExcelDna.Integration
Imports ExcelDna.Integration.CustomUI
Imports Sage.BI.ExcelFunctions.Common
Imports Sage.BI.ExcelFunctions.JSONImportExportLayout
Imports Microsoft.Win32
Imports System.Reflection
Imports Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration
Imports Sage.BI.ExcelFunctions.MultiDimensionalExpressions
Imports Sage.BI.ExcelFunctions.MultiDimensionalExpressions.MDXServer

Partial Public Class ThisAddIn
    Implements IExcelAddIn

    ''' <summary>
    ''' These shared caches last as long as the add-in's process; mdictMemStores uses the key from
    ''' GetWorkbookMemStoreKey, while mdictAccSetManagers uses the bare workbook name.
    ''' </summary>
    Private Shared mdictITPS As New Dictionary(Of String, IntelligenceTaskPane)
    Private Shared mdictMemStores As New Dictionary(Of String, MemStore)
    Private Shared mdictTaskPanesForExcelSDIMode As New Dictionary(Of String, Tuple(Of CustomTaskPane, IntelligenceTaskPaneWinPhoneStyle))
    Private Shared mdictAccSetManagers As New Dictionary(Of String, AccountSetManager)
    Private Shared mlstRDAConfigFilePaths As New List(Of String)
    Private Shared mlstRDAConfigs As New List(Of RDAConfiguration)
    Private Shared mlstRDAConfigDefaultResourceFilePaths As New List(Of String)
    Private Shared mlstRDAConfigReportingTreeConfigurationClasses As New List(Of Type)
    Private Shared mlstMissingAccountsConfigurationClasses As New List(Of Type)
    Private Shared mdictRDAFunctionToConfigLookup As New Dictionary(Of String, RDAConfiguration)
    Private Shared mdictFunctionsPerConfig As New Dictionary(Of String, List(Of Reflection.MethodInfo))
    Private Shared mdictMulitpleVersionFunctions As New Dictionary(Of String, List(Of String))
    Private Shared mhstDeferLoadConfigs As New HashSet(Of String)
    Private Shared mlstRDAConfigNames As New List(Of String)
    Private Shared _currwbrdaconfigfilepath As String = ""
    Private Shared mblnHandledWorkbookActivate As Boolean = False
    Private Shared mblnShowTaskPaneMenuDone As Boolean = False
    Private Shared mdictWorkbooksToRecalculate As New Dictionary(Of String, List(Of String))
    Private Shared mdictLanguageMap As New Dictionary(Of Microsoft.Office.Core.MsoLanguageID, KeyValuePair(Of String, String))
    Private Shared mblnAutoLoadData As Boolean = True
    Private Shared mblnExcelUsingSDI As Boolean = False
    Private Delegate Function MultiVersionConfigWorkbookActivateDelegate() As Boolean

    Private Shared Function GetWorkbookMemStoreKey(workbook As Microsoft.Office.Interop.Excel.Workbook) As String
        ' If the workbook defines INFO_INSTANCE_NAME, that name's value is joined to the workbook
        ' name with a caret, so value V in Report.xlsx gives "V^Report.xlsx". Without the name the
        ' key is just "Report.xlsx".
        Dim mstrKey As String = ""
        If ExcelUtilities.DoesNameExistInWorkbook("INFO_INSTANCE_NAME", workbook) Then
            mstrKey = workbook.Names.Item("INFO_INSTANCE_NAME").Value
        End If
        mstrKey = mstrKey & If(String.IsNullOrEmpty(mstrKey), "", "^") & workbook.Name
        Return mstrKey
    End Function

    Private Shared Sub SetCurrentWBMemStore(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook)
        Dim mobjMemStore As MemStore = Nothing
        Dim strKey As String = GetWorkbookMemStoreKey(workbook)
        ' Load event handlers are attached only when a store is first created, so switching back
        ' to a workbook reuses its store without subscribing the handlers a second time.
        If Not mdictMemStores.TryGetValue(strKey, mobjMemStore) Then
            mobjMemStore = New MemStore(strKey, GetRDAConfigurationForWorkbook())
            mdictMemStores.Add(strKey, mobjMemStore)
            _currmemstore = mobjMemStore
            AddHandler _currmemstore.LoadStart, AddressOf LoadStart
            AddHandler _currmemstore.LoadProgress, AddressOf LoadProgress
            AddHandler _currmemstore.LoadComplete, AddressOf LoadEnd
            AddHandler _currmemstore.LoadError, AddressOf LoadError
            AddHandler _currmemstore.LoadWarning, AddressOf LoadWarning
        Else
            _currmemstore = mobjMemStore
        End If
        ' This runs on both paths, so the IPC server always gets the report database of the store
        ' just made current.
        IPCServer.SetMemDB(_currmemstore.ReportDB)
    End Sub

    Public Shared Sub LoadStart()
        ' Load events can arrive before the task pane exists, and each handler then does nothing.
        If _itp Is Nothing Then
            Exit Sub
        End If
        _itp.LoadingProgressStart()
    End Sub
    Public Shared Sub LoadProgress(ByVal percentage As Integer, ByVal status As String)
        If _itp Is Nothing Then
            Exit Sub
        End If
        _itp.UpdateLoadingProgress(percentage, status)
    End Sub

    Public Shared Sub LoadEnd()
        If _itp Is Nothing Then
            Exit Sub
        End If
        _itp.LoadingProgressComplete()
        ' The pane is shown once loading completes, after its progress display is closed.
        _itp.Show()

    End Sub

    Public Shared Sub LoadWarning(warning As String)
        If _itp Is Nothing Then
            Exit Sub
        End If
        _itp.ShowError(StringResourceTable.GetStringByResourceID("WARNING_TITLE", ","), warning)
    End Sub

    Public Shared Sub LoadError(ex As Exception, ByRef cancelExceptionBubble As Boolean)
        If _itp Is Nothing Then
            Exit Sub
        End If
        ' The caller's flag is set only for workbooks that pass IsSageExcelFunctionsWorkbook; for
        ' other workbooks it is left as received.
        If IsSageExcelFunctionsWorkbook(_currwb) Then
            cancelExceptionBubble = True 'Because the error handling mechanism for loadbydata has already shown the error in the task pane
        End If

        _itp.LoadingProgressError(ex)
    End Sub

    Private Shared Sub SetCurrentWBAccSetManager(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook)
        Dim mobjAccMngr As AccountSetManager = Nothing
        Dim strWbName As String = workbook.Name
        ' Managers are keyed by workbook name alone, so two open workbooks with the same name
        ' share one manager.
        If Not mdictAccSetManagers.TryGetValue(strWbName, mobjAccMngr) Then
            mobjAccMngr = New AccountSetManager(workbook)
            mdictAccSetManagers.Add(strWbName, mobjAccMngr)
            _curraccsetmanager = mobjAccMngr
        Else
            _curraccsetmanager = mobjAccMngr
        End If
    End Sub

    Friend Shared Sub EnsureWBLoaded()
        Dim mobjActiveWb As Object = _app.ActiveWorkbook
        Dim mobjCurrWb As Object = _currwb
        ' Both workbooks are held as Object so the test compares references. The workbook is
        ' resynced when nothing is cached yet or when the user has switched workbooks.
        If _currwb Is Nothing OrElse mobjCurrWb IsNot mobjActiveWb Then
            WorkbookActivated(_app.ActiveWorkbook, False)
        End If
    End Sub

    ''' <summary>
    ''' Each accessor below that calls EnsureWBLoaded returns state for the workbook that is active
    ''' at the time of the call, not merely the last one cached.
    ''' </summary>
    Friend Shared ReadOnly Property CurrentWBMemStore As MemStore
        Get
            EnsureWBLoaded()
            Return _currmemstore
        End Get
    End Property

    Friend Shared ReadOnly Property CurrentWBAccSetManager As AccountSetManager
        Get
            EnsureWBLoaded()
            Return _curraccsetmanager
        End Get
    End Property

    Friend Shared ReadOnly Property CurrentWorkbook As Microsoft.Office.Interop.Excel.Workbook
        Get
            EnsureWBLoaded()
            Return _currwb
        End Get
    End Property


    Friend Shared ReadOnly Property CurrentWorkbookIsValidForSageExcelFunctions As Boolean
        Get
            EnsureWBLoaded()
            Return _currwbisvalidforfunctions
        End Get
    End Property

    Friend Shared ReadOnly Property CurrentWorkbookRDAConfigFilePath As String
        Get
            ' Unlike the accessors above, this property and the two after it return the cached
            ' values without syncing to the active workbook first.
            Return _currwbrdaconfigfilepath
        End Get
    End Property

    Friend Shared ReadOnly Property CurrentWorkbookRDAReportingTreeConfigType As Type
        Get
            Return _currwbrdareportingtreeconfigtype
        End Get
    End Property

    Friend Shared ReadOnly Property CurrentWorkbookRDAMissingAccountsConfigType As Type
        Get
            Return _currwbrdamissingaccountsconfigtype
        End Get
    End Property

    Friend Shared Property AutoLoadData As Boolean
        Get
            Return mblnAutoLoadData
        End Get
        Set(value As Boolean)
            mblnAutoLoadData = value
        End Set
    End Property

    Friend Shared Function IsWorkbookLoaded(workbook As Microsoft.Office.Interop.Excel.Workbook) As Boolean
        Dim mobjwb As Object = _currwb
        ' This is a reference comparison with the cached workbook and does not sync it first.
        Return mobjwb Is workbook
    End Function
    Friend Shared Sub HandleError(ByVal err As Exception)
        ' We can't show a task pane if we haven't loaded the ExcelDNA CTP
        If _ctp IsNot Nothing AndAlso _itp IsNot Nothing Then
            ' The heading depends on the exception type; for out-of-memory errors the message body
            ' also comes from string resources instead of the exception.
            If TypeOf err Is DrillDownException Then
                _itp.ShowError(StringResourceTable.GetStringByResourceID("LABEL_DRILLDOWN_ERRORHEADING"), err.Message)
            ElseIf TypeOf err Is OutOfMemoryException Then
                _itp.ShowError(StringResourceTable.GetStringByResourceID("ERR_FUNCTIONERROR_EXCEL_OUTOFMEMORY_MESSAGE_TITLE", ""), StringResourceTable.GetStringByResourceID("ERR_FUNCTIONERROR_EXCEL_OUTOFMEMORY_MESSAGE", ""))
            Else
                _itp.ShowError(StringResourceTable.GetStringByResourceID("LABEL_UNHANDLEDERROR_TASKPANE_ERRORHEADING"), err.Message)
            End If
        Else
            ' The fallback message box includes the exception message through the resource lookup.
            Dim strMessage As String = StringResourceTable.GetStringByResourceID("ERROR_UNHANDLEDERROR", err.Message)
            MsgBox(strMessage, MsgBoxStyle.OkOnly, StringResourceTable.GetStringByResourceID("ERROR_TITLE_UNHANDLEDERROR"))
        End If
    End Sub

    Private Shared Sub InitialiseTrace()

    End Sub

    Friend Shared Sub Trace(ByVal message As String)

    End Sub

End Class
