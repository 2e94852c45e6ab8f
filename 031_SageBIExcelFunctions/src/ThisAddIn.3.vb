#Region "Imports directives"
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml
Imports Microsoft.Win32
Imports ADODB
Imports ExcelDna.Integration
Imports ExcelDna.Integration.CustomUI
Imports Office = Microsoft.Office.Core
Imports Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration
Imports Sage.BI.ExcelFunctions.RDAtoRDBridge

#End Region

Partial Public Class ThisAddIn
#Region "Private backing fields, arrays, lists and collections"


#End Region

#Region "Internal properties"


#End Region

#Region "Private Shared methods reading specified config files / setting / getting config settings etc"


    ' This small utility function uses Excel to get international values and
    ' replace special markers in the code with the international values
    Private Shared Function ReplaceI8NVariables(ByVal configXML As String) As String
        ' Input is returned unchanged when there is no Excel application object or the text is
        ' empty.
        Dim returnString As String = configXML
        If Not (_app Is Nothing) Then
            If Not String.IsNullOrEmpty(returnString) Then
                ' Every occurrence of the marker becomes Excel's current list separator, for
                ' example "," or ";", so config text can hold locale-correct argument separators.
                returnString = returnString.Replace("@@I8N_LISTSEPARATOR@@", _
                                                   _app.International(Microsoft.Office.Interop.Excel.XlApplicationInternational.xlListSeparator))
            End If
        End If
        Return returnString
    End Function

    ''' <summary>
    ''' Scans the folder once, DLL by DLL. A DLL is accepted only if both companion files exist, its
    ''' config loads, the assembly loads, and at least one direct subclass of FinancialReportingBase
    ''' declares a public static method marked ExcelFunction. Registration runs inside the loop, so
    ''' every config not held back is registered again each time a later DLL is accepted.
    ''' </summary>
    Private Shared Sub LoadReportingAssembliesAndTheirConfigurations()

        ' Reused for every DLL and cleared before each DLL's types are scanned.
        Dim reportingFunctions As List(Of MethodInfo) = New List(Of MethodInfo)

        Dim funcs As List(Of MethodInfo) = New List(Of MethodInfo)


        'Get the xlam plug-in's folder (using info for the executing assembly (this one!) which will be the xlam plug-in's assembly during runtime
        Dim thisassembly = New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        ' Sibling add-in DLLs are expected in this same folder.
        Dim strPluginsFolder As String = thisassembly.Directory.FullName

        ' From there, assume that any other xlam add-in's also installed there will be sitting in that same folder as well
        ' (I expect our plugins to follow this sort of RDA-Very-Special-Convention)
        Dim dllFilePaths() As String = System.IO.Directory.GetFiles(strPluginsFolder, "*.dll")
        ' With no DLLs there is nothing to register, and every list stays empty.
        If dllFilePaths Is Nothing Then Return
        If dllFilePaths.Length = 0 Then Return

        For Each strDllFilePath As String In dllFilePaths

            'For each
            ' 1. RDA add-in dll located in that plugins folder
            ' 2. xml config file for that RDA add-in dll located in that plugins folder
            ' 3. default resource file for RDA-specific string resources that go with the config file
            ' If:
            ' 1. The xml config file exists + can be loaded as a valid RDA configuration file
            ' 2. The add-in dll exists + can be loaded as an assembly
            ' 3. The dll actually contains one or more classes that derive from Sage.BI.ExcelFunctions.FinancialReportingBase
            '    and each class contains one or more methods that are built to be imported into Function mode using the
            '    ExcelFunction attribute
            ' Then register as an account source with all of the above items

            Dim strRDAConfigFilePath As String = strDllFilePath.Substring(0, strDllFilePath.Length - 3) + "rdaconfig"
            ' Dropping the last three characters keeps the dot, so "Reports.dll" yields
            ' "Reports.rdaconfig" and "Reports.dat".
            Dim strRDAConfigDefaultResourceFilePath As String = strDllFilePath.Substring(0, strDllFilePath.Length - 3) + "dat"

            ' Both companion files are required; otherwise the DLL is skipped without any message.
            If Not System.IO.File.Exists(strRDAConfigFilePath) Then Continue For
            If Not System.IO.File.Exists(strRDAConfigDefaultResourceFilePath) Then Continue For

            Dim rdaconfig As RDAConfiguration
            Try
                Dim strConfigXML As String = System.IO.File.ReadAllText(strRDAConfigFilePath)
                If System.IO.File.Exists(strRDAConfigDefaultResourceFilePath) Then
                    Dim fi = New System.IO.FileInfo(strRDAConfigDefaultResourceFilePath)
                    Dim strResourceName = fi.Name

                    Dim rldr As New StringResourceLoader
                    Dim strLanguage As String = GetLanguageCodeFromExcel()
                    ' The localized copy has the same file name inside a subfolder named after
                    ' Excel's language code.
                    Dim strLocaleStringResourceFilePath As String = IOUtilities.WrapPath(strPluginsFolder) + strLanguage + "\" + strResourceName
                    If System.IO.File.Exists(strLocaleStringResourceFilePath) Then
                        ' Found strings are loaded under the Excel language; otherwise the
                        ' folder's own .dat is loaded under "en".
                        IntegratedStringResourceTable.Load(strLanguage, rldr.GetStringsFromCSVResourceFile(strLocaleStringResourceFilePath))
                    Else
                        ' Load the default strings (we can assume that the 'en' locale always exists)
                        IntegratedStringResourceTable.Load("en", rldr.GetStringsFromCSVResourceFile(strRDAConfigDefaultResourceFilePath))
                    End If
                End If
                ' The resource table is loaded before this point so that template IDs in the
                ' config text can resolve.
                strConfigXML = System.IO.File.ReadAllText(strRDAConfigFilePath)
                ' Resource IDs are substituted first, then list-separator markers, so the parser
                ' only ever sees the final text.
                strConfigXML = IntegratedStringResourceTable.ReplaceTemplateStringResourceID(strConfigXML)
                strConfigXML = ReplaceI8NVariables(strConfigXML)
                rdaconfig = RDAConfiguration.LoadFromString(strConfigXML)
            Catch ex As Exception
                ' Any read, resource or parse failure is reported through HandleError with the
                ' file path and message, keeps the original as the inner exception, and skips this
                ' DLL.
                HandleError(New Exception("Couldn't load config file " + strRDAConfigFilePath + Chr(13) + Chr(10) + "Error: " + ex.Message, ex))
                Continue For
            End Try

            Dim rdaAddInDll As System.Reflection.Assembly
            Try
                ' A DLL that won't load as an assembly is only written to debug output, not
                ' reported to the user.
                rdaAddInDll = System.Reflection.Assembly.LoadFile(strDllFilePath)
            Catch ex As Exception
                Debug.WriteLine("PERFWATCHREPORTINGCONFIGS: skipping file " & strDllFilePath & " since we can't load it as an assembly.")
                Continue For
            End Try

            Dim strConfigName As String = New System.IO.FileInfo(strDllFilePath).Name
            ' "Reports.dll" becomes "Reports"; this name keys the per-config dictionaries and the
            ' defer set.
            strConfigName = strConfigName.Substring(0, strConfigName.Length - 4) ' Trim the '.dll' extension

            reportingFunctions.Clear()

            Dim classarray As Type() = rdaAddInDll.GetTypes

            Dim blnAppDomainLoaded = False
            Dim rtClass As Type = Nothing
            Dim maClass As Type = Nothing
            For Each assemblyClass As Type In classarray
                ' Only the first type implementing the interface, matched by simple interface
                ' name, is kept; it stays Nothing if no type implements it.
                If rtClass Is Nothing AndAlso Not assemblyClass.GetInterface(GetType(IReportingTreeConfiguration).Name) Is Nothing Then
                    rtClass = assemblyClass
                End If
                If maClass Is Nothing AndAlso Not assemblyClass.GetInterface(GetType(IMissingAccountsConfiguration).Name) Is Nothing Then
                    maClass = assemblyClass
                End If
                If Not assemblyClass.BaseType Is Nothing Then
                    ' The exact BaseType comparison matches only direct subclasses; a class
                    ' deriving from a subclass of FinancialReportingBase is not scanned.
                    If assemblyClass.BaseType Is GetType(FinancialReportingBase) Then
                        If Not blnAppDomainLoaded Then
                            ' The raw DLL bytes are loaded into the current AppDomain once per
                            ' DLL, on the first qualifying class.
                            System.AppDomain.CurrentDomain.Load(System.IO.File.ReadAllBytes(strDllFilePath))
                            blnAppDomainLoaded = True
                        End If

                        ' This code avoids attempting to load functions from classes
                        ' which are derivatives of FinancialReportingBase but do not actually
                        ' import any functions for use in Excel
                        Dim mis As MethodInfo() = assemblyClass.GetMethods(BindingFlags.DeclaredOnly Or _
                                                                           BindingFlags.Static Or _
                                                                           BindingFlags.Public)
                        For Each mi As MethodInfo In mis
                            ' Passing False means only attributes declared on the method itself
                            ' count.
                            Dim attributes() = mi.GetCustomAttributes(GetType(ExcelFunctionAttribute), False)
                            If Not attributes Is Nothing Then
                                If attributes.Length <> 0 Then
                                    reportingFunctions.Add(mi)
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            'Add functions to list and config to list
            If reportingFunctions.Count > 0 Then
                ' These six lists are appended together, so the same index addresses one DLL's
                ' entry in each of them.
                mlstRDAConfigNames.Add(strConfigName)
                mlstRDAConfigs.Add(rdaconfig)
                mlstRDAConfigFilePaths.Add(strRDAConfigFilePath)
                mlstRDAConfigDefaultResourceFilePaths.Add(strRDAConfigDefaultResourceFilePath)
                mlstRDAConfigReportingTreeConfigurationClasses.Add(rtClass)
                mlstMissingAccountsConfigurationClasses.Add(maClass)

                If Not mdictFunctionsPerConfig.ContainsKey(strConfigName) Then
                    mdictFunctionsPerConfig.Add(strConfigName, New List(Of MethodInfo))
                End If

                For Each mi As MethodInfo In reportingFunctions

                    Dim strRDAFunctionName As String = mi.Name
                    Dim ucaseRDAFunctionName As String = strRDAFunctionName.ToUpper

                    ' Each config's methods are gathered under its own name so the whole config
                    ' can later be registered in one call.
                    mdictFunctionsPerConfig(strConfigName).Add(mi)
                    ' The upper-cased key makes "GetBalance" and "GETBALANCE" the same function
                    ' for collision checks.
                    If Not mdictMulitpleVersionFunctions.ContainsKey(ucaseRDAFunctionName) Then
                        mdictMulitpleVersionFunctions.Add(ucaseRDAFunctionName, New List(Of String))
                    End If
                    mdictMulitpleVersionFunctions(ucaseRDAFunctionName).Add(strConfigName)

                    'If multiple configs have the same function name, flag those configs to defer their loading
                    'until later (so that the user can control which function is loaded)
                    If mdictMulitpleVersionFunctions(ucaseRDAFunctionName).Count > 1 Then
                        ' If config A declared FOO and config B now declares FOO too, the list is
                        ' {"A","B"}, its count is 2, and both A and B join the defer set.
                        For Each strConfigToDeferLoad As String In mdictMulitpleVersionFunctions(ucaseRDAFunctionName)
                            If Not mhstDeferLoadConfigs.Contains(strConfigToDeferLoad) Then
                                mhstDeferLoadConfigs.Add(strConfigToDeferLoad)
                            End If
                        Next
                    End If


                    ' The first config to declare a function name owns the lookup entry; later
                    ' duplicates never replace it.
                    If Not mdictRDAFunctionToConfigLookup.ContainsKey(ucaseRDAFunctionName) Then
                        mdictRDAFunctionToConfigLookup.Add(ucaseRDAFunctionName, rdaconfig)
                    End If
                Next

                ' Runs across every config gathered so far, not only the current DLL's config.
                For Each strConfigNameToLoad In mdictFunctionsPerConfig.Keys
                    'Do Not load configs which are present mulitple times until the multi versioning tasks panel does it.
                    If Not mhstDeferLoadConfigs.Contains(strConfigNameToLoad) Then
                        ExcelIntegration.RegisterMethods(mdictFunctionsPerConfig(strConfigNameToLoad))
                    End If
                Next

                'if RDA multi-versioning stuff is enabled, and we have a config name here that 
                'was flagged as something to defer-load... then, do the load now...
                Dim RDAConfigClient = New RDIPCClient()
                ' Asks RDIPCClient which config should be active; nothing more happens unless that
                ' name is in the defer set.
                Dim strMultiVersionConfigNameToActivate As String = RDAConfigClient.ReloadRDAAddIn_GetMultiVerConfigNameToActivate

                If mhstDeferLoadConfigs.Contains(strMultiVersionConfigNameToActivate) Then
                    If mdictFunctionsPerConfig.ContainsKey(strMultiVersionConfigNameToActivate) Then

                        ' Records the chosen config as active and registers only its methods,
                        ' leaving the other colliding configs unregistered.
                        mstrRDAMultiVersionConfig_ActiveConfig = strMultiVersionConfigNameToActivate
                        ExcelIntegration.RegisterMethods(mdictFunctionsPerConfig(strMultiVersionConfigNameToActivate))

                        If Not _app Is Nothing Then
                            If Not (_app.ActiveWorkbook Is Nothing) Then
                                Dim th As System.Threading.Thread
                                ' A separate thread is used because it has to wait until the task
                                ' pane exists; the activation itself is handed back through
                                ' Invoke.
                                th = New System.Threading.Thread(AddressOf BeginActivateTaskPaneForMultiVersionConfig)
                                th.Start()
                            End If
                        End If

                    End If
                End If
            End If


        Next

    End Sub

    ''' <summary>
    ''' Polls every 10 ms, with no time limit, until _ctp is assigned, then runs the activation
    ''' through _itp via Invoke.
    ''' </summary>
    Private Shared Function BeginActivateTaskPaneForMultiVersionConfig() As Boolean

        Do Until Not _ctp Is Nothing
            System.Threading.Thread.Sleep(10)
        Loop

        Invoke(New MultiVersionConfigWorkbookActivateDelegate(AddressOf ActivateTaskPaneForMultiVersionConfig))

        Return True
    End Function
    Private Shared Function ActivateTaskPaneForMultiVersionConfig() As Boolean
        ' Reruns activation for the active workbook with False, the same flag WorkbookOpened uses.
        WorkbookActivated(_app.ActiveWorkbook, False)
        Return True
    End Function


#End Region


#Region "Private/internal functions setting/getting/manipulating add-in UI state, and accessing UI controls/commandbars"

    ''' <summary>
    ''' The other add-in's popup is identified by this fixed caption together with an empty tag;
    ''' this add-in's own popup carries a tag, so the two never match each other.
    ''' </summary>
    Private Shared Function IsRDA1ShowTaskPaneThere() As Boolean
        Const RDA1_SHOWTASKPANE_CBL As String = "Report Designer Add-in"
        ' Only the top-level controls of the first command bar are searched; nested controls are
        ' not checked.
        For Each item In _app.CommandBars(1).Controls
            If item.Caption = RDA1_SHOWTASKPANE_CBL Then
                If TypeOf item Is Microsoft.Office.Core.CommandBarPopup Then
                    Dim itm As Microsoft.Office.Core.CommandBarPopup = DirectCast(item, Microsoft.Office.Core.CommandBarPopup)
                    If (itm.Tag Is Nothing) OrElse (itm.Tag = "") Then
                        Return True
                    End If
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Applies the requested visibility to every untagged popup carrying the caption, not only the
    ''' first one.
    ''' </summary>
    Private Shared Sub SetRDA1ShowTaskPaneMenuVisibilityIfItIsThere(ByVal visible As Boolean)
        Const RDA1_SHOWTASKPANE_CBL As String = "Report Designer Add-in"
        For Each item In _app.CommandBars(1).Controls
            If item.Caption = RDA1_SHOWTASKPANE_CBL Then
                If TypeOf item Is Microsoft.Office.Core.CommandBarPopup Then
                    Dim itm As Microsoft.Office.Core.CommandBarPopup = DirectCast(item, Microsoft.Office.Core.CommandBarPopup)
                    If (itm.Tag Is Nothing) OrElse (itm.Tag = "") Then
                        itm.Visible = visible
                    End If
                End If
            End If
        Next
    End Sub

    Private Shared Sub SetMyShowTaskPaneMenuVisibilityIfItIsThere(ByVal visible As Boolean)
        Const MY_SHOWTASKPANE_LBL As String = "LABEL_EXCEL_ADDINSMENU_RDA_TITLE"

        ' The caption comes from the resource table, so it matches only a popup created under the
        ' same language strings.
        Dim RDA_SHOWTASKPANE_CBL = StringResourceTable.GetStringByResourceID(MY_SHOWTASKPANE_LBL)
        For Each item In _app.CommandBars(1).Controls
            If item.Caption = RDA_SHOWTASKPANE_CBL Then
                If TypeOf item Is Microsoft.Office.Core.CommandBarPopup Then
                    Dim itm As Microsoft.Office.Core.CommandBarPopup = DirectCast(item, Microsoft.Office.Core.CommandBarPopup)
                    ' The tag must equal the one AddShowTaskPaneMenu assigns, which separates this
                    ' add-in's popup from one with the same caption.
                    If (Not itm.Tag Is Nothing) AndAlso (itm.Tag = "b7a5bbf9-5eb0-4e9d-b770-7b3db7106048") Then
                        itm.Visible = visible
                    End If
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Makes sure a single tagged popup exists, either by showing the one found or by creating a
    ''' new one with a show-task-pane button.
    ''' </summary>
    Private Shared Sub AddShowTaskPaneMenu()


        Dim foundExists As Boolean = False
        Dim RDA_SHOWTASKPANE_CBL = StringResourceTable.GetStringByResourceID("LABEL_EXCEL_ADDINSMENU_RDA_TITLE")

        Dim menuTagRDA2 = "b7a5bbf9-5eb0-4e9d-b770-7b3db7106048"

        For Each item In _app.CommandBars(1).Controls
            If item.Caption = RDA_SHOWTASKPANE_CBL Then
                If TypeOf item Is Microsoft.Office.Core.CommandBarPopup Then
                    Dim itm As Microsoft.Office.Core.CommandBarPopup = DirectCast(item, Microsoft.Office.Core.CommandBarPopup)
                    ' An untagged popup with the same caption belongs to another add-in and does
                    ' not count as found.
                    If (itm.Tag Is Nothing) OrElse (itm.Tag = "") Then
                        foundExists = False
                    ElseIf (Not itm.Tag Is Nothing) AndAlso (itm.Tag = menuTagRDA2) Then
                        foundExists = True
                        itm.Visible = True
                        ' Stops at the first tagged popup, after making it visible, so no second
                        ' popup is added.
                        Exit Sub
                    End If
                End If
            End If
        Next

        If Not foundExists Then

            ' The new popup is appended to the first command bar and tagged so the searches above
            ' can find it later.
            Dim sp As Microsoft.Office.Core.CommandBarPopup = _app.CommandBars(1).Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlPopup)
            sp.Caption = RDA_SHOWTASKPANE_CBL
            sp.Tag = menuTagRDA2

            Dim cb_sp As Microsoft.Office.Core.CommandBarButton = sp.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton)
            cb_sp.Caption = StringResourceTable.GetStringByResourceID("LABEL_EXCEL_ADDINSMENU_RDA_SHOWTASKPANE")
            ' The action names the public mnu_ShowTaskPane2 below by its name.
            cb_sp.OnAction = "mnu_ShowTaskPane2"
            Exit Sub

        End If


    End Sub

#End Region

#Region "Add-in Express Shims"

    ''' <summary>
    ''' Forwards the delegate to _itp.Invoke and returns its result, so _itp must already be set.
    ''' </summary>
    Public Shared Function Invoke(toInvoke As [Delegate]) As Object
        Dim retval = _itp.Invoke(toInvoke)
        Return retval
    End Function

    Public Shared Function Invoke2(toInvoke As [Delegate], arg As Object) As Object
        ' Wraps the single argument in a one-element array, as the argument list for the delegate.
        Dim retval = _itp.Invoke(toInvoke, New Object() {(arg)})
        Return retval
    End Function

#End Region

#Region "Excel events and event-handling-related methods"


    Public Shared Sub mnu_ShowTaskPane2()
        Try
            ' An invalid workbook gets an information message and nothing else.
            If Not CurrentWorkbookIsValidForSageExcelFunctions Then
                MsgBox(StringResourceTable.GetStringByResourceID("ERROR_SHOWTASKPANE_DATANOTVALID"), MsgBoxStyle.Information, StringResourceTable.GetStringByResourceID("ERROR_TITLE_SHOWTASKPANE_DATANOTVALID"))
                Return
            End If

            ' Only shows an existing hidden pane; when _ctp is Nothing nothing happens.
            If Not _ctp Is Nothing AndAlso Not _ctp.Visible Then
                _ctp.Visible = True
            End If
        Catch ex As Exception
            ' Errors are shown in a message box instead of being passed back to Excel.
            MsgBox(ex.Message, , StringResourceTable.GetStringByResourceID("ERROR_TITLE_SHOWTASKPANE_UNHANDLEDERROR"))
        End Try
    End Sub

    ''' <summary>
    ''' Forces a reload: the workbook's cached store is dropped and _currwb is cleared, so
    ''' WorkbookActivated with True treats the workbook as new. The key and workbook are captured
    ''' before _currwb is cleared.
    ''' </summary>
    Public Shared Sub StartManualDataLoad()
        Dim key As String = GetWorkbookMemStoreKey(CurrentWorkbook)
        Dim wb As Object = CurrentWorkbook

        If mdictMemStores.ContainsKey(key) Then
            mdictMemStores.Remove(key)
        End If
        _currwb = Nothing

        WorkbookActivated(wb, True)

    End Sub

    ''' <summary>
    ''' Acts as a one-shot request, consumed and reset by SheetCalculated.
    ''' </summary>
    Friend Shared Property MemoryReclaimed() As Boolean
        Get
            Return _MemoryReclaimed
        End Get
        Set(value As Boolean)
            _MemoryReclaimed = value
        End Set
    End Property

    Private Sub SheetCalculated(ByVal sh As Microsoft.Office.Interop.Excel.Worksheet)

        If Not sh.Parent Is Nothing Then
            If TypeOf sh.Parent Is Microsoft.Office.Interop.Excel.Workbook Then
                ' Each time the flag is set, one garbage collection runs on the next sheet
                ' calculation, and the flag is then cleared.
                If MemoryReclaimed Then
                    GC.Collect() 'Reclaim memory if there was an Excel Error before
                    MemoryReclaimed = False
                End If

                Dim wb As Microsoft.Office.Interop.Excel.Workbook = CType(sh.Parent, Microsoft.Office.Interop.Excel.Workbook)

                Dim _IsRecalculating As Boolean = False

                ' When the recalculated workbook isn't the active one, the sheet name is queued
                ' under the workbook name, at most once. For example, Sheet1 of an inactive Book2
                ' recalculated twice gives the list {"Sheet1"}.
                If Not _app.ActiveWorkbook Is wb Then
                    'Is currently recalculating a sheet that is not visible in the window

                    For Each innerbook As Microsoft.Office.Interop.Excel.Workbook In _app.Workbooks
                        ' The queue is keyed by workbook name, so a workbook is recognized only if
                        ' an open workbook has that exact name.
                        If innerbook.Name = wb.Name Then
                            Dim bookWorksheetList As List(Of String) = Nothing
                            _IsRecalculating = True

                            'add sheetname to list
                            If Not mdictWorkbooksToRecalculate.ContainsKey(wb.Name) Then
                                bookWorksheetList = New List(Of String)
                                mdictWorkbooksToRecalculate.Add(wb.Name, bookWorksheetList)
                            End If
                            'exit if this sheet has already been added
                            bookWorksheetList = mdictWorkbooksToRecalculate(wb.Name)
                            If bookWorksheetList.Contains(sh.Name) Then
                                Exit Sub
                            Else
                                bookWorksheetList.Add(sh.Name)
                                Exit Sub
                            End If

                        End If
                    Next

                Else

                    'Is open in the current window
                    Dim bookWorksheetList As List(Of String) = Nothing

                    ' When the workbook is active, the sheet's pending entry is removed; the
                    ' workbook's list remains, even if empty.
                    If mdictWorkbooksToRecalculate.TryGetValue(wb.Name, bookWorksheetList) Then
                        If bookWorksheetList.Contains(sh.Name) Then
                            bookWorksheetList.Remove(sh.Name)
                        End If
                    End If

                End If

            End If
        End If

    End Sub

    Private Sub ExcelWindowResize(ByVal wb As Microsoft.Office.Interop.Excel.Workbook, ByVal wn As Microsoft.Office.Interop.Excel.Window)


        If Not (_ctp Is Nothing) Then
            If Not _ctp.ContentControl Is Nothing Then
                ' Reuses the panel's size-change handler, passing the content control as sender
                ' and no event arguments.
                pnl_SizeChanged(_ctp.ContentControl, Nothing)
            End If
        End If


    End Sub

    ''' <summary>
    ''' In SDI mode there is one cached pane per Excel window. The result is Nothing when SDI is
    ''' off, no window is found, or nothing is cached for that window.
    ''' </summary>
    Private Shared Function GetTaskpaneForCurrentWorkbookForExcelSDIMode(workbook As Microsoft.Office.Interop.Excel.Workbook) As Tuple(Of CustomTaskPane, IntelligenceTaskPaneWinPhoneStyle)

        If Not mblnExcelUsingSDI Then
            Return Nothing
        End If

        Dim key = GetTaskPaneStoreKey(workbook)
        Dim retval As Tuple(Of CustomTaskPane, IntelligenceTaskPaneWinPhoneStyle) = Nothing
        If Not String.IsNullOrEmpty(key) Then
            mdictTaskPanesForExcelSDIMode.TryGetValue(key, retval)
        End If
        Return retval
    End Function

    ''' <summary>
    ''' The key is the window handle as text, for example "132456"; it is "" when no window is
    ''' found.
    ''' </summary>
    Private Shared Function GetTaskPaneStoreKey(workbook As Microsoft.Office.Interop.Excel.Workbook) As String

        Dim retval As String = ""
        Dim wn As Object = GetWindowForWorkbookForExcelSDIMode(workbook)

        If Not (wn Is Nothing) Then
            retval &= wn.hwnd
        End If
        Return retval.ToUpper()
    End Function

    ''' <summary>
    ''' If the active window's caption differs from the workbook name, Interactive is forced on
    ''' briefly, ActiveWindow is read again, and the previous Interactive value is restored. Either
    ''' way the active window is returned, possibly Nothing.
    ''' </summary>
    Private Shared Function GetWindowForWorkbookForExcelSDIMode(workbook As Microsoft.Office.Interop.Excel.Workbook) As Object
        Dim wn As Object

        wn = _app.ActiveWindow
        If Not _app.ActiveWindow Is Nothing Then
            If _app.ActiveWindow.Caption <> workbook.Name Then
                Dim blnInteractive As Boolean = _app.Interactive
                _app.Interactive = True
                wn = _app.ActiveWindow
                _app.Interactive = blnInteractive
            End If
        End If
        Return wn

    End Function

    ''' <summary>
    ''' Creates and caches a pane the first time a window is seen, then makes that pane current. It
    ''' does nothing when SDI is off or no window is found.
    ''' </summary>
    Private Shared Sub SetTaskPaneForCurrentWorkbookForExcelSDIMode(workbook As Microsoft.Office.Interop.Excel.Workbook)
        If Not mblnExcelUsingSDI Then
            Return
        End If

        Dim tp = GetTaskpaneForCurrentWorkbookForExcelSDIMode(workbook)
        If tp Is Nothing Then
            Dim wn = GetWindowForWorkbookForExcelSDIMode(workbook)
            If Not wn Is Nothing Then
                tp = CreateTaskPane(wn)
                ' Cached under the same window-handle key that the lookup in
                ' GetTaskpaneForCurrentWorkbookForExcelSDIMode uses.
                mdictTaskPanesForExcelSDIMode.Add(GetTaskPaneStoreKey(workbook), tp)
            End If
        End If

        If Not tp Is Nothing Then
            ' Switching these two fields redirects Invoke, mnu_ShowTaskPane2 and the resize
            ' handling to this window's pane.
            _ctp = tp.Item1
            _itp = tp.Item2
        End If
    End Sub

    Public Shared Sub Sheet_BeforeRightClick(ByVal range As Microsoft.Office.Interop.Excel.Range, ByRef Cancel As Boolean)
        ' Excel's own context menu is never cancelled; the legacy drill-down menu is only hidden
        ' when the workbook is valid.
        Cancel = False


        If CurrentWorkbookIsValidForSageExcelFunctions Then
            SetLegacyBIDrillDownMenuVisibilityIfExists(False)
        End If

    End Sub

    Public Shared Sub WorkbookOpened(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook)
        If Not workbook Is Nothing Then
            If Not workbook.ActiveSheet Is Nothing Then
                ' The active sheet is handled before the workbook activation.
                SheetActivated(CType(workbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet))
            End If
        End If

        ' Called even when workbook is Nothing.
        WorkbookActivated(workbook, False)

    End Sub
#End Region

#Region "Private shared methods finding matching configs/templates/data given specific dims in given wb"


    ''' <summary>
    ''' Returns the first config, in load order, whose data model matches _currwb by either check,
    ''' or Nothing if none does.
    ''' </summary>
    Private Shared Function GetRDAConfigurationForWorkbook() As RDAConfiguration

        For Each cfg In mlstRDAConfigs
            Dim infoObj As ExcelFunctionsWorkbookInfo = New ExcelFunctionsWorkbookInfo(_currwb, cfg.DataModel)
            If infoObj.HasSheetDataForAllDataModelTables() Then Return cfg
            If infoObj.IsValidForExcelFunctions Then Return cfg
        Next
        'No Matching Config
        Return Nothing
    End Function
#End Region


#Region "Public internal methods getting/setting UI state or getting extra information/context"

    Friend Shared Function GetRDAConfigurationForRDAFunctionName(ByVal functionName As String) As RDAConfiguration
        Dim retval As RDAConfiguration = Nothing
        If Not String.IsNullOrEmpty(functionName) Then
            Dim ucaseFunctionName As String = functionName.ToUpper()
            ' Lookup is case-insensitive through upper-casing and returns the first config that
            ' declared the name. The result is Nothing for an empty or unknown name.
            mdictRDAFunctionToConfigLookup.TryGetValue(ucaseFunctionName, retval)
        End If
        Return retval
    End Function

    Friend Shared Function GetCurrentRDAConfigFilePath() As String
        If Not _currwbisvalidforfunctions Then
            Return ""
        Else
            ' The current store's config position in mlstRDAConfigs picks the matching path from
            ' the parallel list.
            Dim idx As Integer = mlstRDAConfigs.IndexOf(CurrentWBMemStore.Config)
            Dim retpath As String = mlstRDAConfigFilePaths(idx)
            Return retpath
        End If
    End Function

    Friend Shared Function GetCurrentRDAReportingTreeConfigType() As Type
        If Not _currwbisvalidforfunctions Then
            Return Nothing
        Else
            ' Same index lookup; the type is Nothing when the DLL had no class implementing
            ' IReportingTreeConfiguration.
            Dim idx As Integer = mlstRDAConfigs.IndexOf(CurrentWBMemStore.Config)
            Dim typ As Type = mlstRDAConfigReportingTreeConfigurationClasses(idx)
            Return typ
        End If

    End Function


    Friend Shared Function GetCurrentRDAMissingAccountsConfigType() As Type
        If Not _currwbisvalidforfunctions Then
            Return Nothing
        Else
            ' Same index lookup; the type is Nothing when the DLL had no class implementing
            ' IMissingAccountsConfiguration.
            Dim idx As Integer = mlstRDAConfigs.IndexOf(CurrentWBMemStore.Config)
            Dim typ As Type = mlstMissingAccountsConfigurationClasses(idx)
            Return typ
        End If

    End Function


#End Region


#Region "Public methods that are invoked by taskpane buttons - but need to run continually on the main UI thread"



#End Region


#Region "Private/internal access to 'current' workbook"



    Friend Shared Function GetRunningThread() As System.Threading.Thread
        ' Returns whichever thread makes the call; nothing is cached.
        Dim td As System.Threading.Thread = System.Threading.Thread.CurrentThread
        Return td
    End Function

#End Region


End Class
