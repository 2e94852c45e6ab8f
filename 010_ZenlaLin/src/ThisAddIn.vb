Option Strict Off
Option Explicit On

Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Collections.Generic
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.IO
Imports Microsoft.Office.Tools.Ribbon
Imports System.Xaml
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports ExcelGenieEvdaviaAddin
Imports System.Globalization
Imports Evdavia.NET.Integration.Interfaces
Imports Evdavia.XLBI

Partial Public Class ThisAddIn

    ''' <summary>
    ''' Shared en-US culture object, reachable through the class itself rather than through an
    ''' add-in instance.
    ''' </summary>
    Public Shared _US_Culture As CultureInfo = CultureInfo.GetCultureInfo("en-US")

    ''' <summary>
    ''' Integrator list read in four places: RunStartupChecks notifies each entry after every check,
    ''' LoadEOMIntegrationSettings searches it by GUID, UpdateIntegrationLayouts pushes layout lists
    ''' to it, and shutdown walks it. It is expected to be assigned before any workbook event
    ''' reaches RunStartupChecks.
    ''' </summary>
    Private _objBridges As System.Collections.Generic.List(Of IExcelIntegrator)
    ''' <summary>
    ''' RunStartupChecks resets this to False on every pass. It becomes True only when the active
    ''' workbook defines the EOM_INTEGRATION_GUID name. While True, the help and resource loaders
    ''' take the language from LanguageCode instead of from Excel or GetLanguageCode.
    ''' </summary>
    Private _isExcelOnlyMode As Boolean
    Private _currentIntegrationGUID As String
    ''' <summary>
    ''' RunStartupChecks starts each pass with True. A matching integrator may then set it False,
    ''' and that value decides whether Tab1 is shown.
    ''' </summary>
    Private _showBITools As Boolean
    ''' <summary>
    ''' Set from the matching integrator in LoadEOMIntegrationSettings. If no integrator matches, it
    ''' keeps whatever value it held before.
    ''' </summary>
    Private _languageCode As String

    Public Property ExcelBridges() As System.Collections.Generic.List(Of IExcelIntegrator)
        Get
            Return _objBridges
        End Get
        Set(value As System.Collections.Generic.List(Of IExcelIntegrator))
            _objBridges = value
        End Set
    End Property

    Public Property IsExcelOnlyMode() As Boolean
        Get
            Return _isExcelOnlyMode
        End Get
        Set(value As Boolean)
            _isExcelOnlyMode = value
        End Set
    End Property

    Public Property CurrentIntegrationGUID() As String
        Get
            Return _currentIntegrationGUID
        End Get
        Set(value As String)
            _currentIntegrationGUID = value
        End Set
    End Property

    Public Property ShowBITools() As Boolean
        Get
            Return _showBITools
        End Get
        Set(value As Boolean)
            _showBITools = value
        End Set
    End Property

    Public Property LanguageCode() As String
        Get
            Return _languageCode
        End Get
        Set(value As String)
            _languageCode = value
        End Set
    End Property

    ''' <summary>
    ''' These four column settings are filled from the theme dictionary keys of the same names in
    ''' AttemptLoadTheme. A missing or empty key leaves the previous value in place, so values can
    ''' carry over from an earlier theme.
    ''' </summary>
    Private _ColumnToApplyMatchRuleTo As String
    Private _ColumnToSimpleFilterForValue As String
    Private _ColumnToDescribeAccount As String
    ''' <summary>
    ''' After a successful theme parse this is never Nothing. It holds the ';'-separated entries, or
    ''' a zero-length array when the key is blank or "[NONE]".
    ''' </summary>
    Private _OtherDisplayColumnsInDesignMode As String()

    Public Property ColumnToApplyMatchRuleTo() As String
        Get
            Return _ColumnToApplyMatchRuleTo
        End Get
        Set(value As String)
            _ColumnToApplyMatchRuleTo = value
        End Set
    End Property

    Public Property ColumnToSimpleFilterForValue() As String
        Get
            Return _ColumnToSimpleFilterForValue
        End Get
        Set(value As String)
            _ColumnToSimpleFilterForValue = value
        End Set
    End Property

    Public Property ColumnToDescribeAccount() As String
        Get
            Return _ColumnToDescribeAccount
        End Get
        Set(value As String)
            _ColumnToDescribeAccount = value
        End Set
    End Property

    Public Property OtherDisplayColumnsInDesignMode() As String()
        Get
            Return _OtherDisplayColumnsInDesignMode
        End Get
        Set(value As String())
            _OtherDisplayColumnsInDesignMode = value
        End Set
    End Property

    ''' <summary>
    ''' ShowPopup uses these to size the popup. PositionPopup uses them to place it from the right
    ''' and bottom edges.
    ''' </summary>
    Private Const PopupWidth As Double = 122
    Private Const PopupHeight As Double = 122

    Private cmdbar As CommandBarPopup
    Private cmdbarbtn As CommandBarButton
    ''' <summary>
    ''' Created by AddDrillDownMenuItemToContextMenu and shown or hidden per workbook. Every
    ''' visibility change is wrapped in its own Try because the button may not exist yet.
    ''' </summary>
    Private btnContextMenuDrillDown As CommandBarButton

    ''' <summary>
    ''' ShowPopup assigns this field and PositionPopup reads it, so ShowPopup must assign it before
    ''' positioning.
    ''' </summary>
    Dim fmPopup As fmPopup
    ''' <summary>
    ''' When a loaded workbook closes, App_Workbook_BeforeClose flags both wizard forms with
    ''' MustClose and then closes them.
    ''' </summary>
    Public mainWizard As fmWizard
    Public mainWizardMetro As fmWizardMetro

    Private gBlnThemeLoaded As Boolean
    Private gStrThemeName As String
    Private gStrThemePath As String
    Private gStrThemeBasePath As String
    ''' <summary>
    ''' Holds the executable path for which the theme was last loaded. RunStartupChecks skips the
    ''' reload when the path is unchanged, and UnloadTheme clears it so the next workbook reloads.
    ''' </summary>
    Private gStrRangeValue As String
    Private gStrWorkbookName As String
    ''' <summary>
    ''' Set from Application.Hwnd, which is Excel's main window handle, so every workbook in the
    ''' same Excel process gets the same number.
    ''' </summary>
    Private gIntWorkbookHandle As Integer
    Private gStrHelpFilename As String
    Private gStrHelpFilenameMetro As String
    Private gStrHelpPageUrl As String
    Private gStrConfigFileName As String
    Private blnIsX3Mode As Boolean
    Private blnIsX3Connected As Boolean
    Private gBlnReportLayoutActive As Boolean
    Private gBlnEditTreeOpen As Boolean
    Private gHwndEditTreeHwnd As IntPtr
    Private gBlnEditInstructionsOpen As Boolean
    Private gHwndEditInstructionsHwnd As IntPtr
    Private gBlnDistSettingsOpen As Boolean
    Private gHwndDistSettingsHwnd As IntPtr
    Private gStrGenieNotLicensedText As String
    Private gBlnUsePeriodInsteadOfMonth As Boolean
    Private gBlnReportingTreesAvailable As Boolean
    Private gBlnPublishingAvailable As Boolean
    ''' <summary>
    ''' List of layout names kept for other code.
    ''' </summary>
    Private gLstLayoutsList As List(Of String)
    Private blnIsDevMode As Boolean
    Private blnNewReportWorkflow As Boolean

    ''' <summary>
    ''' The Dispatcher property returns this, and the shared Invoke helper marshals delegates
    ''' through it.
    ''' </summary>
    Private _dispatcher As Dispatcher

    ''' <summary>
    ''' Takes a window handle and returns, through the ByRef argument, the id of the process that
    ''' owns it. The pipe-name properties use that id.
    ''' </summary>
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hWnd As Integer, ByRef lpdwProcessId As IntPtr) As IntPtr

    Public Property ThemeLoaded() As Boolean
        Get
            Return gBlnThemeLoaded
        End Get
        Set(ByVal value As Boolean)
            gBlnThemeLoaded = value
        End Set
    End Property

    Public Property ThemeName() As String
        Get
            Return gStrThemeName
        End Get
        Set(ByVal value As String)
            gStrThemeName = value
        End Set
    End Property

    Public Property ThemePath() As String
        Get
            Return gStrThemePath
        End Get
        Set(ByVal value As String)
            gStrThemePath = value
        End Set
    End Property

    Public Property ThemeBasePath() As String
        Get
            Return gStrThemeBasePath
        End Get
        Set(ByVal value As String)
            gStrThemeBasePath = value
        End Set
    End Property

    Public Property RangeValue() As String
        Get
            Return gStrRangeValue
        End Get
        Set(ByVal value As String)
            gStrRangeValue = value
        End Set
    End Property

    Public Property WorkbookName() As String
        Get
            Return gStrWorkbookName
        End Get
        Set(ByVal value As String)
            gStrWorkbookName = value
        End Set
    End Property

    Public Property WorkbookHandle() As Integer
        Get
            Return gIntWorkbookHandle
        End Get
        Set(ByVal value As Integer)
            gIntWorkbookHandle = value
        End Set
    End Property

    Public Property HelpFilePath() As String
        Get
            Return gStrHelpFilename
        End Get
        Set(ByVal value As String)
            gStrHelpFilename = value
        End Set
    End Property

    Public Property HelpFilePathMetro() As String
        Get
            Return gStrHelpFilenameMetro
        End Get
        Set(ByVal value As String)
            gStrHelpFilenameMetro = value
        End Set
    End Property
    Public Property HelpPageUrl() As String
        Get
            If gStrHelpPageUrl.Length > 0 Then
                If gStrHelpPageUrl.StartsWith("www", StringComparison.Ordinal) Then
                    Return "http://" & gStrHelpPageUrl
                Else
                    Return gStrHelpPageUrl
                End If
            Else
                Return gStrHelpPageUrl
            End If
        End Get
        Set(ByVal value As String)
            If value.StartsWith("www", StringComparison.Ordinal) Then
                gStrHelpPageUrl = "http://" & value
            Else
                gStrHelpPageUrl = value
            End If
        End Set
    End Property

    Public Property ConfigFilePath() As String
        Get
            Return gStrConfigFileName
        End Get
        Set(ByVal value As String)
            gStrConfigFileName = value
        End Set
    End Property

    Public Property IsX3Mode() As Boolean
        Get
            Return blnIsX3Mode
        End Get
        Set(ByVal value As Boolean)
            blnIsX3Mode = value
        End Set
    End Property

    Public Property IsX3Connected() As Boolean
        Get
            Return blnIsX3Connected
        End Get
        Set(ByVal value As Boolean)
            blnIsX3Connected = value
        End Set
    End Property


    Public Property ReportLayoutActive() As Boolean
        Get
            Return gBlnReportLayoutActive
        End Get
        Set(ByVal value As Boolean)
            gBlnReportLayoutActive = value
        End Set
    End Property

    Public Property EditTreeOpen() As Boolean
        Get
            Return gBlnEditTreeOpen
        End Get
        Set(ByVal value As Boolean)
            gBlnEditTreeOpen = value
        End Set
    End Property

    Public Property EditTreeHwnd() As IntPtr
        Get
            Return gHwndEditTreeHwnd
        End Get
        Set(ByVal value As IntPtr)
            gHwndEditTreeHwnd = value
        End Set
    End Property

    Public Property EditInstructionsOpen() As Boolean
        Get
            Return gBlnEditInstructionsOpen
        End Get
        Set(ByVal value As Boolean)
            gBlnEditInstructionsOpen = value
        End Set
    End Property

    Public Property EditInstructionsHwnd() As IntPtr
        Get
            Return gHwndEditInstructionsHwnd
        End Get
        Set(ByVal value As IntPtr)
            gHwndEditInstructionsHwnd = value
        End Set
    End Property

    Public Property DistSettingsOpen() As Boolean
        Get
            Return gBlnDistSettingsOpen
        End Get
        Set(ByVal value As Boolean)
            gBlnDistSettingsOpen = value
        End Set
    End Property

    Public Property DistSettingsHwnd() As IntPtr
        Get
            Return gHwndDistSettingsHwnd
        End Get
        Set(ByVal value As IntPtr)
            gHwndDistSettingsHwnd = value
        End Set
    End Property

    Public Property GenieNotLicensedText() As String
        Get
            Return gStrGenieNotLicensedText
        End Get
        Set(ByVal value As String)
            gStrGenieNotLicensedText = value
        End Set
    End Property

    Public Property UsePeriodInsteadOfMonth() As Boolean
        Get
            Return gBlnUsePeriodInsteadOfMonth
        End Get
        Set(ByVal value As Boolean)
            gBlnUsePeriodInsteadOfMonth = value
        End Set
    End Property

    Public Property ReportingTreesAvailable() As Boolean
        Get
            Return gBlnReportingTreesAvailable
        End Get
        Set(ByVal value As Boolean)
            gBlnReportingTreesAvailable = value
        End Set
    End Property

    Public Property PublishingAvailable() As Boolean
        Get
            Return gBlnPublishingAvailable
        End Get
        Set(ByVal value As Boolean)
            gBlnPublishingAvailable = value
        End Set
    End Property

    Public Property LayoutsList() As List(Of String)
        Get
            Return gLstLayoutsList
        End Get
        Set(ByVal value As List(Of String))
            gLstLayoutsList = value
        End Set
    End Property

    Public Property IsDevMode() As Boolean
        Get
            Return blnIsDevMode
        End Get
        Set(ByVal value As Boolean)
            blnIsDevMode = value
        End Set
    End Property

    Public Property NewReportWorkflow() As Boolean
        Get
            Return blnNewReportWorkflow
        End Get
        Set(ByVal value As Boolean)
            blnNewReportWorkflow = value
        End Set
    End Property

    ''' <summary>
    ''' Derives the theme folder from an executable-path name value and loads the first .xaml
    ''' ResourceDictionary found there. That dictionary drives the launch button image, three
    ''' feature flags and the column settings. Example: ="C:\App\Bin\tool.exe" loses its quotes and
    ''' '=' to give C:\App\Bin\tool.exe, is cut at the last backslash to C:\App\Bin, and becomes
    ''' C:\App\Bin\BIRES\SKIN\. A path without any backslash makes Substring throw, which the outer
    ''' Catch turns into a False result.
    ''' </summary>
    Private Function AttemptLoadTheme(ByVal Path As String) As Boolean
        Dim blnIsThemeFound As Boolean

        Try
            Dim lstStrFiles() As String

            ' All three flags are cleared first, so a missing folder, a missing theme or a failed
            ' parse leaves period labels, reporting trees and publishing switched off.
            UsePeriodInsteadOfMonth = False
            ReportingTreesAvailable = False
            PublishingAvailable = False

            If Not String.IsNullOrEmpty(Path) Then
                ' Every '=' is removed, not only the leading formula sign, so a folder name
                ' containing '=' would be altered.
                Path = Path.Replace("""", "")
                Path = Path.Replace("=", "")
                Path = Path.Substring(0, Path.LastIndexOf("\"))
                Path = Path & "\BIRES\SKIN\"

                If Directory.Exists(Path) Then

                    ' Only the first file returned by GetFiles is used. When several .xaml files
                    ' exist, this code does not sort them, so which one is chosen is not fixed
                    ' here.
                    lstStrFiles = Directory.GetFiles(Path, "*.xaml")
                    If lstStrFiles.Count > 0 Then
                        ThemeName = GetFileNameFromPath(lstStrFiles(0))
                        ThemePath = lstStrFiles(0)
                        ThemeBasePath = Path
                        ' ThemeLoaded is set before parsing starts. If parsing fails, the inner
                        ' Catch swallows the error, so ThemeLoaded and the return value still
                        ' report success, and settings after the failing key keep their earlier
                        ' values.
                        ThemeLoaded = True
                        Dim fs As FileStream = Nothing
                        Try
                            fs = New FileStream(ThemePath, FileMode.Open, FileAccess.Read)

                            Dim RD As System.Windows.ResourceDictionary
                            ' XamlReader.Load builds the object tree from the stream. The cast
                            ' throws if the root element is not a ResourceDictionary, and that
                            ' exception lands in the inner Catch.
                            RD = CType(System.Windows.Markup.XamlReader.Load(fs), System.Windows.ResourceDictionary)

                            Dim strDesignerColumn As String = ""
                            Dim strFilterColumn As String = ""
                            Dim strAccountColumn As String = ""

                            'Load Ribbon Custom Button Image
                            Dim strLaunchButtonImageFilename As String
                            ' ResourceDictionary returns Nothing for a missing key. In that case
                            ' the combined path below names the folder itself, File.Exists returns
                            ' False, and the no-image branch runs.
                            strLaunchButtonImageFilename = CStr(RD.Item("LaunchButtonImageFileName"))
                            If File.Exists(Path & strLaunchButtonImageFilename) Then
                                Globals.Ribbons.EvdaviaRibbon.btnLaunchWizard.Image = GetImageFile(Path, strLaunchButtonImageFilename)
                            Else
                                ' Without an image, the launch button drops to regular size and
                                ' shows its label only.
                                Globals.Ribbons.EvdaviaRibbon.btnLaunchWizard.ControlSize = RibbonControlSize.RibbonControlSizeRegular
                                Globals.Ribbons.EvdaviaRibbon.btnLaunchWizard.Image = Nothing
                                Globals.Ribbons.EvdaviaRibbon.btnLaunchWizard.ShowImage = False
                            End If

                            Dim strUsePeriodInsteadOfMonth As String = CStr(RD.Item("UsePeriodInsteadOfMonth"))
                            If Not String.IsNullOrEmpty(strUsePeriodInsteadOfMonth) Then
                                ' The comparison is case-insensitive against "TRUE" only. "true"
                                ' or "True" give True, while any other non-empty text such as
                                ' "yes" or "1" gives False. An empty or missing key leaves the
                                ' False set at the top.
                                UsePeriodInsteadOfMonth = IIf(strUsePeriodInsteadOfMonth.ToUpper = "TRUE", True, False)
                            End If

                            Dim strUseReportingTrees As String = CStr(RD.Item("UseReportingTrees"))
                            If Not String.IsNullOrEmpty(strUseReportingTrees) Then
                                ReportingTreesAvailable = IIf(strUseReportingTrees.ToUpper = "TRUE", True, False)
                            End If

                            Dim strUsePublishing As String = CStr(RD.Item("UsePublishing"))
                            If Not String.IsNullOrEmpty(strUsePublishing) Then
                                PublishingAvailable = IIf(strUsePublishing.ToUpper = "TRUE", True, False)
                            End If

                            ' The column setting is overwritten only when the key has text.
                            ' Otherwise the value from an earlier theme, or Nothing, remains.
                            strDesignerColumn = CStr(RD.Item("ColumnToApplyMatchRuleTo"))
                            If Not String.IsNullOrEmpty(strDesignerColumn) Then
                                ColumnToApplyMatchRuleTo = strDesignerColumn
                            End If

                            strFilterColumn = CStr(RD.Item("ColumnToSimpleFilterForValue"))
                            If Not String.IsNullOrEmpty(strFilterColumn) Then
                                ColumnToSimpleFilterForValue = strFilterColumn
                            End If

                            strAccountColumn = CStr(RD.Item("ColumnToDescribeAccount"))
                            If Not String.IsNullOrEmpty(strAccountColumn) Then
                                ColumnToDescribeAccount = strAccountColumn
                            End If

                            Dim strOtherDisplayColumnsInDesignMode As String = CStr(RD.Item("OtherDisplayColumnsInDesignMode"))
                            Dim blnOtherDisplayColumnsInDesignModeLoaded As Boolean = False
                            If Not String.IsNullOrEmpty(strOtherDisplayColumnsInDesignMode) Then
                                ' "[NONE]" is matched case-insensitively and means no extra
                                ' columns. Example: "Name;Type" gives {"Name", "Type"}, while a
                                ' trailing ';' adds an empty last entry.
                                If strOtherDisplayColumnsInDesignMode.ToUpper <> "[NONE]" Then
                                    OtherDisplayColumnsInDesignMode = strOtherDisplayColumnsInDesignMode.Split(";")
                                    blnOtherDisplayColumnsInDesignModeLoaded = True
                                End If
                            End If

                            If Not blnOtherDisplayColumnsInDesignModeLoaded Then
                                ' Callers get a zero-length array instead of Nothing when no extra
                                ' columns are configured.
                                OtherDisplayColumnsInDesignMode = New String(-1) {}
                            End If

                            ' Clearing fs after closing it stops the Finally block from closing
                            ' the stream a second time.
                            fs.Close()
                            fs = Nothing

                        Catch ex As Exception

                        Finally
                            If fs IsNot Nothing Then fs.Close()
                        End Try

                        ' The result is True whenever a .xaml file was found, whether or not its
                        ' parse succeeded.
                        blnIsThemeFound = True
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Return blnIsThemeFound
    End Function
    ''' <summary>
    ''' Clears the theme identity and RangeValue so the next RunStartupChecks loads the theme again.
    ''' The feature flags and column settings are left as they are.
    ''' </summary>
    Private Sub UnloadTheme()
        ThemeName = ""
        ThemePath = ""
        ThemeLoaded = False
        RangeValue = ""
    End Sub

    ''' <summary>
    ''' Image.FromFile keeps the file open for the life of the Image, so the theme image cannot be
    ''' replaced on disk while the ribbon button holds it.
    ''' </summary>
    Private Function GetImageFile(ByVal BasePath As String, ByVal Filename As String) As Image
        Dim img As Image
        img = Image.FromFile(BasePath & Filename)
        Return img
    End Function

    Public ReadOnly Property Dispatcher() As Dispatcher
        Get
            Return _dispatcher
        End Get
    End Property

    ''' <summary>
    ''' The sheet's Parent is its workbook. RunStartupChecks runs with LoadEvent False, so the
    ''' ribbon reset done on open or activate is skipped and the current ribbon state is rechecked
    ''' instead.
    ''' </summary>
    Private Sub App_Sheet_Activate(ByVal Sh As Excel.Worksheet)
        Dim Workbook As Excel.Workbook = CType(Sh.Parent, Excel.Workbook)
        Try
            RunStartupChecks(Workbook, False)
        Catch ex As Exception

        End Try
        Try
            ' A full collection is followed by a wait for pending finalizers. Any error here is
            ' ignored so the event handler never throws back into Excel.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            System.GC.WaitForFullGCComplete()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub App_Sheet_Change(ByVal Sh As Object, ByVal Target As Excel.Range)

    End Sub

    ''' <summary>
    ''' Decides, for the active workbook, which ribbon parts appear and notifies the integrators.
    ''' The steps run in this order: reset defaults, detect an EOM integration, read the
    ''' executable-path name, load theme, help and resources, handle the repository name, check
    ''' master data, licence and file format, then report valid or invalid to each integrator. The
    ''' name lookups read Application.ActiveWorkbook rather than the Workbook argument, which is
    ''' used only for master data, licence, format and mapper checks.
    ''' </summary>
    Private Sub RunStartupChecks(ByRef Workbook As Excel.Workbook, ByVal LoadEvent As Boolean)
        Dim blnWooksheetToLoad As Boolean = False

        ' Defaults apply to every pass: tab visible, no EOM integration, BI tools shown. A later
        ' EOM match may change them.
        Globals.Ribbons.EvdaviaRibbon.Tab1.Visible = True
        Globals.ThisAddIn.IsExcelOnlyMode = False
        Globals.ThisAddIn.CurrentIntegrationGUID = ""
        Globals.ThisAddIn.ShowBITools = True

        ' Open and activate events pass True, which sets the ribbon to its no-document state and
        ' hides distribution and the drill item. Later steps turn on only what this workbook
        ' qualifies for.
        If LoadEvent = True Then
            Globals.Ribbons.EvdaviaRibbon.menuGenerate.Enabled = False
            SetRDAMode()
            Globals.Ribbons.EvdaviaRibbon.ToggleNoDocumentLoaded(True)
            Globals.Ribbons.EvdaviaRibbon.ToggleNoDistDocumentLoaded(True)
            Globals.Ribbons.EvdaviaRibbon.Loaded = False
            Globals.Ribbons.EvdaviaRibbon.DistLoaded = False
            Globals.Ribbons.EvdaviaRibbon.grpDistribution.Visible = False

            Try
                btnContextMenuDrillDown.Visible = False
            Catch ex As Exception

            End Try
        End If

        Dim blnNameRangeExists As Boolean = False
        Dim strIntegrationGUID As String = ""
        ' The ByRef flag reports whether the EOM_INTEGRATION_GUID name exists. The returned GUID
        ' has its quotes and '=' already stripped.
        strIntegrationGUID = GetEOMIntegrationGUID(blnNameRangeExists)
        If blnNameRangeExists Then
            'This is an Excel Only Mode (EOM) workbook
            IsExcelOnlyMode = True
            CurrentIntegrationGUID = strIntegrationGUID
            ' This fills ShowBITools, LanguageCode and HelpPageUrl from the integrator whose GUID
            ' matches. The next line then applies ShowBITools to the tab.
            LoadEOMIntegrationSettings(strIntegrationGUID)
            Globals.Ribbons.EvdaviaRibbon.Tab1.Visible = ShowBITools
        Else
            'This is a Workbook that is Integrated via a Excel Bridge
        End If


        Dim blnNamedRangeExists As Boolean
        ' The ByRef flag is True when either executable-path name could be read. The returned
        ' value still carries its formula '=' and quotes.
        Dim strExecutablePath As String = GetExecutablePath(blnNamedRangeExists)
        Dim strFolderExePath As String = AppDomain.CurrentDomain.BaseDirectory

        ' Without an executable-path name, theme, help and license handling are skipped. Only the
        ' X3 resource load at the end of this If runs.
        If blnNamedRangeExists Then
            ' In EOM mode, resources and help come from the add-in's own folder in the
            ' integrator's language, and no theme is loaded.
            If IsExcelOnlyMode Then
                AttemptLoadResourceFile(strFolderExePath, LanguageCode)
                Globals.Ribbons.EvdaviaRibbon.LoadFields()
                GenieNotLicensedText = GetResValue("SKIN_GENIE_NOT_LICENSED_TEXT", "Designer Not Licensed")
                Try
                    AttemptLoadHelpfile(strFolderExePath)
                    AttemptLoadHelpfileMetro()
                Catch ex As Exception

                End Try
            Else
                ' The theme is reloaded only when the workbook points at a different executable.
                ' Switching between two workbooks that share the same path skips the reload until
                ' UnloadTheme clears RangeValue on close.
                If RangeValue <> strExecutablePath Then
                    Try
                        AttemptLoadTheme(strExecutablePath)
                    Catch ex As Exception

                    End Try

                    ' RangeValue is recorded even if the theme load failed, so the failed path is
                    ' not retried until it changes or the workbook closes.
                    RangeValue = strExecutablePath
                    Try
                        AttemptLoadHelpfile(strExecutablePath)
                    Catch ex As Exception

                    End Try

                    Try
                        AttemptLoadHelpfileMetro()
                    Catch ex As Exception

                    End Try

                    Try
                        ' In X3 mode, resources come from the add-in folder with Excel's UI
                        ' language and then a local resource file. Otherwise they come from next
                        ' to the executable, using GetLanguageCode.
                        If IsX3Mode = True Then
                            AttemptLoadResourceFile(strFolderExePath, GetLanguageCodeFromExcel.ToLower)
                            AttemptLoadLocalResourceFile(GetLanguageCodeFromExcel.ToLower)
                        Else
                            AttemptLoadResourceFile(strExecutablePath, GetLanguageCode.ToLower)
                        End If

                        Globals.Ribbons.EvdaviaRibbon.LoadFields()
                        GenieNotLicensedText = GetResValue("SKIN_GENIE_NOT_LICENSED_TEXT", "Designer Not Licensed")
                    Catch ex As Exception

                    End Try
                End If
            End If

            ' When the repository name exists, the drill-down item is always shown. The
            ' distribution group appears only if the theme enabled publishing.
            If DoesBIREPOSRangeExist() Then
                If Globals.ThisAddIn.PublishingAvailable Then
                    Globals.Ribbons.EvdaviaRibbon.grpDistribution.Visible = True
                    Globals.Ribbons.EvdaviaRibbon.DistLoaded = True
                    Globals.Ribbons.EvdaviaRibbon.ToggleNoDistDocumentLoaded(False)
                End If

                Try
                    btnContextMenuDrillDown.Visible = True
                Catch ex As Exception

                End Try

            End If

            ' Loaded is set as soon as master data exists, even if the licence or format check
            ' below fails. App_Workbook_BeforeClose relies on it to decide whether to clean up.
            If WorkbookInspector.DoesGenieMasterDataExist(Workbook) Then
                Globals.Ribbons.EvdaviaRibbon.Loaded = True

                If SecurityChecker.IsGenieAllowedForWorkbook(Workbook) Then
                    If IsGenieCompatibleFormat(Workbook.FileFormat) Then
                        ' Each menu is enabled only if its loader reports that it added entries.
                        Globals.Ribbons.EvdaviaRibbon.menuGenerate.Enabled = LoadGenerateMenu(Globals.Ribbons.EvdaviaRibbon.menuGenerate)
                        Globals.Ribbons.EvdaviaRibbon.menuEdit.Enabled = LoadEditMenu(Globals.Ribbons.EvdaviaRibbon.menuEdit)
                        Globals.Ribbons.EvdaviaRibbon.ToggleNoDocumentLoaded(False)
                        ' This flag, set only after master data, licence and format all pass,
                        ' decides whether integrators receive ValidWorkbookLoaded at the end.
                        blnWooksheetToLoad = True

                        ' The mapper button needs the custom document property and non-RDA mode.
                        ' The non-short-circuit And evaluates both sides every time.
                        If MapperAvailable(Workbook) = True And IsRDAMode = False Then
                            Globals.Ribbons.EvdaviaRibbon.btnMappingTool.Visible = True
                        Else
                            Globals.Ribbons.EvdaviaRibbon.btnMappingTool.Visible = False
                        End If

                        If ReportingTreesAvailable = True And IsRDAMode = False Then
                            Globals.Ribbons.EvdaviaRibbon.btnReportingTrees.Visible = True
                        Else
                            Globals.Ribbons.EvdaviaRibbon.btnReportingTrees.Visible = False
                        End If

                        If PublishingAvailable Then
                            Globals.Ribbons.EvdaviaRibbon.grpDistribution.Visible = True
                        Else
                            Globals.Ribbons.EvdaviaRibbon.grpDistribution.Visible = False
                        End If

                        ' This flag comes from the theme's UsePeriodInsteadOfMonth key. It swaps
                        ' the button wording between period and month, and each string falls back
                        ' to the English default when the resource is missing.
                        If UsePeriodInsteadOfMonth Then
                            Globals.Ribbons.EvdaviaRibbon.btnChangeMonth.Label = GetResValue("ZENLALIN_THISADDIN_RUNSTARTUPCHECKS_CHANGE_PERIOD", "Change Period")
                            Globals.Ribbons.EvdaviaRibbon.btnChangeMonth.ScreenTip = GetResValue("ZENLALIN_THISADDIN_RUNSTARTUPCHECKS_CHANGE_PERIOD", "Change Period")
                            Globals.Ribbons.EvdaviaRibbon.btnChangeMonth.SuperTip = GetResValue("ZENLALIN_THISADDIN_RUNSTARTUPCHECKS_CHANGE_PERIOD_SUPERTIP", "Changing the period causes values in your layouts to include only balances up to the end of that period.")
                        Else
                            Globals.Ribbons.EvdaviaRibbon.btnChangeMonth.Label = GetResValue("ZENLALIN_THISADDIN_RUNSTARTUPCHECKS_CHANGE_MONTH", "Change Month")
                            Globals.Ribbons.EvdaviaRibbon.btnChangeMonth.ScreenTip = GetResValue("ZENLALIN_THISADDIN_RUNSTARTUPCHECKS_CHANGE_MONTH", "Change Month")
                            Globals.Ribbons.EvdaviaRibbon.btnChangeMonth.SuperTip = GetResValue("ZENLALIN_THISADDIN_RUNSTARTUPCHECKS_CHANGE_MONTH_SUPERTIP", "Changing the month causes values in your layouts to include only balances up to the end of that month.")
                        End If

                        If IsRDAMode() Then
                            Globals.Ribbons.EvdaviaRibbon.grpReportTools.Visible = False
                        Else
                            Globals.Ribbons.EvdaviaRibbon.grpReportTools.Visible = True
                        End If

                        WorkbookHandle = Globals.ThisAddIn.Application.Hwnd

                        ' The sheet-specific buttons are enabled only when the active sheet was
                        ' generated by the tool. ToggleGenieSheet sets all three together.
                        ToggleGenieSheet(WorkbookInspector.WasWorksheetGeneratedByGenie(Workbook, Workbook.ActiveSheet.Name))
                    Else
                        ' Formats outside IsGenieCompatibleFormat, such as a legacy .xls workbook,
                        ' reach this label and leave the menus disabled.
                        Globals.Ribbons.EvdaviaRibbon.labNotLoaded.Label = GetResValue("ZENLALIN_THISADDIN_RUNSTARTUPCHECKS_UNSUPPORTED_WORKBOOK_FORMAT", "Unsupported Workbook Format")
                    End If
                Else
                    ' The licence text loaded from resources is preferred. The hard-coded fallback
                    ' is used only when that text is empty.
                    If Not String.IsNullOrEmpty(GenieNotLicensedText) Then
                        Globals.Ribbons.EvdaviaRibbon.labNotLoaded.Label = GenieNotLicensedText
                    Else
                        Globals.Ribbons.EvdaviaRibbon.labNotLoaded.Label = GetResValue("ZENLALIN_THISADDIN_RUNSTARTUPCHECKS_GENIE_NOT_LICENSED", "Genie Not Licensed")
                    End If
                End If
            End If
        Else
            ' X3 mode still loads resources for workbooks that have no executable-path name, so
            ' the ribbon text is localised.
            If IsX3Mode = True Then
                AttemptLoadResourceFile(strFolderExePath, GetLanguageCodeFromExcel.ToLower)
                Globals.Ribbons.EvdaviaRibbon.LoadFields()
            End If
        End If

        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
        System.GC.WaitForFullGCComplete()

        ' Every integrator is notified on every pass, including sheet activation. Only passes that
        ' cleared all checks above send ValidWorkbookLoaded.
        For Each objhippele As IExcelIntegrator In Globals.ThisAddIn.ExcelBridges
            If blnWooksheetToLoad Then
                objhippele.WorkbookEvents.ValidWorkbookLoaded()
            Else
                objhippele.WorkbookEvents.InvalidWorkbookLoaded()
            End If

        Next
    End Sub
    Private Sub LoadEOMIntegrationSettings(ByVal IntegrationGUID As String)
        For Each objbrig As IExcelIntegrator In Globals.ThisAddIn.ExcelBridges
            If objbrig.IntegrationGUID = IntegrationGUID Then
                ShowBITools = objbrig.RibbonUI.ShowBITools
                LanguageCode = objbrig.LanguageCode
                HelpPageUrl = objbrig.HelpFileURL
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the source column and target name from two custom document properties and passes them
    ''' to the late-bound mapper. A missing property, including the second one that MapperAvailable
    ''' does not check, throws and ends up in the message box.
    ''' </summary>
    Public Sub ShowMapper(ByRef ExcelWorkBook As Excel.Workbook)
        Dim objMapper As Object

        Try
            If MapperAvailable(ExcelWorkBook) = False Then
                Throw New Exception(String.Format(GetResValue("ZENLALIN_THISADDIN_SHOWMAPPER_CUSTOM_PROPERTY_NOT_EXISTS", "The custom document property [{0}] does not exist."), "EvdaviaMapper_MapColumnName"))
            Else
                Dim ExecuteColumnName As String = ExcelWorkBook.CustomDocumentProperties("EvdaviaMapper_MapColumnName").value
                Dim MappedTextArea As String = ExcelWorkBook.CustomDocumentProperties("EvdaviaMapper_NewColumnMappedName").value

                objMapper = New ExcelGenieEvdaviaAddin.Custom
                objMapper.MapAccountCategories(ExcelWorkBook, Nothing, ExecuteColumnName, MappedTextArea, 0)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, GetResValue("ZENLALIN_THISADDIN_SHOWMAPPER_ERROR_OCCURRED", "An Error Occurred"))
        End Try
    End Sub

    ''' <summary>
    ''' Builds a pipe name unique to this Excel process from the id of the process that owns Excel's
    ''' main window, so separate Excel instances get separate names. The id is written with ToInt32.
    ''' </summary>
    Friend ReadOnly Property PipeName() As String
        Get
            Dim iExcel As Integer = Application.Hwnd
            Dim ProcId As New IntPtr
            GetWindowThreadProcessId(Globals.ThisAddIn.Application.Hwnd, ProcId)
            Return String.Format("SYRACUSESERVER_{0}_442aad76-024c-490a-904a-ccb855aea292", ProcId.ToInt32)
        End Get
    End Property

    ''' <summary>
    ''' Uses the same process-id scheme as PipeName but a different fixed prefix and suffix, giving
    ''' the wizard its own per-process name.
    ''' </summary>
    Friend ReadOnly Property WizardPipeName() As String
        Get
            Dim ProcId As New IntPtr
            GetWindowThreadProcessId(Globals.ThisAddIn.Application.Hwnd, ProcId)
            Return String.Format("ZenlaLinServer_{0}_05e89a12-c7e2-450a-bf0a-821401ece083", ProcId.ToInt32)
        End Get
    End Property

    ''' <summary>
    ''' Indexing a missing custom document property throws through COM. The Catch turns that into
    ''' False, so True means only that the read succeeded.
    ''' </summary>
    Private Function DoesCustomDocumentPropertyExist(ByRef ExcelWorkBook As Excel.Workbook, ByVal Name As String) As Boolean
        Dim blnReadAttempted As Boolean = True
        Dim ExecuteColumnName As String

        Try
            ExecuteColumnName = ExcelWorkBook.CustomDocumentProperties(Name).value
        Catch ex As Exception
            blnReadAttempted = False
        End Try

        Return blnReadAttempted
    End Function

    Private Function MapperAvailable(ByRef ExcelWorkBook As Excel.Workbook) As Boolean
        Return DoesCustomDocumentPropertyExist(ExcelWorkBook, "EvdaviaMapper_MapColumnName")
    End Function

    ''' <summary>
    ''' Accepts the Open XML workbook, template, add-in and macro-enabled variants, plus xlExcel12,
    ''' the binary .xlsb format. Any other value, including the legacy .xls formats, returns False.
    ''' </summary>
    Private Function IsGenieCompatibleFormat(ByVal FileFormat As Excel.XlFileFormat) As Boolean
        Dim blnIsCompatible As Boolean = False

        If FileFormat = Excel.XlFileFormat.xlOpenXMLAddIn Then
            blnIsCompatible = True
        End If
        If FileFormat = Excel.XlFileFormat.xlOpenXMLTemplate Then
            blnIsCompatible = True
        End If
        If FileFormat = Excel.XlFileFormat.xlOpenXMLTemplateMacroEnabled Then
            blnIsCompatible = True
        End If
        If FileFormat = Excel.XlFileFormat.xlOpenXMLWorkbook Then
            blnIsCompatible = True
        End If
        If FileFormat = Excel.XlFileFormat.xlOpenXMLWorkbookMacroEnabled Then
            blnIsCompatible = True
        End If
        If FileFormat = Excel.XlFileFormat.xlExcel12 Then
            blnIsCompatible = True
        End If

        Return blnIsCompatible
    End Function
    ''' <summary>
    ''' Runs the full load pass (LoadEvent True) each time a workbook gains focus, so the ribbon is
    ''' reset and rebuilt for that workbook.
    ''' </summary>
    Private Sub App_Workbook_Activate(ByVal wb As Excel.Workbook)
        Try
            RunStartupChecks(wb, True)
        Catch ex As Exception

        End Try
        Try
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            System.GC.WaitForFullGCComplete()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' One flag drives the change-month, what-if and data-setup buttons together. RunStartupChecks
    ''' passes whether the active sheet was generated by the tool.
    ''' </summary>
    Public Sub ToggleGenieSheet(ByVal switch As Boolean)
        Globals.Ribbons.EvdaviaRibbon.btnChangeMonth.Enabled = switch
        Globals.Ribbons.EvdaviaRibbon.btnWhatIf.Enabled = switch
        Globals.Ribbons.EvdaviaRibbon.btnDataSetup.Enabled = switch

    End Sub

    ''' <summary>
    ''' Looks only at the extension of the active workbook's full name, compared case-insensitively.
    ''' A new unsaved workbook has no extension and returns False, as do .xlsb and .xltx files.
    ''' </summary>
    Private Function IsCurrentWorkbookSaved() As Boolean
        Return Application.ActiveWorkbook.FullName.ToUpper Like "*.XLSX" Or Application.ActiveWorkbook.FullName.ToUpper Like "*.XLSM"
    End Function

    ''' <summary>
    ''' Workbooks whose name does not end in .xlsx or .xlsm are unlicensed before the startup checks
    ''' run. The check and the unlicensing use Application.ActiveWorkbook, not wb.
    ''' </summary>
    Private Sub App_Workbook_Open(ByVal wb As Excel.Workbook)
        Try
            If IsCurrentWorkbookSaved() = False Then
                WorkbookInspector.UnlicenseWorkbook(Application.ActiveWorkbook)
            End If

            RunStartupChecks(wb, True)
        Catch ex As Exception

        End Try

        Try
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            System.GC.WaitForFullGCComplete()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' A defined name's Value is its formula text, so quotes and '=' are stripped. Example:
    ''' ="ABC-123" becomes ABC-123. A missing name, or no active workbook, throws into the Catch,
    ''' which returns "" with RangeExists False.
    ''' </summary>
    Private Function GetEOMIntegrationGUID(Optional ByRef RangeExists As Boolean = False) As String
        Dim EOM_IntegrationGUID As String = ""
        RangeExists = False

        Try
            EOM_IntegrationGUID = Application.ActiveWorkbook.Names.Item("EOM_INTEGRATION_GUID").Value
            EOM_IntegrationGUID = EOM_IntegrationGUID.Replace("""", "")
            EOM_IntegrationGUID = EOM_IntegrationGUID.Replace("=", "")
            RangeExists = True
        Catch ex As Exception

        End Try

        Return EOM_IntegrationGUID
    End Function

    ''' <summary>
    ''' ENG_BI_EXE_FULL_PATH is tried first. If it is missing, the inner Catch leaves the path empty
    ''' and INFO_EXE_SERVER_PATH is read. RangeExists is False only when that second lookup also
    ''' throws. The value is returned with its '=' and quotes, which the Attempt* loaders strip.
    ''' </summary>
    Private Function GetExecutablePath(Optional ByRef RangeExists As Boolean = False) As String
        Dim ExecutablePath As String = ""
        RangeExists = False

        Try
            Try
                ExecutablePath = Application.ActiveWorkbook.Names.Item("ENG_BI_EXE_FULL_PATH").Value
            Catch ex As Exception

            End Try

            If String.IsNullOrEmpty(ExecutablePath) Then
                ExecutablePath = Application.ActiveWorkbook.Names.Item("INFO_EXE_SERVER_PATH").Value
            End If

            RangeExists = True
        Catch ex As Exception

        End Try

        Return ExecutablePath
    End Function

    ''' <summary>
    ''' Only whether the name lookup succeeds matters. The value read is discarded.
    ''' </summary>
    Private Function DoesBIREPOSRangeExist() As Boolean
        Dim blnRangeExists As Boolean = False
        Dim strRangeValue As String = ""

        Try
            strRangeValue = Application.ActiveWorkbook.Names.Item("ENG_BI_REPOS_PATH").Value
            blnRangeExists = True
        Catch ex As Exception

        End Try

        Return blnRangeExists
    End Function

    Friend Sub ShowHideRibbonButtons()


    End Sub

    ''' <summary>
    ''' Only direct RibbonButton items of each group are made visible. Buttons inside menus or other
    ''' containers are not visited, and any error stops the walk silently.
    ''' </summary>
    Private Sub ShowAllButtons(ByRef myTab As RibbonTab)
        Try
            For Each grp As RibbonGroup In myTab.Groups
                If grp.Items IsNot Nothing Then
                    For Each objctl As RibbonControl In grp.Items
                        If TypeOf objctl Is RibbonButton Then
                            objctl.Visible = True
                        End If
                    Next
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Acts only when the ribbon is reachable and the closing workbook had master data or
    ''' distribution loaded. It closes the wizards, runs its own save prompt for the active
    ''' workbook, and on success resets the ribbon, unloads the theme and hides the drill item.
    ''' </summary>
    Private Sub App_Workbook_BeforeClose(ByVal wb As Excel.Workbook, ByRef Cancel As Boolean)
        Dim blnSuccess As Boolean = True

        Try
            Dim blnIsRibbonFound As Boolean = False
            Try
                ' Reading the Name property probes whether the ribbon object can be accessed. An
                ' exception leaves the flag False and skips all cleanup.
                Dim myRibbonCheck As String = Globals.Ribbons.EvdaviaRibbon.Name
                blnIsRibbonFound = True
            Catch ex As Exception

            End Try

            If blnIsRibbonFound Then
                If Globals.Ribbons.EvdaviaRibbon.Loaded = True Or Globals.Ribbons.EvdaviaRibbon.DistLoaded = True Then

                    ' Each wizard is activated and flagged with MustClose before Close is called,
                    ' so the form can see the flag while it closes.
                    If Not Globals.ThisAddIn.mainWizard Is Nothing Then
                        Globals.ThisAddIn.mainWizard.Activate()
                        Globals.ThisAddIn.mainWizard.MustClose = True
                        Globals.ThisAddIn.mainWizard.Close()
                    End If

                    If Not Globals.ThisAddIn.mainWizardMetro Is Nothing Then
                        Globals.ThisAddIn.mainWizardMetro.Activate()
                        Globals.ThisAddIn.mainWizardMetro.MustClose = True
                        Globals.ThisAddIn.mainWizardMetro.Close()
                    End If

                    ' The prompt appears only for unsaved changes with alerts on. With
                    ' DisplayAlerts False, nothing is asked and cleanup proceeds.
                    If Globals.ThisAddIn.Application.ActiveWorkbook.Saved = False AndAlso Globals.ThisAddIn.Application.DisplayAlerts = True Then
                        'Display a MsgBox asking the user to save changes or abort.
                        Select Case MessageBox.Show(String.Format(GetResValue("ZENLALIN_THISADDIN_APPWORKBOOKBEFORECLOSE_SAVE_CHANGES", "Do you want to save the changes you made to '{0}'?"), Convert.ToString(Globals.ThisAddIn.Application.ActiveWorkbook.Name)), GetResValue("ZENLALIN_THISADDIN_APPWORKBOOKBEFORECLOSE_SAVE_CHANGES_HEADR", "Microsoft Office Excel"), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation)
                            Case DialogResult.Yes ' User chose Yes.
                                ' Save changes.
                                Globals.ThisAddIn.Application.ActiveWorkbook.Save()
                            ' Setting Cancel makes Excel abort the close. blnSuccess then skips
                            ' the ribbon and theme reset, so the still-open workbook keeps its
                            ' state.
                            Case DialogResult.Cancel ' User chose Cancel.
                                ' Don't close.
                                Cancel = True
                                blnSuccess = False
                            ' Marking the workbook as saved stops Excel from showing its own save
                            ' prompt after this one.
                            Case DialogResult.No
                                Globals.ThisAddIn.Application.ActiveWorkbook.Saved = True
                        End Select
                    End If

                    If blnSuccess Then
                        If Not Globals.Ribbons.EvdaviaRibbon Is Nothing Then
                            If Globals.Ribbons.EvdaviaRibbon.Loaded = True Then
                                Globals.Ribbons.EvdaviaRibbon.ToggleNoDocumentLoaded(True)
                                Globals.Ribbons.EvdaviaRibbon.Loaded = False
                            End If
                            If Globals.Ribbons.EvdaviaRibbon.DistLoaded = True Then
                                Globals.Ribbons.EvdaviaRibbon.grpDistribution.Visible = False
                                Globals.Ribbons.EvdaviaRibbon.ToggleNoDistDocumentLoaded(True)
                                Globals.Ribbons.EvdaviaRibbon.DistLoaded = False
                            End If

                        End If
                        UnloadTheme()

                        Try
                            btnContextMenuDrillDown.Visible = False
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If

        Catch ex As Exception
            AppErrorHandler(ex.Message, GetResValue("ZENLALIN_THISADDIN_APPWORKBOOKBEFORECLOSE_WORKBOOK_BEFORE_CLOSE", "Workbook Before Close"))
        End Try

        Try
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            System.GC.WaitForFullGCComplete()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The what-if form is shown modelessly after being positioned.
    ''' </summary>
    Private Sub ShowWhatIf()
        Dim objWhatIf As New fmWhatIF
        PositionWhatIf(objWhatIf)
        objWhatIf.Show()
    End Sub

    ''' <summary>
    ''' Left sits 30 units inside Excel's left edge, and top is Excel's height minus half the form
    ''' height. Example: height 800 and form height 300 give top 650. With Option Strict Off, the
    ''' doubles are implicitly converted to the Integer coordinates of Point.
    ''' </summary>
    Private Sub PositionWhatIf(ByRef WhatIf As fmWhatIF)
        Dim dblLeft As Double
        Dim dblTop As Double

        dblLeft = (Application.Left + 30)
        dblTop = (Application.Height - (WhatIf.Height / 2))

        WhatIf.Location = New System.Drawing.Point(dblLeft, dblTop)
    End Sub

    ''' <summary>
    ''' The field is assigned before PositionPopup runs, because PositionPopup sets the location on
    ''' that field.
    ''' </summary>
    Private Sub ShowPopup()
        fmPopup = New fmPopup
        fmPopup.Width = PopupWidth
        fmPopup.Height = PopupHeight

        PositionPopup()
        fmPopup.Show()
    End Sub

    ''' <summary>
    ''' Places the popup near the bottom-right of Excel, or of the given window. Example: width 1000
    ''' gives left 1000 - (122 + 20) + 100 = 958, and height 700 gives top 700 - 142 + 100 = 658.
    ''' </summary>
    Private Sub PositionPopup(Optional ByRef Window As Excel.Window = Nothing)
        Dim dblMargin As Double
        Dim dblOffsetTop As Double
        Dim dblOffsetLeft As Double
        Dim dblTop As Double
        Dim dblLeft As Double

        dblMargin = 20
        dblOffsetTop = 100
        dblOffsetLeft = 100

        If IsNothing(Window) Then
            'Use Application
            dblLeft = Application.Width - (PopupWidth + dblMargin) + dblOffsetLeft
            dblTop = Application.Height - (PopupHeight + dblMargin) + dblOffsetTop
        Else
            dblLeft = Window.Width - (PopupWidth + dblMargin) + dblOffsetLeft
            dblTop = Window.Height - (PopupHeight + dblMargin) + dblOffsetTop
        End If

        fmPopup.Location = New System.Drawing.Point(dblLeft, dblTop)
    End Sub

    Private Function IsEvdaviaGeneratedDocument() As Boolean
        Dim blnIsEvdaviaGenerated As Boolean = False

        blnIsEvdaviaGenerated = True

        Return blnIsEvdaviaGenerated
    End Function

    Private Sub ThisAddIn_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
        For Each objbis As IExcelIntegrator In Globals.ThisAddIn.ExcelBridges
            objbis = Nothing
        Next

        Try
            ' Two collect-and-wait rounds let objects released by finalizers in the first round be
            ' collected in the second. Any error is ignored during shutdown.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            System.GC.WaitForFullGCComplete()
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Strips the name value the same way as AttemptLoadTheme, then appends the help folder and a
    ''' language subfolder. Example: ="C:\App\tool.exe" with language en gives C:\App\BIRES\Help\en.
    ''' When called with the add-in base directory, its trailing backslash means the cut keeps the
    ''' whole folder. HelpFilePath changes only when the exact help file is found.
    ''' </summary>
    Private Function AttemptLoadHelpfile(ByVal Path As String) As Boolean
        Dim blnIsHelpfileFound As Boolean

        Try

            If Not String.IsNullOrEmpty(Path) Then
                Path = Path.Replace("""", "")
                Path = Path.Replace("=", "")
                Path = Path.Substring(0, Path.LastIndexOf("\"))
                If IsExcelOnlyMode Then
                    Path = Path & "\BIRES\Help\" & LanguageCode.ToLower
                Else
                    Path = Path & "\BIRES\Help\" & GetLanguageCode()
                End If

                If Directory.Exists(Path) Then

                    Dim lstStrFiles() As String = Directory.GetFiles(Path, "Evdavia.chm")
                    'Check if Evdavia.chm exists
                    If lstStrFiles.Count > 0 Then
                        Dim strHelpfileName As String
                        strHelpfileName = GetFileNameFromPath(lstStrFiles(0))
                        HelpFilePath = lstStrFiles(0)
                        blnIsHelpfileFound = True

                    End If

                End If


            End If


        Catch ex As Exception

        End Try

        Return blnIsHelpfileFound
    End Function
    ''' <summary>
    ''' The base directory already ends with a separator, so no backslash is added before BIRES.
    ''' Outside EOM mode the language comes from Excel, not from GetLanguageCode. Any failure leaves
    ''' HelpFilePathMetro unchanged and returns False.
    ''' </summary>
    Private Function AttemptLoadHelpfileMetro() As Boolean
        Dim blnIsHelpfileFound As Boolean

        Try
            'Always the same directory as the executable
            Dim Path As String
            Path = AppDomain.CurrentDomain.BaseDirectory
            If IsExcelOnlyMode Then
                Path = Path & "BIRES\Help\" & LanguageCode.ToLower
            Else
                Path = Path & "BIRES\Help\" & GetLanguageCodeFromExcel.ToLower
            End If

            If Directory.Exists(Path) Then

                Dim lstStrFiles() As String = Directory.GetFiles(Path, "Evdavia.chm")
                'Check if Evdavia.chm exists
                If lstStrFiles.Count > 0 Then
                    Dim strHelpfileName As String
                    strHelpfileName = GetFileNameFromPath(lstStrFiles(0))
                    HelpFilePathMetro = lstStrFiles(0)
                    blnIsHelpfileFound = True

                End If

            End If

        Catch ex As Exception

        End Try

        Return blnIsHelpfileFound
    End Function
    ''' <summary>
    ''' The caller passes the add-in base directory, whose trailing backslash means the cut keeps
    ''' the folder itself, giving &lt;folder&gt;\BIRES. The first .dat file whose name begins with
    ''' CONFIG, in any case, becomes ConfigFilePath. If none matches, ConfigFilePath keeps its
    ''' earlier value.
    ''' </summary>
    Private Function AttemptLoadConfigFile(ByVal Path As String) As Boolean
        Dim blnIsConfigFileFound As Boolean

        Try
            Dim lstStrFiles() As String
            Dim strCurFile As String
            Dim strConfigFileName As String

            If Not String.IsNullOrEmpty(Path) Then
                Path = Path.Replace("""", "")
                Path = Path.Replace("=", "")
                Path = Path.Substring(0, Path.LastIndexOf("\"))
                Path = Path & "\BIRES"

                If Directory.Exists(Path) Then
                    lstStrFiles = Directory.GetFiles(Path, "*.dat")
                    If lstStrFiles.Count > 0 Then
                        For Each strCurFile In lstStrFiles
                            strConfigFileName = GetFileNameFromPath(strCurFile)
                            ' Left returns the whole string when it is shorter than six
                            ' characters, so short names simply fail the comparison instead of
                            ' throwing.
                            If Left(strConfigFileName, 6).ToUpper = "CONFIG" Then
                                ConfigFilePath = strCurFile
                                blnIsConfigFileFound = True
                                Exit For
                            End If
                        Next

                    End If

                End If

            End If

        Catch ex As Exception

        End Try

        Return blnIsConfigFileFound
    End Function

    ''' <summary>
    ''' Both flags are reset to False first, so a missing or unreadable config file means neither X3
    ''' mode nor dev mode. Any read error is swallowed.
    ''' </summary>
    Friend Sub LoadX3ConfigFile()
        Dim strFolderPath As String

        Try
            IsX3Mode = False
            IsDevMode = False
            strFolderPath = AppDomain.CurrentDomain.BaseDirectory
            AttemptLoadConfigFile(strFolderPath)

            If ConfigFilePath IsNot Nothing And Not String.IsNullOrWhiteSpace(ConfigFilePath) And File.Exists(ConfigFilePath) Then
                'Only read if ini file exists
                Dim strConfigText As String

                'Read the contents of the file
                Using sr As StreamReader = New StreamReader(ConfigFilePath)
                    strConfigText = sr.ReadToEnd()
                    For Each strLine As String In strConfigText.Split(Environment.NewLine)
                        ' IsX3 is tested first, so a line containing both keys counts only for X3.
                        ' The text after the first '=' must be exactly "1". Example: "IsX3=1" sets
                        ' the flag, while "IsX3 = 1" or "IsX3=true" leave it False.
                        If strLine.Contains("IsX3") Then
                            Dim arrLine As String()
                            arrLine = strLine.Split("=")
                            If arrLine.Length > 1 Then
                                If arrLine(1) = "1" Then
                                    IsX3Mode = True
                                End If
                            End If
                        ElseIf strLine.Contains("IsDevMode") Then
                            Dim arrLine As String()
                            arrLine = strLine.Split("=")
                            If arrLine.Length > 1 Then
                                If arrLine(1) = "1" Then
                                    IsDevMode = True
                                End If
                            End If
                        End If
                    Next
                End Using



            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Worksheets is 1-based, so index 1 is the first sheet in tab order. On failure the error is
    ''' reported and "" is returned.
    ''' </summary>
    Public Function GetFirstSheetName() As String
        Dim strFirstSheetName As String = ""

        Try
            strFirstSheetName = Globals.ThisAddIn.Application.ActiveWorkbook.Worksheets(1).Name

        Catch ex As Exception
            AppErrorHandler(ex.Message, GetResValue("ZENLALIN_THISADDIN_GETFIRSTSHEETNAME_GET_SHEET_NAME", "Get Sheet Name"))
        End Try

        Return strFirstSheetName
    End Function

    ''' <summary>
    ''' ExecuteDrillDownSepThread is called directly on the current thread. Any exception it raises,
    ''' including a failed COM object creation, is reported through AppErrorHandler.
    ''' </summary>
    Public Sub ExecuteDrillDown()
        Try
            ExecuteDrillDownSepThread()

        Catch ex As Exception
            AppErrorHandler(ex.Message, GetResValue("ZENLALIN_THISADDIN_EXECUTEDRILLDOWN_DRILL_DOWN2", "Drill Down"))
        End Try

    End Sub

    ''' <summary>
    ''' The Drill Down item of the Cell context menu (shown for a workbook with a repository path), its
    ''' click running the drill tool on the active cell.
    ''' </summary>
    Private Sub AddDrillDownMenuItemToContextMenu()
        ' Temporary:=True removes the item when Excel closes. Keeping the button in a field keeps
        ' its COM event wrapper alive, so the Click handler keeps firing. The item starts hidden
        ' until RunStartupChecks finds a repository name.
        btnContextMenuDrillDown = CType(Application.CommandBars("Cell").Controls.Add(Type:=MsoControlType.msoControlButton, Temporary:=True), CommandBarButton)
        btnContextMenuDrillDown.Caption = GetResValue("RIBBONDESIGNER_DRILL_DOWN", "Drill Down")
        btnContextMenuDrillDown.Visible = False
        AddHandler btnContextMenuDrillDown.Click, AddressOf btnContextMenuDrillDown_Click
    End Sub

    ''' <summary>
    ''' The menu click goes through ExecuteDrillDown so errors are reported rather than thrown into
    ''' Excel.
    ''' </summary>
    Private Sub btnContextMenuDrillDown_Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)
        ExecuteDrillDown()
    End Sub

    ''' <summary>
    ''' Late-bound through its ProgID: the COM object is initialised with Excel's UI language code,
    ''' then asked to drill on the active workbook.
    ''' </summary>
    Public Sub ExecuteDrillDownSepThread()
        Dim co As Object
        Dim strReport As String
        Dim strLanguageCode As String

        strLanguageCode = GetLanguageCodeFromExcel()

        co = CreateObject("PLDRILLWrapper.Connect")

        If Not co Is Nothing Then
            co.Init_Class(strLanguageCode)
            strReport = "Drill Down"
            co.ReportTools_Drill(Globals.ThisAddIn.Application.ActiveWorkbook)
            co = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Each integrator is sent the list produced by GetLayoutList.
    ''' </summary>
    Public Sub UpdateIntegrationLayouts()
        For Each objbrig As IExcelIntegrator In Globals.ThisAddIn.ExcelBridges
            objbrig.RibbonUI.LayoutsChanged(GetLayoutList())
        Next
    End Sub

    ''' <summary>
    ''' Runs only in RDA mode. The IPC client reports failure through its Error property instead of
    ''' throwing. A timeout is replaced by the bridge timeout error, other errors are rethrown, and
    ''' all of them are shown by AppErrorHandler2.
    ''' </summary>
    Public Sub UpdateLayoutsList()
        If IsRDAMode() Then
            Try
                Dim objRDToRDAclient As New Sage.BI.ExcelFunctions.RDAtoRDBridge.RDAIPCClient

                objRDToRDAclient.UpdateLayoutsList()

                If objRDToRDAclient.Error IsNot Nothing Then
                    If TypeOf objRDToRDAclient.Error Is TimeoutException Then
                        Throw GetRDABridgeTimeOutError()
                    Else
                        Throw objRDToRDAclient.Error
                    End If
                End If

            Catch ex As Exception
                AppErrorHandler2(ex, GetResValue("ERROR_OCCURRED_BTNSHOWTASKPANE_CLICK", "Error Occurred"))
            End Try
        End If
    End Sub

    Friend clientPipe As ZenlaLintoSyracuseBridge.X3AddInIPCClient

    ''' <summary>
    ''' Dispatcher.Invoke runs the delegate on the dispatcher's thread, blocks until it finishes,
    ''' and returns the delegate's result to the caller.
    ''' </summary>
    Public Shared Function Invoke(ByVal toInvoke As [Delegate]) As Object
        Return Globals.ThisAddIn.Dispatcher.Invoke(toInvoke)
    End Function
End Class
