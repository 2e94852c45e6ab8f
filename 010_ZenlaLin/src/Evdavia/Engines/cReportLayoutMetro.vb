' Drives a report layout designer inside Excel: it reads the active workbook's column set, row
' sets, parameter set and saved report definition into bindable collections and string fields,
' lets the UI edit calculated columns and calculated rows, and writes the layout back as a report
' definition. Control starts in the constructor, which decides whether show-detail rows can be
' offered. InitEngine then hands over to ConfigureSetup, which loads everything in a fixed order
' because later steps read what earlier ones built. The workbook object, the column set and the
' current report definition are shared by almost every method. SaveLayout rebuilds and stores the
' definition, whereas calculation edits and a missing reporting tree write to the workbook at
' once.
Imports System.Collections.ObjectModel
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Windows.Controls
Imports Evdavia.NET.WpfUi.Publishing
Imports System.ComponentModel
Imports XLBI = Evdavia.XLBI

Namespace Evdavia.Engines

    ''' <summary>
    ''' Only the six show-detail and subtotal properties raise PropertyChanged. The other scalar
    ''' properties change without notice. The collection properties notify through
    ''' ObservableCollection when their contents change, but not when a setter swaps the instance.
    ''' </summary>
    Public Class cReportLayoutMetro
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Both events are raised only by SaveLayout: LayoutSaved after a successful save when
        ''' Silent is False, and LayoutSaveError on any failure, carrying the exception message that
        ''' SaveReportDefinition captured.
        ''' </summary>
        Public Event LayoutSaved()
        Public Event LayoutSaveError(ErrorMessage As String)
        'Layout Stuff
        Private gObjXLApp As Object
        ''' <summary>
        ''' Taken from the Excel application's ActiveWorkbook during ConfigureSetup. The column set,
        ''' every row set manager and every report manager are built over it, so the workbook that
        ''' is active when setup runs is the one all later reads and saves target. It stays Nothing
        ''' if acquiring Excel fails.
        ''' </summary>
        Private gObjWB As Object
        ''' <summary>
        ''' Created in InitColumns over the first sheet and Nothing until ConfigureSetup runs; the
        ''' calculated column methods and SaveReportDefinition all go through it.
        ''' </summary>
        Private gObjCS As XLBI.ColumnSet
        ''' <summary>
        ''' Replaced by ReloadGroupSet and read by LoadGroupSet; the row calculation methods do not
        ''' use it but look the row set up again by RowGroupingField1 on each call.
        ''' </summary>
        Private gObjGS As XLBI.RowSet
        ''' <summary>
        ''' Created by InitLayoutOptions and read by LoadGroupByFields; while it is Nothing,
        ''' LoadGroupByFields adds no fields.
        ''' </summary>
        Private gobjPS As XLBI.ParameterSet
        ''' <summary>
        ''' Loaded for an existing report and replaced by the newly built definition after each
        ''' successful save. For a new report it stays Nothing until the first save, so every reader
        ''' is reached only behind the new-report flag or a Nothing test.
        ''' </summary>
        Private gObjReportDef As XLBI.ReportDefinition

        ''' <summary>
        ''' Name passed to GetExistingReport when loading and to GetNewReport on every save.
        ''' </summary>
        Private gStrReportDefFilename As String
        ''' <summary>
        ''' When True, ConfigureSetup skips loading the definition and everything derived from it,
        ''' and InitRowSet and InitLayoutOptions skip their saved values.
        ''' </summary>
        Private gBlnNewReport As Boolean

        ''' <summary>
        ''' Bindable lists for the designer, each cleared and rebuilt by its load method: text, data
        ''' and calculated columns come from the column set, and data and calculated rows come from
        ''' the row set named by RowGroupingField1.
        ''' </summary>
        Private gStrTextColumns As ObservableCollection(Of cReportLayoutItemDataMetro)
        Private gStrDataColumns As ObservableCollection(Of cReportLayoutItemDataMetro)
        Private gStrCustomColumns As ObservableCollection(Of cReportLayoutItemDataMetro)
        Private gStrDataRows As ObservableCollection(Of cReportLayoutItemDataMetro)
        Private gStrCustomRows As ObservableCollection(Of cReportLayoutItemDataMetro)
        ''' <summary>
        ''' Column and row order of the layout itself, loaded from the definition by
        ''' LoadMeasureColumns, LoadLeftColumns and LoadRows and written back in the same order by
        ''' SaveReportDefinition.
        ''' </summary>
        Private gStrMeasureColumns As ObservableCollection(Of ReportColumnSimple)
        Private gStrLeftColumns As ObservableCollection(Of ReportColumnSimple)
        Private gStrRows As ObservableCollection(Of ReportColumnSimple)
        ''' <summary>
        ''' One entry per parameter of the parameter set. SaveReportDefinition stores each as a
        ''' report parameter, and the entry whose name matches SegmentField also supplies the
        ''' segment values.
        ''' </summary>
        Private gStrLayoutOptions As ObservableCollection(Of cReportOptionItemDataMetro)
        ''' <summary>
        ''' Lower-case data column categories with no duplicates and no empty entry, built by
        ''' LoadColumns.
        ''' </summary>
        Private gStrCategories As ObservableCollection(Of String)
        ''' <summary>
        ''' Names of the row sets in a workbook, refilled by RefreshRowSets.
        ''' </summary>
        Private gRowSets As ObservableCollection(Of RowSetsMeta)
        ''' <summary>
        ''' Pairs of parameter name and display name; GetDisplayNameFromName searches them last.
        ''' </summary>
        Private gGroupByFields As ObservableCollection(Of Tuple(Of String, String))
        ''' <summary>
        ''' Field names chosen in the designer. An empty string means not set, and
        ''' SaveReportDefinition then writes nothing for that field, except FilterField, which is
        ''' written as it stands.
        ''' </summary>
        Private gStrPageField As String = ""
        Private gStrSegmentField As String = ""
        Private gStrFilterField As String = ""
        Private gStrRowGroupingField1 As String = ""
        Private gStrRowGroupingField2 As String = ""
        Private gStrRowGroupingField3 As String = ""

        'Report fields that are not data fields. Strong typed data fields
        'obtains the display names separately. Also other report column types
        'may have different display names with the identifier column.
        Private gStrPageFieldDisplay As String = ""
        Private gStrSegmentFieldDisplay As String = ""
        Private gStrRowGroupingField1Display As String = ""
        Private gStrRowGroupingField2Display As String = ""
        Private gStrRowGroupingField3Display As String = ""

        ''' <summary>
        ''' Held without the .tre ending; SaveReportDefinition adds the ending and LoadExtraFields
        ''' strips it.
        ''' </summary>
        Private gStrReportingTreeField As String = ""
        ''' <summary>
        ''' Message formatted by LoadExtraFields when the saved tree no longer exists.
        ''' </summary>
        Private gStrReportingTreeMissingMsg As String = ""

        ''' <summary>
        ''' Values for FilterField. LoadExtraFields appends to this collection, and
        ''' SaveReportDefinition writes each entry as a filter value.
        ''' </summary>
        Private gCollFilterValues As Collection(Of String)

        ''' <summary>
        ''' Show-detail state: support comes from configuration, enabling also needs the account
        ''' detail size to be within the limit, and ShowDetailRows is set False in the load paths
        ''' where the option is disabled.
        ''' </summary>
        Private mblnShowDetailRows As Boolean = False
        Private mblnShowSubtotalsAtBottom As Boolean = False
        Private mblnShowDetailEnabled As Boolean = False
        Private mstrShowDetailWarningToolTipText As String = ""
        Private mstrShowDetailToolTipText As String = ""
        Private mblnShowDetailSupported As Boolean = False

        ''' <summary>
        ''' Set True by LoadExtraFields when the saved reporting tree is missing; within this class
        ''' only the constructor sets it to False.
        ''' </summary>
        Private gBlnInvalidReportingTree As Boolean = False

        Public Property ReportingTreeMissingMsg As String
            Get
                Return gStrReportingTreeMissingMsg
            End Get
            Set(value As String)
                gStrReportingTreeMissingMsg = value
            End Set
        End Property
        Public Property CustomColumns As ObservableCollection(Of cReportLayoutItemDataMetro)
            Get
                Return gStrCustomColumns
            End Get
            Set(value As ObservableCollection(Of cReportLayoutItemDataMetro))
                gStrCustomColumns = value
            End Set
        End Property
        Public Property TextColumns As ObservableCollection(Of cReportLayoutItemDataMetro)
            Get
                Return gStrTextColumns
            End Get
            Set(value As ObservableCollection(Of cReportLayoutItemDataMetro))
                gStrTextColumns = value
            End Set
        End Property
        Public Property DataColumns As ObservableCollection(Of cReportLayoutItemDataMetro)
            Get
                Return gStrDataColumns
            End Get
            Set(value As ObservableCollection(Of cReportLayoutItemDataMetro))
                gStrDataColumns = value
            End Set
        End Property
        Public Property DataRows As ObservableCollection(Of cReportLayoutItemDataMetro)
            Get
                Return gStrDataRows
            End Get
            Set(value As ObservableCollection(Of cReportLayoutItemDataMetro))
                gStrDataRows = value
            End Set
        End Property
        Public Property CustomRows As ObservableCollection(Of cReportLayoutItemDataMetro)
            Get
                Return gStrCustomRows
            End Get
            Set(value As ObservableCollection(Of cReportLayoutItemDataMetro))
                gStrCustomRows = value
            End Set
        End Property
        Public Property MeasureColumns As ObservableCollection(Of ReportColumnSimple)
            Get
                Return gStrMeasureColumns
            End Get
            Set(value As ObservableCollection(Of ReportColumnSimple))
                gStrMeasureColumns = value
            End Set
        End Property
        Public Property LeftColumns As ObservableCollection(Of ReportColumnSimple)
            Get
                Return gStrLeftColumns
            End Get
            Set(value As ObservableCollection(Of ReportColumnSimple))
                gStrLeftColumns = value
            End Set
        End Property
        Public Property Rows As ObservableCollection(Of ReportColumnSimple)
            Get
                Return gStrRows
            End Get
            Set(value As ObservableCollection(Of ReportColumnSimple))
                gStrRows = value
            End Set
        End Property
        Public Property LayoutOptions As ObservableCollection(Of cReportOptionItemDataMetro)
            Get
                Return gStrLayoutOptions
            End Get
            Set(value As ObservableCollection(Of cReportOptionItemDataMetro))
                gStrLayoutOptions = value
            End Set
        End Property
        Public Property Categories As ObservableCollection(Of String)
            Get
                Return gStrCategories
            End Get
            Set(value As ObservableCollection(Of String))
                gStrCategories = value
            End Set
        End Property

        Public Property RowSets As ObservableCollection(Of RowSetsMeta)
            Get
                Return gRowSets
            End Get
            Set(value As ObservableCollection(Of RowSetsMeta))
                gRowSets = value
            End Set
        End Property

        Public Property GroupByFields As ObservableCollection(Of Tuple(Of String, String))
            Get
                Return gGroupByFields
            End Get
            Set(value As ObservableCollection(Of Tuple(Of String, String)))
                gGroupByFields = value
            End Set
        End Property

        Public Property PageField As String
            Get
                Return gStrPageField
            End Get
            Set(value As String)
                gStrPageField = value
            End Set
        End Property

        Public Property FilterField As String
            Get
                Return gStrFilterField
            End Get
            Set(value As String)
                gStrFilterField = value
            End Set
        End Property

        Public Property FilterValues As Collection(Of String)
            Get
                Return gCollFilterValues
            End Get
            Set(value As Collection(Of String))
                gCollFilterValues = value
            End Set
        End Property

        Public Property SegmentField As String
            Get
                Return gStrSegmentField
            End Get
            Set(value As String)
                gStrSegmentField = value
            End Set
        End Property

        Public Property RowGroupingField1 As String
            Get
                Return gStrRowGroupingField1
            End Get
            Set(value As String)
                gStrRowGroupingField1 = value
            End Set
        End Property

        Public Property RowGroupingField2 As String
            Get
                Return gStrRowGroupingField2
            End Get
            Set(value As String)
                gStrRowGroupingField2 = value
            End Set
        End Property

        Public Property RowGroupingField3 As String
            Get
                Return gStrRowGroupingField3
            End Get
            Set(value As String)
                gStrRowGroupingField3 = value
            End Set
        End Property

        Public Property PageFieldDisplay As String
            Get
                Return gStrPageFieldDisplay
            End Get
            Set(value As String)
                gStrPageFieldDisplay = value
            End Set
        End Property

        Public Property SegmentFieldDisplay As String
            Get
                Return gStrSegmentFieldDisplay
            End Get
            Set(value As String)
                gStrSegmentFieldDisplay = value
            End Set
        End Property

        Public Property RowGroupingField1Display As String
            Get
                Return gStrRowGroupingField1Display
            End Get
            Set(value As String)
                gStrRowGroupingField1Display = value
            End Set
        End Property

        Public Property RowGroupingField2Display As String
            Get
                Return gStrRowGroupingField2Display
            End Get
            Set(value As String)
                gStrRowGroupingField2Display = value
            End Set
        End Property

        Public Property RowGroupingField3Display As String
            Get
                Return gStrRowGroupingField3Display
            End Get
            Set(value As String)
                gStrRowGroupingField3Display = value
            End Set
        End Property

        Public Property ReportingTreeField As String
            Get
                Return gStrReportingTreeField
            End Get
            Set(value As String)
                gStrReportingTreeField = value
            End Set
        End Property

        Public Property InvalidReportingTree As Boolean
            Get
                Return gBlnInvalidReportingTree
            End Get
            Set(value As Boolean)
                gBlnInvalidReportingTree = value
            End Set
        End Property

        ''' <summary>
        ''' Raises PropertyChanged on every set, even when the value is unchanged; ConfigureSetup
        ''' relies on this by setting True and then False to push the state to the UI.
        ''' </summary>
        Public Property ShowDetailRows As Boolean
            Get
                Return mblnShowDetailRows
            End Get
            Set(value As Boolean)
                mblnShowDetailRows = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShowDetailRows"))
            End Set
        End Property

        Public Property ShowSubtotalsAtBottom As Boolean
            Get
                Return mblnShowSubtotalsAtBottom
            End Get
            Set(value As Boolean)
                mblnShowSubtotalsAtBottom = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShowSubtotalsAtBottom"))
            End Set
        End Property
        Public Property ShowDetailEnabled As Boolean
            Get
                Return mblnShowDetailEnabled
            End Get
            Set(value As Boolean)
                mblnShowDetailEnabled = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShowDetailEnabled"))
            End Set
        End Property
        Public Property ShowDetailSupported As Boolean
            Get
                Return mblnShowDetailSupported
            End Get
            Set(value As Boolean)
                mblnShowDetailSupported = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShowDetailSupported"))
            End Set
        End Property
        Public Property ShowDetailWarningToolTipText As String
            Get
                Return mstrShowDetailWarningToolTipText
            End Get
            Set(value As String)
                mstrShowDetailWarningToolTipText = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShowDetailWarningToolTipText"))
            End Set
        End Property
        Public Property ShowDetailToolTipText As String
            Get
                Return mstrShowDetailToolTipText
            End Get
            Set(value As String)
                mstrShowDetailToolTipText = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShowDetailToolTipText"))
            End Set
        End Property

#Region "Basic Funcs"
        ''' <summary>
        ''' Creates every collection empty so the load and save methods can fill them without
        ''' creating them. It then reads whether show-detail is supported and, only when it is,
        ''' queries the account detail size to decide whether the option is enabled. The
        ''' configuration read runs in design mode as well.
        ''' </summary>
        Public Sub New()
            'initialize an empty collection of columns
            gStrTextColumns = New ObservableCollection(Of cReportLayoutItemDataMetro)
            gStrDataColumns = New ObservableCollection(Of cReportLayoutItemDataMetro)
            gStrCustomColumns = New ObservableCollection(Of cReportLayoutItemDataMetro)
            gStrDataRows = New ObservableCollection(Of cReportLayoutItemDataMetro)
            gStrCustomRows = New ObservableCollection(Of cReportLayoutItemDataMetro)
            gStrMeasureColumns = New ObservableCollection(Of ReportColumnSimple)
            gStrLeftColumns = New ObservableCollection(Of ReportColumnSimple)
            gStrRows = New ObservableCollection(Of ReportColumnSimple)
            gStrLayoutOptions = New ObservableCollection(Of cReportOptionItemDataMetro)
            gStrCategories = New ObservableCollection(Of String)
            gCollFilterValues = New Collection(Of String)
            gRowSets = New ObservableCollection(Of RowSetsMeta)
            gGroupByFields = New ObservableCollection(Of Tuple(Of String, String))
            gBlnInvalidReportingTree = False

            'Just so I can develop in visual studio without Excel running
            If IsInDesignMode() Then
                ' Fills the lists with sample items and touches no Excel objects.
                LoadDummyData()
            End If
            ' The layout generator's SupportShowDetail setting decides whether show-detail is
            ' offered at all. When it is not, the option is disabled and unchecked, and no size
            ' query is made.
            Dim config As Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.RDAConfiguration
            config = GetRDAConfiguration()
            ShowDetailSupported = config.LayoutGenerator.SupportShowDetail

            'Show Detail rows options (based on data in memory)
            If ShowDetailSupported Then
                ' Both tooltips get the same text in each branch: the too-much-data text with the
                ' option disabled, otherwise the slow-generation warning with the option enabled.
                If (DoesTotalAccountDetailViaNamedPipeExceedMaxSize()) Then
                    ShowDetailWarningToolTipText = GetResValue("ZENLALIN_SHOWACCOUNTDETAIL_TOOMUCHDATA_TOOLTIP", "This option is disabled as there are too many accounts.")
                    ShowDetailToolTipText = GetResValue("ZENLALIN_SHOWACCOUNTDETAIL_TOOMUCHDATA_TOOLTIP", "This option is disabled as there are too many accounts.")
                    ShowDetailEnabled = False
                Else
                    ShowDetailWarningToolTipText = GetResValue("ZENLALIN_SHOWACCOUNTDETAIL_TOOLTIP", "Selecting this option may slow down the layout generation.")
                    ShowDetailToolTipText = GetResValue("ZENLALIN_SHOWACCOUNTDETAIL_TOOLTIP", "Selecting this option may slow down the layout generation.")
                    ShowDetailEnabled = True
                End If
            Else
                ShowDetailEnabled = False
                ShowDetailRows = False
            End If
        End Sub

        ''' <summary>
        ''' Design-time content only: six sample items each for text, data and calculated columns,
        ''' six current and six balance data rows with the balance rows sign-switched, and three
        ''' calculated rows.
        ''' </summary>
        Private Sub LoadDummyData()
            FillCollection(gStrTextColumns, "DataItem")
            FillCollection(gStrDataColumns, "DataItem")
            FillCollection(gStrCustomColumns, "CalcItem")
            gStrDataRows.Add(New cReportLayoutItemDataMetro("Current01", "Curr 01", "Orange", "", False, False, False, "", ""))
            gStrDataRows.Add(New cReportLayoutItemDataMetro("Current02", "Curr 02", "Orange", "", False, False, False, "", ""))
            gStrDataRows.Add(New cReportLayoutItemDataMetro("Current03", "Curr 03", "Orange", "", False, False, False, "", ""))
            gStrDataRows.Add(New cReportLayoutItemDataMetro("Current04", "Curr 04", "Orange", "", False, False, False, "", ""))
            gStrDataRows.Add(New cReportLayoutItemDataMetro("Current05", "Curr 05", "Orange", "", False, False, False, "", ""))
            gStrDataRows.Add(New cReportLayoutItemDataMetro("Current06", "Curr 06", "Orange", "", False, False, False, "", ""))
            gStrDataRows.Add(New cReportLayoutItemDataMetro("Balance01", "Bal 01", "Red", "", True, False, False, "", ""))
            gStrDataRows.Add(New cReportLayoutItemDataMetro("Balance02", "Bal 02", "Red", "", True, False, False, "", ""))
            gStrDataRows.Add(New cReportLayoutItemDataMetro("Balance03", "Bal 03", "Red", "", True, False, False, "", ""))
            gStrDataRows.Add(New cReportLayoutItemDataMetro("Balance04", "Bal 04", "Red", "", True, False, False, "", ""))
            gStrDataRows.Add(New cReportLayoutItemDataMetro("Balance05", "Bal 05", "Red", "", True, False, False, "", ""))
            gStrDataRows.Add(New cReportLayoutItemDataMetro("Balance06", "Bal 06", "Red", "", True, False, False, "", ""))
            gStrCustomRows.Add(New cReportLayoutItemDataMetro("GP", "Gross Profit", "Red", "", False, False, False, "", ""))
            gStrCustomRows.Add(New cReportLayoutItemDataMetro("NP", "Nett Profit", "Red", "", False, False, False, "", ""))
            gStrCustomRows.Add(New cReportLayoutItemDataMetro("Other", "Other", "Red", "", False, False, False, "", ""))

            LoadLayoutOptionDummyData()
        End Sub

        ''' <summary>
        ''' Has no body; LoadDummyData calls it last.
        ''' </summary>
        Private Sub LoadLayoutOptionDummyData()
        End Sub

        ''' <summary>
        ''' Adds six items named Test01 to Test06, each with the given tag.
        ''' </summary>
        Private Sub FillCollection(ByRef collSet As ObservableCollection(Of cReportLayoutItemDataMetro), ByVal Tag As String)

            collSet.Add(New cReportLayoutItemDataMetro("Test01", "Test01", Tag, "", False, False, False, "", ""))
            collSet.Add(New cReportLayoutItemDataMetro("Test02", "Test02", Tag, "", False, False, False, "", ""))
            collSet.Add(New cReportLayoutItemDataMetro("Test03", "Test03", Tag, "", False, False, False, "", ""))
            collSet.Add(New cReportLayoutItemDataMetro("Test04", "Test04", Tag, "", False, False, False, "", ""))
            collSet.Add(New cReportLayoutItemDataMetro("Test05", "Test05", Tag, "", False, False, False, "", ""))
            collSet.Add(New cReportLayoutItemDataMetro("Test06", "Test06", Tag, "", False, False, False, "", ""))

        End Sub
        ''' <summary>
        ''' Adds six items that alternate Normal and Spacer, starting with Normal.
        ''' </summary>
        Private Sub FillTileCollection(ByRef collSet As ObservableCollection(Of ReportColumnSimple))

            collSet.Add(New ReportColumnSimple("Test01", ReportColumnSimple.eReportColumnSimpleType.Normal))
            collSet.Add(New ReportColumnSimple("Test02", ReportColumnSimple.eReportColumnSimpleType.Spacer))
            collSet.Add(New ReportColumnSimple("Test03", ReportColumnSimple.eReportColumnSimpleType.Normal))
            collSet.Add(New ReportColumnSimple("Test04", ReportColumnSimple.eReportColumnSimpleType.Spacer))
            collSet.Add(New ReportColumnSimple("Test05", ReportColumnSimple.eReportColumnSimpleType.Normal))
            collSet.Add(New ReportColumnSimple("Test06", ReportColumnSimple.eReportColumnSimpleType.Spacer))

        End Sub

        ''' <summary>
        ''' True only while a designer (Visual Studio) hosts the engine.
        ''' </summary>
        Private Function IsInDesignMode() As Boolean
            Return LicenseManager.UsageMode = LicenseUsageMode.Designtime
        End Function

        ''' <summary>
        ''' The detail of all accounts, as the spreadsheet functions add-in would send it over its pipe
        ''' for show-detail rows, is more than MAX_ACCOUNT_DETAIL_BYTES. An add-in that does not
        ''' answer sends nothing (size 0).
        ''' </summary>
        Private Function DoesTotalAccountDetailViaNamedPipeExceedMaxSize() As Boolean
            Return New Sage.BI.ExcelFunctions.RDAtoRDBridge.RDAIPCClient().GetMaxSizeInBytesForAllAccountsLink() > MAX_ACCOUNT_DETAIL_BYTES
        End Function
        ''' <summary>
        ''' The check uses a strict greater-than, so a reported size of exactly 10485760 bytes still
        ''' leaves show-detail enabled, while 10485761 disables it.
        ''' </summary>
        Private Const MAX_ACCOUNT_DETAIL_BYTES As Integer = 10485760

        ''' <summary>
        ''' Takes the tree name without its .tre ending, which is how LoadExtraFields passes it.
        ''' </summary>
        Private Function DoesReportingTreeExist(ByVal TreeName As String) As Boolean
            Return GetReportingTreeManager().DoesTreeExist(TreeName)
        End Function
#End Region

#Region "Layout Functions"

        ''' <summary>
        ''' Has no body; the overload that takes a file name and a new-report flag performs all
        ''' setup.
        ''' </summary>
        Public Sub InitEngine()

        End Sub

        ''' <summary>
        ''' Stores the file name and the flag before ConfigureSetup because the steps it runs read
        ''' the flag, and the stored name is where later saves go.
        ''' </summary>
        Public Sub InitEngine(ByVal ReportFileName As String, ByVal NewReport As Boolean)

            gStrReportDefFilename = ReportFileName
            gBlnNewReport = NewReport
            ConfigureSetup(ReportFileName)

        End Sub

        ''' <summary>
        ''' Loads the designer state in a fixed order, each stage in its own Try so that one failure
        ''' is reported and the rest still run: Excel and the workbook, columns, the saved
        ''' definition, layout options, the row set, group-by fields, and finally the layout lists
        ''' and extra fields. InitRowSet and InitLayoutOptions read the definition,
        ''' LoadGroupByFields reads the parameter set built by InitLayoutOptions, and
        ''' LoadExtraFields resolves display names from the columns and group-by fields loaded
        ''' earlier. workBookFile names the report definition, not a workbook to open.
        ''' </summary>
        Public Sub ConfigureSetup(ByVal workBookFile As String)

            ' A failure here only shows a message box; setup carries on with the application and
            ' workbook fields as they were.
            Try
                'Loads Excel Applications and the work sheet
                gObjXLApp = Globals.ThisAddIn.Application
                gObjXLApp.Visible = True
                gObjWB = gObjXLApp.ActiveWorkbook

            Catch ex As Exception
                MsgBox(GetResValue("ZENLALIN_CREPORTLAYOUT_GETEXCELERROR", "Error Aquiring Excel (Configure Setup)"), MsgBoxStyle.Exclamation, GetResValue("ZENLALIN_CREPORTLAYOUT_GETEXCELERROR_TITLE", "Excel Error"))
            End Try

            Try
                InitColumns()
                LoadColumns()

                'not efficient, but it sets the correct state for the UI control
                If ShowDetailSupported AndAlso Not ShowDetailEnabled Then
                    ' The setter raises PropertyChanged unconditionally, so setting True and then
                    ' False makes bound controls refresh while the value ends False. This happens
                    ' when the option is supported but disabled for too much data.
                    ShowDetailRows = True
                    ShowDetailRows = False
                End If
            Catch ex As Exception
                AppErrorHandler(ex.Message, GetResValue("ZENLALIN_CREPORTLAYOUT_LOADCOLUMNSERROR_TITLE", "Error Loading Columns"))
            End Try

            'setup the report definition
            If Not gBlnNewReport Then
                ' Only an existing report has a definition to load; for a new report the
                ' definition stays Nothing until the first save.
                Try
                    InitReportDefinition(workBookFile)
                Catch ex As Exception
                    AppErrorHandler(ex.Message, GetResValue("ZENLALIN_CREPORTLAYOUT_LOADLAYOUTERROR_TITLE", "Error Loading Layout Definition"))
                End Try
            End If

            Try
                InitLayoutOptions()
            Catch ex As Exception
                ' A timeout is reported with the message from GetRDABridgeTimeOutError instead of
                ' the raw exception text.
                If TypeOf ex Is TimeoutException Then
                    AppErrorHandler(GetRDABridgeTimeOutError().Message, GetResValue("ZENLALIN_CREPORTLAYOUT_LOADLAYOUTOPTIONSERROR_TITLE", "Error Loading Layout Options"))
                Else
                    AppErrorHandler(ex.Message, GetResValue("ZENLALIN_CREPORTLAYOUT_LOADLAYOUTOPTIONSERROR_TITLE", "Error Loading Layout Options"))
                End If
            End Try

            Try
                ' The row set is loaded only when the column set has data columns. InitColumns
                ' creates data columns from raw columns when there are none, so this is skipped
                ' only when the set has neither. If the column set was never built, this line
                ' throws and the failure is reported as a row set error.
                If (gObjCS.DataColumns.Length > 0) Then
                    InitRowSet()
                    LoadRowSet()
                End If
            Catch ex As Exception
                AppErrorHandler(ex.Message, GetResValue("ZENLALIN_CREPORTLAYOUT_LOADROWSETSERROR_TITLE", "Error Loading Row Set"))
            End Try

            Try
                ' Appends the parameters of the parameter set, so it must follow
                ' InitLayoutOptions, which creates that set.
                LoadGroupByFields()
            Catch ex As Exception
                AppErrorHandler(ex.Message, GetResValue("ZENLALIN_CREPORTLAYOUT_LOADGROUPBYERROR_TITLE", "Error Loading Group By fields"))
            End Try

            'load all the laout stuff
            If Not gBlnNewReport Then
                ' All five calls read gObjReportDef, which only existing reports have. One failure
                ' skips the calls after it in this block.
                Try
                    LoadLayoutOptions()
                    LoadMeasureColumns()
                    LoadLeftColumns()
                    LoadRows()
                    LoadExtraFields()
                Catch ex As Exception
                    AppErrorHandler(ex.Message, GetResValue("ZENLALIN_CREPORTLAYOUT_LOADLAYOUTDATAERROR_TITLE", "Error Loading Layout Data"))
                End Try
            End If

        End Sub

        Public Function GetReportDefinitionFilename() As String
            Return gStrReportDefFilename
        End Function

        ''' <summary>
        ''' Changes only the name. Nothing is reloaded, so the next SaveLayout writes the current
        ''' state under this name.
        ''' </summary>
        Public Sub SetReportDefinitionFilename(ByVal Name As String)
            gStrReportDefFilename = Name
        End Sub

        ''' <summary>
        ''' Returns Nothing for an empty or Nothing calculation without asking the column set.
        ''' </summary>
        Public Function GetCalcParts(ByVal Calculation As String) As List(Of Object)
            If String.IsNullOrEmpty(Calculation) Then Return Nothing

            Return gObjCS.GetCalculationElements(Calculation)
        End Function

        ''' <summary>
        ''' The row set is looked up by RowGroupingField1 through a new manager over the workbook on
        ''' every call; an empty calculation returns Nothing before any lookup.
        ''' </summary>
        Public Function GetRowCalcParts(ByVal Calculation As String) As List(Of Object)
            If String.IsNullOrEmpty(Calculation) Then Return Nothing

            Dim objRowSet As XLBI.RowSet
            Dim objRM As New XLBI.RowSetManager(gObjWB)

            objRowSet = objRM.GetExistingRowset(RowGroupingField1)

            Return objRowSet.GetCalculationElements(Calculation)
        End Function

        ''' <summary>
        ''' Returns False for an empty calculation and leaves Errors unchanged. Otherwise the column
        ''' set parses the calculation. On failure, Errors gets a header line plus one line per
        ''' parse error in the form Type (ErrorData), so two errors give three lines. On success,
        ''' Errors is left as it was.
        ''' </summary>
        Public Function ParseCalculation(ByVal Calculation As String, ByRef Errors As String) As Boolean
            Dim objParseRes As XLBI.ExpressionParser.ParseResult
            Dim objParseError As XLBI.ExpressionParser.ParseError
            Dim strErrorMsg As String

            If String.IsNullOrEmpty(Calculation) Then Return False

            objParseRes = gObjCS.ParseCalculation(Calculation, XLBI.ColumnCalculationParser.ColumnPropertyUsedInCalc.IsVariance)
            If Not objParseRes.Success Then
                strErrorMsg = GetResValue("ZENLALIN_CREPORTLAYOUT_PARSEERROR_STARTTEXT", "Formula Parse Error(s):") & vbNewLine
                For Each objParseError In objParseRes.Errors
                    strErrorMsg = strErrorMsg & objParseError.Type.ToString() & " (" & objParseError.ErrorData & ")" & vbNewLine

                Next
                Errors = strErrorMsg
            End If

            Return objParseRes.Success

        End Function

        ''' <summary>
        ''' Works like ParseCalculation, but parses against the row set named by RowGroupingField1
        ''' rather than the column set.
        ''' </summary>
        Public Function ParseRowCalculation(ByVal Calculation As String, ByRef Errors As String) As Boolean
            Dim objParseRes As XLBI.ExpressionParser.ParseResult
            Dim objParseError As XLBI.ExpressionParser.ParseError
            Dim strErrorMsg As String
            Dim objRowSet As XLBI.RowSet

            If String.IsNullOrEmpty(Calculation) Then Return False

            Dim objRM As New XLBI.RowSetManager(gObjWB)
            objRowSet = objRM.GetExistingRowset(RowGroupingField1)

            objParseRes = objRowSet.ParseCalculation(Calculation)
            If Not objParseRes.Success Then
                strErrorMsg = GetResValue("ZENLALIN_CREPORTLAYOUT_PARSEERROR_STARTTEXT", "Formula Parse Error(s):") & vbNewLine
                For Each objParseError In objParseRes.Errors
                    strErrorMsg = strErrorMsg & objParseError.Type.ToString() & " (" & objParseError.ErrorData & ")" & vbNewLine

                Next
                Errors = strErrorMsg
            End If

            Return objParseRes.Success

        End Function

        ''' <summary>
        ''' Removes the calculated column whose Name equals Id from the column set and saves the
        ''' set, then removes the matching CustomColumns item. The list item is removed even when
        ''' the column set holds no such column. Any exception is shown in a message box and not
        ''' rethrown.
        ''' </summary>
        Public Sub DeleteCalculation(ByVal Id As String)
            Dim objCalcColumn As XLBI.CalcColumn
            Dim index As Integer

            Try
                For Each objCalcColumn In gObjCS.CalcColumns
                    If objCalcColumn.Name = Id Then
                        gObjCS.DeleteCalcColumn(objCalcColumn)
                        gObjCS.Save()
                        ' Leaving right after the delete stops the enumeration from continuing
                        ' over the changed collection.
                        Exit For
                    End If
                Next

                'remove from observable collection
                For index = 0 To CustomColumns.Count - 1
                    ' The loop bound is fixed when the loop starts, so it must stop after
                    ' RemoveAt; continuing would index past the end of the shortened list.
                    If CustomColumns(index).Name = Id Then
                        CustomColumns.RemoveAt(index)
                        Exit For
                    End If
                Next
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, GetResValue("ZENLALIN_CREPORTLAYOUT_FORMULADELETEERROR", "Error Deleting Formula"))
            End Try
        End Sub

        ''' <summary>
        ''' Finds the row by ID in the row set of RowGroupingField1, then deletes it and saves the
        ''' workbook only if it was found. Afterwards it removes the CustomRows item whose Name
        ''' equals Id. Errors are shown in a message box.
        ''' </summary>
        Public Sub DeleteRowCalculation(ByVal Id As String)
            Dim objRowSet As XLBI.RowSet
            Dim objRow As XLBI.RowSetRowBase
            Dim objRM As XLBI.RowSetManager
            Dim index As Integer

            Try
                objRM = New XLBI.RowSetManager(gObjWB)
                objRowSet = objRM.GetExistingRowset(RowGroupingField1)
                objRow = Nothing

                'Get the Target Row
                For index = 0 To objRowSet.Rows.Count - 1
                    If objRowSet.Rows(index).ID = Id Then
                        objRow = objRowSet.Rows(index)
                        Exit For
                    End If
                Next

                'Remove the Row 
                If objRow IsNot Nothing Then
                    objRowSet.DeleteRow(objRow)
                    objRowSet.SaveToWorkbook(gObjWB)
                End If

                For index = 0 To CustomRows.Count - 1
                    If CustomRows(index).Name = Id Then
                        CustomRows.RemoveAt(index)
                        Exit For
                    End If
                Next

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, GetResValue("ZENLALIN_CREPORTLAYOUT_ROWFORMULADELETEERROR", "Error Deleting Row Formula"))
            End Try
        End Sub

        ''' <summary>
        ''' Creates or edits a calculated column and mirrors the change into CustomColumns. A new
        ''' column gets Id as its name, Name as its alias and design display name, division-by-zero
        ''' handling, and the "0.00%" format when Percentage is True (otherwise an empty format),
        ''' and the set is saved at once. An edit finds the column by Id and changes only its
        ''' calculation, format and variance flag, while the list item is rebuilt with the given
        ''' Name.
        ''' </summary>
        Public Sub SaveCalculation(ByVal Calculation As String, ByVal Id As String, Name As String, ByVal NewFormula As Boolean, ByVal Percentage As Boolean, ByVal Variance As Boolean)
            Dim objCalcCol As XLBI.CalcColumn
            Dim objCalcColumn As XLBI.CalcColumn
            Dim index As Integer

            Try
                If NewFormula Then
                    objCalcCol = gObjCS.GetNewCalcColumn()

                    objCalcCol.Name = Id
                    objCalcCol.AliasName = Name
                    objCalcCol.DesignDisplayNameCalc = Name
                    objCalcCol.Calculation = Calculation
                    objCalcCol.HandleDivByZero = True
                    If Percentage Then
                        objCalcCol.CustomDefaultNumberFormat = "0.00%"
                    Else
                        objCalcCol.CustomDefaultNumberFormat = ""
                    End If
                    objCalcCol.IsVariance = Variance

                    gObjCS.AddCalculatedColumn(objCalcCol)

                    gObjCS.Save()
                Else
                    For Each objCalcColumn In gObjCS.CalcColumns
                        If objCalcColumn.Name = Id Then
                            objCalcColumn.Calculation = Calculation
                            If Percentage Then
                                objCalcColumn.CustomDefaultNumberFormat = "0.00%"
                            Else
                                objCalcColumn.CustomDefaultNumberFormat = ""
                            End If
                            objCalcColumn.IsVariance = Variance

                            gObjCS.Save()
                            Exit For
                        End If
                    Next
                End If

                'Add the Calc to the observable collection
                If NewFormula Then
                    ' New items are appended at the end, while edited items are replaced in place,
                    ' so they keep their position in the list.
                    CustomColumns.Add(New cReportLayoutItemDataMetro(Id, Name, "CalcItem", Calculation, False, Percentage, Variance, "", ""))
                Else
                    For index = 0 To CustomColumns.Count - 1
                        If CustomColumns(index).Name = Id Then
                            CustomColumns(index) = New cReportLayoutItemDataMetro(Id, Name, "CalcItem", Calculation, False, Percentage, Variance, "", "")
                            Exit For
                        End If
                    Next
                End If

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, GetResValue("ZENLALIN_CREPORTLAYOUT_FORMULASAVEERROR", "Error Saving Formula"))
            End Try
        End Sub

        ''' <summary>
        ''' Creates or edits a calculated row in the row set of RowGroupingField1 and mirrors it
        ''' into CustomRows, mapping the percentage flag to the "0.00%" format as for columns. An
        ''' edit casts the found row to a calculated row, so an Id that belongs to a data row throws
        ''' and ends in the error message box.
        ''' </summary>
        Public Sub SaveRowCalculation(ByVal Calculation As String, ByVal Id As String, Name As String, ByVal NewFormula As Boolean, ByVal Percentage As Boolean)
            Dim strRowCode As String
            Dim objCalcRow As XLBI.RowSetCalcRow
            Dim objRowSet As XLBI.RowSet
            Dim objRow As XLBI.RowSetRowBase
            Dim objRM As XLBI.RowSetManager
            Dim index As Integer

            Try
                objRM = New XLBI.RowSetManager(gObjWB)
                objRowSet = objRM.GetExistingRowset(RowGroupingField1)
                strRowCode = ""
                If NewFormula Then
                    objCalcRow = New XLBI.RowSetCalcRow(Name, Calculation)

                    If Percentage Then
                        objCalcRow.CustomDefaultNumberFormat = "0.00%"
                    Else
                        objCalcRow.CustomDefaultNumberFormat = ""
                    End If
                    objCalcRow.HandleDivByZero = True

                    ' A new row takes its own generated ID as its row code, and Id is overwritten
                    ' with that ID. The caller's Id is therefore not used for a new row, and the
                    ' list item carries the generated ID.
                    objCalcRow.RowCode = objCalcRow.ID
                    strRowCode = objCalcRow.ID
                    Id = objCalcRow.ID
                    objRowSet.AddRow(objCalcRow)
                    objRowSet.SaveToWorkbook(gObjWB)
                Else
                    For Each objRow In objRowSet.Rows
                        If objRow.ID = Id Then
                            DirectCast(objRow, XLBI.RowSetCalcRow).Calculation = Calculation
                            If Percentage Then
                                DirectCast(objRow, XLBI.RowSetCalcRow).CustomDefaultNumberFormat = "0.00%"
                            Else
                                DirectCast(objRow, XLBI.RowSetCalcRow).CustomDefaultNumberFormat = ""
                            End If
                            ' An edit keeps the row's existing row code and text; only the
                            ' calculation and the format change in the row set.
                            strRowCode = objRow.RowCode
                            objRowSet.SaveToWorkbook(gObjWB)
                            Exit For
                        End If
                    Next
                End If

                'Add the Calc to the observable collection
                If NewFormula Then
                    CustomRows.Add(New cReportLayoutItemDataMetro(Id, Name, "CalcItem", Calculation, False, Percentage, False, "", strRowCode))
                Else
                    For index = 0 To CustomRows.Count - 1
                        If CustomRows(index).Name = Id Then
                            ' Matched by Name against Id, which is the same key used when the list
                            ' was loaded from row IDs.
                            CustomRows(index) = New cReportLayoutItemDataMetro(Id, Name, "CalcItem", Calculation, False, Percentage, False, "", strRowCode)
                            Exit For
                        End If
                    Next
                End If

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, GetResValue("ZENLALIN_CREPORTLAYOUT_ROWFORMULASAVEERROR", "Error Saving Row Formula"))
            End Try
        End Sub

#End Region

#Region "Columns"

        Private Sub InitColumns()

            'IMPORTANT Excel must be Active WorkSheet
            'First initialize the row groups and columns
            gObjCS = New XLBI.ColumnSet(gObjWB, Globals.ThisAddIn.GetFirstSheetName())
            gObjCS.ReportDesignMode = True

            'load the raw column set into the data column set, for use as an example for the user
            'of what columns are available for use 
            'check that this is only done if there are no data columns. No need to load 
            'columns on reports with data columns.
            If (gObjCS.DataColumns.Length = 0) Then
                ' When the set has no data columns, each raw column becomes a data column with the
                ' raw column's name, so a new layout starts with every available column listed.
                Dim objColumn As XLBI.StaticColumn
                Dim objRawCol As XLBI.RawColumn

                For Each objRawCol In gObjCS.RawColumns
                    objColumn = gObjCS.GetNewDataColumn()
                    objColumn.Name = objRawCol.Name
                    gObjCS.AddDataColumn(objColumn)
                Next
            End If


        End Sub

        ''' <summary>
        ''' Lower-cases the value before both the check and the add, so "Actual" and "actual" give a
        ''' single entry.
        ''' </summary>
        Private Sub AddCategory(ByVal category As String)
            If gStrCategories.Contains(category.ToLower) = False Then
                gStrCategories.Add(category.ToLower)
            End If
        End Sub

        ''' <summary>
        ''' Drops the empty category that LoadColumns adds for data items that have no known prefix.
        ''' </summary>
        Private Sub FinalizeCategories()
            If gStrCategories.Contains("") Then
                gStrCategories.Remove("")
            End If


        End Sub

        ''' <summary>
        ''' Rebuilds TextColumns and DataColumns from the column set's data columns, and
        ''' CustomColumns from its calculated columns, skipping items with an empty name and
        ''' trimming display names. Only data columns whose warehouse type is DataItem go to
        ''' DataColumns and get a category; all others go to TextColumns with an empty category.
        ''' </summary>
        Private Sub LoadColumns()
            Dim objColumn As XLBI.StaticColumn
            Dim objCalcColumn As XLBI.CalcColumn
            Dim Tag As String
            Dim IsDataItem As Boolean
            Dim strCategory As String
            Dim strDisplayName As String
            Dim blnPercentageRow As Boolean

            'Data Coulmns
            TextColumns.Clear()
            DataColumns.Clear()

            For Each objColumn In gObjCS.DataColumns
                If Not String.IsNullOrEmpty(objColumn.Name) Then
                    Tag = IIf(objColumn.Name = objColumn.DesignDisplayName, "DataItem", "DataItem")
                    strCategory = ""
                    If objColumn.DatawarehouseType = XLBI.StaticColumn.DWTypes.DataItem Then
                        ' The prefix checks ignore case: "BudCur01" gives "budget", "BalPrev12"
                        ' gives "prior", and a name that matches none, such as "Qty", keeps the
                        ' empty category. A name shorter than a prefix simply fails that check.
                        If Left(objColumn.Name, Len("ACTUAL")).ToUpper = "ACTUAL" Then strCategory = "actual"
                        If Left(objColumn.Name, Len("BUDCUR")).ToUpper = "BUDCUR" Then strCategory = "budget"
                        If Left(objColumn.Name, Len("BALPREV")).ToUpper = "BALPREV" Then strCategory = "prior"

                        'Add Trim to display names
                        DataColumns.Add(New cReportLayoutItemDataMetro(objColumn.Name, Trim(objColumn.DesignDisplayName), Tag, "", False, False, False, strCategory, ""))
                        AddCategory(strCategory)
                    Else
                        'Add Trim to display names
                        TextColumns.Add(New cReportLayoutItemDataMetro(objColumn.Name, Trim(objColumn.DesignDisplayName), Tag, "", False, False, False, strCategory, ""))
                    End If
                End If
            Next
            FinalizeCategories()
            'Custom Data
            blnPercentageRow = False
            CustomColumns.Clear()
            ' A calculated column whose format is exactly "0.00%" is listed as a percentage, and
            ' the variance flag is copied directly from the column.
            For Each objCalcColumn In gObjCS.CalcColumns
                If Not String.IsNullOrEmpty(objCalcColumn.Name) Then

                    If objCalcColumn.CustomDefaultNumberFormat IsNot Nothing Then
                        blnPercentageRow = (objCalcColumn.CustomDefaultNumberFormat = "0.00%")
                    End If
                    'Add Trim to display names
                    CustomColumns.Add(New cReportLayoutItemDataMetro(objCalcColumn.Name, Trim(objCalcColumn.DesignDisplayName), "CalcItem", objCalcColumn.Calculation, False, blnPercentageRow, objCalcColumn.IsVariance, "", ""))
                End If
            Next
        End Sub

#End Region

#Region "Rows"

        ''' <summary>
        ''' For an existing report with vertical group-by columns, sets RowGroupingField1 and its
        ''' display name from the first of them and fetches the row set of that name. It does
        ''' nothing for a new report or a definition without group-by columns.
        ''' </summary>
        Private Sub InitGroupSet()

            'load the saved value
            If Not gBlnNewReport AndAlso gObjReportDef.VerticalGroupByColumns.Count > 0 Then

                RowGroupingField1 = gObjReportDef.VerticalGroupByColumns(0).Name
                'may load a different display column name from the report def
                RowGroupingField1Display = GetDisplayNameFromName(RowGroupingField1)
                gObjGS = New XLBI.RowSetManager(gObjWB).GetExistingRowset(RowGroupingField1)

            End If


        End Sub

        ''' <summary>
        ''' Sets only RowGroupingField1, using the field name itself as the display name, and
        ''' LoadRowSet then reads the row set by that name. AndAlso keeps the definition, which is
        ''' Nothing for new reports, from being read.
        ''' </summary>
        Private Sub InitRowSet()

            'load the saved value
            If Not gBlnNewReport AndAlso gObjReportDef.VerticalGroupByColumns.Count > 0 Then

                RowGroupingField1 = gObjReportDef.VerticalGroupByColumns(0).Name
                'may load a different display column name from the report def
                RowGroupingField1Display = RowGroupingField1

            End If


        End Sub

        'Gets where to find the display name for a data field on the layout. Transaction fields
        'may have different display columns from other columns. Only works for the strong typed
        'data fields, not transaction fields. If cannot be found, return empty string
        Private Function GetDisplayNameFromName(ByVal Name As String) As String
            ' Returns the first display name found, searching text columns, then data columns,
            ' then group-by fields. An empty string also marks "not found", so a match with an
            ' empty display name lets the search continue to the next collection. With no match
            ' anywhere, the result is empty.
            Dim Res As String = ""

            'have to search through the text and data column collections
            'and the group by fields
            For Each data As cReportLayoutItemDataMetro In TextColumns
                If data.Name = Name Then
                    Res = data.DisplayName
                    Exit For
                End If
            Next

            If Res = "" Then
                For Each data As cReportLayoutItemDataMetro In DataColumns
                    If data.Name = Name Then
                        Res = data.DisplayName
                        Exit For
                    End If
                Next
            End If

            If Res = "" Then
                For Each data As Tuple(Of String, String) In GroupByFields
                    If data.Item1 = Name Then
                        Res = data.Item2
                        Exit For
                    End If
                Next
            End If

            Return Res
        End Function

        ''' <summary>
        ''' Switches the row grouping to NewField: it sets both fields, fetches or creates the row
        ''' set of that name, saves it, and loads its rows into DataRows and CustomRows through
        ''' LoadGroupSet.
        ''' </summary>
        Public Sub ReloadGroupSet(ByVal NewField As String, ByVal NewFieldDisplay As String)

            RowGroupingField1 = NewField
            'This is set through the Reporting Tree field now
            RowGroupingField1Display = NewFieldDisplay
            ' The field's row groups are the rows of the row set of that name; a new one is made empty.
            Dim objRM As New XLBI.RowSetManager(gObjWB)
            gObjGS = If(objRM.DoesRowSetExist(NewField), objRM.GetExistingRowset(NewField), objRM.GetNewRowSet(NewField))

            gObjGS.SaveToWorkbook(gObjWB)
            LoadGroupSet()

        End Sub

        ''' <summary>
        ''' The row is found by its display text, and the first data row with that text is toggled.
        ''' Count counts the data rows before it that LoadRowSet puts in DataRows (those whose text is
        ''' not empty or only whitespace), so DataRows must hold those rows in the same order.
        ''' </summary>
        Public Sub ToggleGroupSetSign(ByVal Name As String)
            Dim Count As Integer = 0 'for changing the datarows
            'names can be passed just as before, so have to do
            'some handling of variance on the expersses/for function in order not to confuse it
            ' but they do expect no duplicat names in rowgroup sets, so it's okay

            Dim strRowGroupingField As String = RowGroupingField1
            Dim lstRowGroupSetNames As System.Collections.Generic.List(Of String)
            Dim intIndex As Integer
            Dim objRM As New XLBI.RowSetManager(gObjWB)
            lstRowGroupSetNames = objRM.GetRowsetNameList()
            ' IndexOf is an exact, case-sensitive match on the name. When RowGroupingField1 names
            ' no row set, nothing is toggled or saved.
            intIndex = lstRowGroupSetNames.IndexOf(strRowGroupingField)
            If intIndex >= 0 Then
                Dim objRowSet As XLBI.RowSet
                Dim row As XLBI.RowSetRowBase

                objRowSet = objRM.GetExistingRowset(lstRowGroupSetNames(intIndex))
                For Each row In objRowSet.Rows
                    If TypeOf (row) Is XLBI.RowSetDataRow Then
                        ' The row text is compared untrimmed, while DataRows holds trimmed text,
                        ' so a name taken from DataRows only matches rows whose text has no
                        ' surrounding spaces.
                        If DirectCast(row, XLBI.RowSetDataRow).Text = Name Then
                            DirectCast(row, XLBI.RowSetDataRow).SwitchSign = Not DirectCast(row, XLBI.RowSetDataRow).SwitchSign

                            objRowSet.SaveToWorkbook(gObjWB)

                            ' Example: the rows are Sales, a blank data row, a calculated row,
                            ' then Costs. Toggling Costs counts only Sales, because the blank row
                            ' is skipped and calculated rows are never counted, so Count is 1,
                            ' which is where LoadRowSet placed Costs in DataRows.
                            DataRows.Item(Count).SwitchSign = DirectCast(row, XLBI.RowSetDataRow).SwitchSign

                            Exit For
                        ElseIf Not String.IsNullOrEmpty(Trim(DirectCast(row, XLBI.RowSetDataRow).Text)) Then
                            Count += 1
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Returns at once when no row set is held. Otherwise it rebuilds DataRows from the data
        ''' rows with a non-empty ID and CustomRows from the calculated rows with a non-empty ID,
        ''' keeping row-set order within each kind. Unlike LoadRowSet, it filters on ID rather than
        ''' text and stores no row code, so data rows with blank text do appear here.
        ''' </summary>
        Private Sub LoadGroupSet()
            If gObjGS Is Nothing Then Return
            Dim objDataGroup As XLBI.RowSetDataRow
            Dim objCalcGroup As XLBI.RowSetCalcRow
            Dim Tag As String
            Dim IsDataItem As Boolean
            Dim blnPercentageRow As Boolean

            'Data rows
            DataRows.Clear()

            For Each objDataGroup In gObjGS.Rows.OfType(Of XLBI.RowSetDataRow)
                If Not String.IsNullOrEmpty(objDataGroup.ID) Then
                    Tag = "DataItem" 'objDataGroup.Name Column
                    'Add Trim to display names
                    DataRows.Add(New cReportLayoutItemDataMetro(objDataGroup.ID, Trim(objDataGroup.Text), Tag, "", objDataGroup.SwitchSign, False, False, "", ""))
                End If
            Next

            'Calculated rows
            blnPercentageRow = False
            CustomRows.Clear()
            For Each objCalcGroup In gObjGS.Rows.OfType(Of XLBI.RowSetCalcRow)
                If objCalcGroup.CustomDefaultNumberFormat IsNot Nothing Then
                    blnPercentageRow = (objCalcGroup.CustomDefaultNumberFormat = "0.00%")
                End If

                If Not String.IsNullOrEmpty(objCalcGroup.ID) Then
                    'Add Trim to display names
                    CustomRows.Add(New cReportLayoutItemDataMetro(objCalcGroup.ID, Trim(objCalcGroup.Text), "CalcItem", objCalcGroup.Calculation, False, blnPercentageRow, False, "", ""))
                End If
            Next

        End Sub

        ''' <summary>
        ''' Sets the grouping fields and reloads DataRows and CustomRows from the workbook's row set
        ''' of that name. Unlike ReloadGroupSet, it creates no row set, so an unknown name leaves
        ''' both lists empty.
        ''' </summary>
        Public Sub ReloadRowSet(ByVal NewField As String, ByVal NewFieldDisplay As String)

            RowGroupingField1 = NewField
            'This set in the Reporting Tree field set now
            RowGroupingField1Display = NewFieldDisplay

            LoadRowSet()

        End Sub

        ''' <summary>
        ''' Finds the row set named by RowGroupingField1 among the workbook's row sets and lists its
        ''' rows in order. Data rows with non-blank text go to DataRows with their sign switch and
        ''' row code; calculated rows go to CustomRows with their calculation, percentage flag and
        ''' row code. Rows of any other kind are ignored.
        ''' </summary>
        Private Sub LoadRowSet()
            Dim strRowGroupingField As String
            Dim lstRowGroupSetNames As System.Collections.Generic.List(Of String)
            Dim intIndex As Integer

            'variance for " namesm on the expressions ql() function. This is fine
            'in their table they have no duplicates in the name.

            strRowGroupingField = RowGroupingField1
            Dim objRM As New XLBI.RowSetManager(gObjWB)
            lstRowGroupSetNames = objRM.GetRowsetNameList()
            intIndex = lstRowGroupSetNames.IndexOf(strRowGroupingField)

            'Data rows
            DataRows.Clear()
            ' Both lists are cleared before the lookup, so when no row set matches they end up
            ' empty rather than keeping the previous field's rows.
            CustomRows.Clear()
            If intIndex >= 0 Then
                Dim objRowSet As XLBI.RowSet
                Dim objCalcRow As XLBI.RowSetCalcRow
                Dim row As XLBI.RowSetRowBase
                Dim blnPercentageRow As Boolean
                objRowSet = objRM.GetExistingRowset(lstRowGroupSetNames(intIndex))
                For Each row In objRowSet.Rows
                    If TypeOf (row) Is XLBI.RowSetDataRow Then
                        ' Data rows whose text is empty or only spaces are left out, and
                        ' ToggleGroupSetSign relies on this same rule to find positions in
                        ' DataRows.
                        If Not String.IsNullOrEmpty(Trim(DirectCast(row, XLBI.RowSetDataRow).Text)) Then
                            'Add Trim to display names
                            DataRows.Add(New cReportLayoutItemDataMetro(row.ID, Trim(DirectCast(row, XLBI.RowSetDataRow).Text), "DataItem", "", DirectCast(row, XLBI.RowSetDataRow).SwitchSign, False, False, "", DirectCast(row, XLBI.RowSetDataRow).RowCode))
                        End If

                    ElseIf TypeOf (row) Is XLBI.RowSetCalcRow Then
                        objCalcRow = DirectCast(row, XLBI.RowSetCalcRow)
                        ' Reset for each row, so a calculated row without a format is never listed
                        ' as a percentage.
                        blnPercentageRow = False
                        If objCalcRow.CustomDefaultNumberFormat IsNot Nothing Then
                            blnPercentageRow = (objCalcRow.CustomDefaultNumberFormat = "0.00%")
                        End If

                        'Add Trim to display names
                        CustomRows.Add(New cReportLayoutItemDataMetro(row.ID, Trim(DirectCast(row, XLBI.RowSetCalcRow).Text), "CalcItem", DirectCast(row, XLBI.RowSetCalcRow).Calculation, False, blnPercentageRow, False, "", DirectCast(row, XLBI.RowSetCalcRow).RowCode))

                    End If
                Next
            End If


        End Sub

#End Region

#Region "Extra Fields"

        ''' <summary>
        ''' Adds a name and display-name pair for each parameter whose lookup is not a fiscal time
        ''' selection; parameters with no lookup are always added. Nothing is cleared first, so
        ''' every call appends to GroupByFields.
        ''' </summary>
        Private Sub LoadGroupByFields()

            If gobjPS Is Nothing OrElse gobjPS.Parameters Is Nothing Then
                Return
            End If

            For Each objParam As XLBI.Parameter In gobjPS.Parameters

                Dim ParameterName As String = objParam.Name

                Dim ParameterDisplayName As String = objParam.DisplayName
                'Issue 2126
                'We exclude the Time and Business Unit from being displayed. The Time fields we add in the Quarter, year and month.
                'Ideally we will use a Parameter.IsReportable property if one was created. Until then, we will continue
                'using this logic to ensure Time and Business Unit parameters are excluded. See changeset 36253 for the logic that adds them in.
                Dim blnExcludeParam As Boolean = False
                If objParam.Lookup IsNot Nothing Then
                    If objParam.Lookup.Type = XLBI.ParameterLookup.LookupTypes.FiscalTimeSelect Then
                        blnExcludeParam = True
                    End If
                End If

                If Not blnExcludeParam Then
                    Me.gGroupByFields.Add(New Tuple(Of String, String)(ParameterName, ParameterDisplayName))
                End If
            Next

        End Sub

#End Region

#Region "ReportDef"

        ''' <summary>
        ''' Gets the existing definition by name from the workbook, or a new one when the new-report
        ''' flag is set. ConfigureSetup calls it only for existing reports.
        ''' </summary>
        Private Sub InitReportDefinition(ByVal reportDefinitionFile As String)
            Dim objRM As New XLBI.ReportManager(gObjWB)

            If gBlnNewReport Then
                gObjReportDef = objRM.GetNewReport(reportDefinitionFile)
            Else
                gObjReportDef = objRM.GetExistingReport(reportDefinitionFile)
            End If
        End Sub

        'Save the whole thing
        Private Function SaveReportDefinition(ByRef ErrorMessage As String) As Boolean
            ' Builds a definition from GetNewReport, not from the loaded one, fills it from the
            ' designer state, and saves it to the workbook. From the loaded definition, only the
            ' number format, heading and heading style are copied. Returns True on success. On any
            ' exception it returns False, puts the message into ErrorMessage and leaves
            ' gObjReportDef unchanged.
            Dim success As Boolean = False

            Try

                Dim objRM As New XLBI.ReportManager(gObjWB)
                Dim objReportDef As XLBI.ReportDefinition = objRM.GetNewReport(gStrReportDefFilename)

                ' Needs at least one identifier column in the column set; otherwise indexing
                ' throws and the save fails. The first identifier column is set here and is also
                ' added again, together with the rest, in the loop below.
                objReportDef.IdentifierColumn = New XLBI.ReportColumn With {.Name = gObjCS.IdentifierColumns(0).Name, .Type = XLBI.ReportColumn.ReportColumnType.Measure}

                For Each col In gObjCS.IdentifierColumns
                    objReportDef.AddIdentifierColumn(New XLBI.ReportColumn With {.Name = col.Name, .Type = XLBI.ReportColumn.ReportColumnType.Measure})
                Next

                Dim objReportFilter As New XLBI.ReportFilter()

                ' FilterField is written even when empty, and every entry of FilterValues becomes
                ' one filter value, in order.
                objReportFilter.FilterColumn = FilterField

                For Each strFilterValue As String In FilterValues
                    Dim objReportFilterValue As New XLBI.ReportFilterValue()
                    objReportFilterValue.Value = strFilterValue
                    objReportFilter.AddFilterValue(objReportFilterValue)
                Next

                objReportDef.Filter = objReportFilter

                Dim objParams As New List(Of XLBI.ReportParameter)
                ' Each layout option becomes a parameter whose values are the selected IDs and
                ' whose display values are the selected texts.
                For Each objOption As cReportOptionItemDataMetro In LayoutOptions
                    Dim objReportParam As New XLBI.ReportParameter
                    objReportParam.Name = objOption.Name
                    objReportParam.Values = objOption.SelectedIDValues.ToArray()
                    objReportParam.DisplayValues = objOption.SelectedValues.ToArray()
                    objParams.Add(objReportParam)
                Next
                objReportDef.Parameters = objParams.ToArray()

                ' Left columns are always written as measures, whatever their simple type.
                For Each objColumnSimple In LeftColumns
                    Dim objColumn As New XLBI.ReportColumn
                    objColumn.Name = objColumnSimple.Name
                    objColumn.Type = XLBI.ReportColumn.ReportColumnType.Measure
                    objReportDef.AddLeftColumn(objColumn)
                Next

                ' Normal maps to Measure and any other simple type maps to Spacer. GetSimpleRC
                ' maps back the same way, so measure columns and rows keep their spacers across a
                ' save and a load.
                For Each objColumnSimple In MeasureColumns
                    Dim objColumn As New XLBI.ReportColumn
                    objColumn.Name = objColumnSimple.Name
                    objColumn.Type = IIf(objColumnSimple.Type = ReportColumnSimple.eReportColumnSimpleType.Normal, XLBI.ReportColumn.ReportColumnType.Measure, XLBI.ReportColumn.ReportColumnType.Spacer)
                    objReportDef.AddMeasureColumn(objColumn)
                Next

                For Each objColumnSimple In Rows
                    Dim objOrderItem As New XLBI.ReportGroupOrderItem
                    objOrderItem.ID = objColumnSimple.Name
                    objOrderItem.Type = IIf(objColumnSimple.Type = ReportColumnSimple.eReportColumnSimpleType.Normal, XLBI.ReportColumn.ReportColumnType.Measure, XLBI.ReportColumn.ReportColumnType.Spacer)
                    objReportDef.AddCustomGroupOrderItem(objOrderItem)
                Next

                ' On a new report's first save there is no loaded definition, so only the default
                ' number format is set, and the heading and style stay as GetNewReport left them.
                If gObjReportDef IsNot Nothing Then
                    objReportDef.DefaultMeasureColsNumberFormat = gObjReportDef.DefaultMeasureColsNumberFormat
                    objReportDef.ReportHeading = gObjReportDef.ReportHeading
                    objReportDef.ReportHeadingStyle = gObjReportDef.ReportHeadingStyle
                Else
                    objReportDef.DefaultMeasureColsNumberFormat = "### ### ###;[Red](### ### ###)"
                End If

                ' The header and footer regions are cleared on every save.
                objReportDef.HeaderRegion = Nothing
                objReportDef.FooterRegion = Nothing


                If Not String.IsNullOrEmpty(Me.PageField) Then
                    Dim objPageField As New XLBI.ReportColumn
                    objPageField.Name = Me.PageField
                    objReportDef.PageField = objPageField
                End If

                If Not String.IsNullOrEmpty(Me.SegmentField) Then
                    Dim objSegmentField As New XLBI.ReportColumn
                    objSegmentField.Name = Me.SegmentField
                    objReportDef.HorizontalGroupByColumn = objSegmentField

                    'If layout options have been selected, set the display values for the segment
                    If Me.LayoutOptions IsNot Nothing AndAlso Me.LayoutOptions.Count > 0 Then
                        For Each objOption As cReportOptionItemDataMetro In Me.LayoutOptions
                            If String.IsNullOrEmpty(objOption.Name) Then Continue For
                            If (objOption.Name.ToUpper = Me.SegmentField.ToUpper) Then
                                If objOption.SelectedValues IsNot Nothing AndAlso objOption.SelectedIDValues IsNot Nothing Then
                                    ' The option is matched to the segment field ignoring case.
                                    ' Values are copied only when both lists exist, are non-empty
                                    ' and have the same length: three texts with three IDs are
                                    ' copied, while three texts with two IDs leave the segment
                                    ' values unset.
                                    If objOption.SelectedValues.Count > 0 AndAlso objOption.SelectedIDValues.Count > 0 AndAlso objOption.SelectedIDValues.Count = objOption.SelectedValues.Count Then
                                        objReportDef.HorizontalGroupByDisplayValues = objOption.SelectedValues.ToArray()
                                        objReportDef.HorizontalGroupByValues = objOption.SelectedIDValues.ToArray()
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If


                ' Only non-empty grouping fields are added, in the order 1, 2, 3, so gaps close
                ' up. With fields 1 and 3 set, the definition gets two group-by columns, and
                ' LoadExtraFields reads the second back as RowGroupingField2.
                Dim listGroupByColumns As New List(Of XLBI.ReportColumn)

                If Not String.IsNullOrEmpty(Me.RowGroupingField1) Then
                    Dim objRowGroup1 As New XLBI.ReportColumn
                    objRowGroup1.Name = Me.RowGroupingField1
                    listGroupByColumns.Add(objRowGroup1)
                End If

                If Not String.IsNullOrEmpty(Me.RowGroupingField2) Then
                    Dim objRowGroup2 As New XLBI.ReportColumn
                    objRowGroup2.Name = Me.RowGroupingField2
                    listGroupByColumns.Add(objRowGroup2)
                End If

                If Not String.IsNullOrEmpty(Me.RowGroupingField3) Then
                    Dim objRowGroup3 As New XLBI.ReportColumn
                    objRowGroup3.Name = Me.RowGroupingField3
                    listGroupByColumns.Add(objRowGroup3)
                End If

                For Each objRowGroup In listGroupByColumns
                    objReportDef.AddGroupByColumn(objRowGroup)
                Next

                ' The tree name is stored with a .tre ending unless it already ends that way in
                ' any case: "Regions" becomes "Regions.tre", and "Regions.TRE" is kept as it is.
                If Not String.IsNullOrEmpty(Me.ReportingTreeField) Then
                    If Me.ReportingTreeField.ToLower().EndsWith(".tre") Then
                        objReportDef.ReportingTreeName = Me.ReportingTreeField
                    Else
                        objReportDef.ReportingTreeName = Me.ReportingTreeField & ".tre"
                    End If
                End If

                ' Stored as shown in the designer; when loading, LoadExtraFields ignores the
                ' stored ShowDetailRows if the option is disabled.
                objReportDef.ShowDetailRows = ShowDetailRows
                objReportDef.SubtotalsAtBottom = ShowSubtotalsAtBottom

                ' Only after this save succeeds does the new definition replace gObjReportDef; an
                ' exception anywhere above skips both the save and the replacement.
                objReportDef.SaveToWorkbook(gObjWB)

                'save a copy as the current one so it can be used to for example set
                'Globals.ThisAddIn.CurrentWorkBook.ReportFilter if is needed to change the layout parameters
                'for Excel functions and pivot functions
                gObjReportDef = objReportDef

                success = True

            Catch ex As Exception
                success = False
                ErrorMessage = ex.Message
            End Try

            Return success
        End Function

#Region "ReportDef Redundent"

        ''' <summary>
        ''' Maps Measure to Normal and every other column type to Spacer.
        ''' </summary>
        Private Function GetSimpleRC(Name As String, Type As XLBI.ReportColumn.ReportColumnType) As ReportColumnSimple
            Return New ReportColumnSimple(Name, IIf(Type = XLBI.ReportColumn.ReportColumnType.Measure, ReportColumnSimple.eReportColumnSimpleType.Normal, ReportColumnSimple.eReportColumnSimpleType.Spacer))
        End Function

        ''' <summary>
        ''' Rebuilds MeasureColumns in the definition's order. It needs a loaded definition, so it
        ''' runs only for existing reports.
        ''' </summary>
        Private Sub LoadMeasureColumns()
            Dim objReportColumn As XLBI.ReportColumn
            MeasureColumns.Clear()
            For Each objReportColumn In gObjReportDef.MeasureColumns
                MeasureColumns.Add(GetSimpleRC(objReportColumn.Name, objReportColumn.Type))
            Next
        End Sub

        ''' <summary>
        ''' Left columns come back with the type stored in the definition, which
        ''' SaveReportDefinition always writes as Measure, so they load as Normal.
        ''' </summary>
        Private Sub LoadLeftColumns()
            Dim objReportColumn As XLBI.ReportColumn
            LeftColumns.Clear()
            For Each objReportColumn In gObjReportDef.LeftColumns
                'Need to handle calcIDs in override
                LeftColumns.Add(GetSimpleRC(objReportColumn.Name, objReportColumn.Type))
            Next
        End Sub

        ''' <summary>
        ''' Rows are rebuilt from the definition's custom group order items, using each item's ID as
        ''' the name.
        ''' </summary>
        Private Sub LoadRows()
            Dim objOrderItem As XLBI.ReportGroupOrderItem
            Rows.Clear()
            For Each objOrderItem In gObjReportDef.CustomGroupOrderItems
                'Need to handle calcIDs in override
                Rows.Add(GetSimpleRC(objOrderItem.ID, objOrderItem.Type))
            Next
        End Sub

        ''' <summary>
        ''' Copies the remaining saved choices from the definition into the designer fields: page
        ''' and segment fields with their display names, the filter field and values, the second and
        ''' third row grouping fields, the reporting tree, subtotal placement and show-detail rows.
        ''' Display names come from GetDisplayNameFromName, so they stay empty for fields not found
        ''' in the loaded columns or group-by fields.
        ''' </summary>
        Private Sub LoadExtraFields()

            Dim objReportColumn As XLBI.ReportColumn
            Dim objReportFilter As XLBI.ReportFilter
            Dim objFilterValue As XLBI.ReportFilterValue

            'PageField
            objReportColumn = gObjReportDef.PageField
            If objReportColumn IsNot Nothing Then
                PageField = objReportColumn.Name
                'may load a different display column name from the report def
                PageFieldDisplay = GetDisplayNameFromName(PageField)
            End If

            'Segment Field
            objReportColumn = gObjReportDef.HorizontalGroupByColumn
            If objReportColumn IsNot Nothing Then
                SegmentField = objReportColumn.Name
                'may load a different display column name from the report def
                SegmentFieldDisplay = GetDisplayNameFromName(SegmentField)
            End If

            'Filters
            objReportFilter = gObjReportDef.Filter
            ' Filter values are appended to FilterValues without clearing it first.
            If objReportFilter IsNot Nothing Then
                FilterField = objReportFilter.FilterColumn

                'Filter values
                For Each objFilterValue In objReportFilter.FilterValues
                    FilterValues.Add(objFilterValue.Value)
                Next
            End If

            'Row Group fields
            Dim objVertGroupBys = gObjReportDef.VerticalGroupByColumns
            ' The loop visits every vertical group-by column but uses only positions 1 and 2.
            ' Position 0 was read by InitRowSet, and positions beyond 2 have no case.
            For i = 0 To objVertGroupBys.Length - 1
                objReportColumn = objVertGroupBys(i)
                If objReportColumn IsNot Nothing Then
                    Select Case i
                        Case 0
                            'handled when the row set is initialised
                        Case 1
                            RowGroupingField2 = objReportColumn.Name
                            'may load a different display column name from the report def
                            RowGroupingField2Display = GetDisplayNameFromName(RowGroupingField2)
                        Case 2
                            RowGroupingField3 = objReportColumn.Name
                            'may load a different display column name from the report def
                            RowGroupingField3Display = GetDisplayNameFromName(RowGroupingField3)
                    End Select
                End If
            Next

            'Reporting Tree
            If Not String.IsNullOrEmpty(gObjReportDef.ReportingTreeName) Then
                Dim strReportingTreeName = gObjReportDef.ReportingTreeName
                ' Strips the text from the last dot only when the name ends in .tre in any case:
                ' "Regions.tre" gives "Regions", while "Regions.v2" is kept whole.
                If strReportingTreeName.ToLower().EndsWith(".tre") Then strReportingTreeName = strReportingTreeName.Substring(0, strReportingTreeName.LastIndexOf("."))

                If DoesReportingTreeExist(strReportingTreeName) Then
                    ReportingTreeField = strReportingTreeName
                Else
                    ' A missing tree is removed from the definition, which is saved to the
                    ' workbook at once, and the flag and message are set for callers to read.
                    InvalidReportingTree = True
                    ReportingTreeMissingMsg = String.Format(GetResValue("ZENLALIN_CREPORTLAYOUT_TREEMISSINGERROR", "The Reporting Tree ""{0}"" cannot be found and has been removed from this layout."), strReportingTreeName)
                    ReportingTreeField = ""
                    gObjReportDef.ReportingTreeName = ""
                    gObjReportDef.SaveToWorkbook(gObjWB)
                End If
            End If

            ShowSubtotalsAtBottom = gObjReportDef.SubtotalsAtBottom

            ' A disabled option always loads unchecked, whatever the definition stored.
            If Not ShowDetailEnabled Then
                ShowDetailRows = False
            Else
                ShowDetailRows = gObjReportDef.ShowDetailRows
            End If
        End Sub

#End Region

#Region "Layout Options"

        ''' <summary>
        ''' Creates a new parameter set and stores it in gobjPS before loading; for existing reports
        ''' it then fills the set's values from the definition. Every parameter is appended to
        ''' LayoutOptions with an empty second argument, and the list is not cleared first.
        ''' </summary>
        Private Sub InitLayoutOptions()

            Dim objParamSet As New XLBI.ParameterSet
            gobjPS = objParamSet

            If Not gBlnNewReport Then
                objParamSet.LoadParameterValuesFromParametersInReportDefinition(gObjReportDef)
            End If

            'NOTE - in earlier version to handle the gBlend_activeReport correctly
            'if a new report template was created then the parameter values need to be reloaded from the 
            'active report def , The problem with loading the values for the available parameters ( the index
            'values are out of exception) has been handeled in the traverse hierarchy.

            For Each objParam As XLBI.Parameter In objParamSet.Parameters
                LayoutOptions.Add(New cReportOptionItemDataMetro(objParam, ""))
            Next

        End Sub

        ''' <summary>
        ''' Has no body; ConfigureSetup calls it first in the block that loads layout data for
        ''' existing reports.
        ''' </summary>
        Private Sub LoadLayoutOptions()

        End Sub

#End Region

        ''' <summary>
        ''' Splits ValueString on commas and, for each part, adds the index of the first row that
        ''' has any value equal to it; parts found in no row add nothing. Matching is exact with no
        ''' trimming: for "A,B" the part "B" is looked up, but "A, B" gives " B", which only matches
        ''' a value with that leading space. A repeated part adds the same index twice.
        ''' </summary>
        Private Function GetSelectedIndicesFromResultSet(ByVal ValueString As String, ByVal ResultSet As Sage.BI.Data.MemoryDB.IResultSet) As List(Of Integer)
            Dim ListIndex As New List(Of Integer)
            Dim found As Boolean
            Dim strParts As String()
            Dim strValue As String
            Dim colIndex As Integer
            Dim row As Sage.BI.Data.MemoryDB.IResultSetRow
            Dim colValue As String

            found = False

            For Each strValue In ValueString.Split(CType(",", Char))
                found = False

                For colIndex = 0 To ResultSet.Rows.Count - 1
                    row = ResultSet.Rows(colIndex)

                    For Each colValue In row.Values
                        If colValue = strValue Then
                            ListIndex.Add(colIndex)
                            found = True
                            Exit For
                        End If
                    Next

                    ' The inner Exit For leaves only the value loop, so this check is what stops
                    ' the row loop after the first matching row.
                    If found Then
                        Exit For
                    End If
                Next

            Next

            Return ListIndex

        End Function

#End Region


        ''' <summary>
        ''' Saves the definition and reports the result. On success, the ribbon menus and
        ''' integration layouts are updated even when Silent is True, because Silent only suppresses
        ''' LayoutSaved. LayoutSaveError is raised on any failure, regardless of Silent. Returns the
        ''' save result.
        ''' </summary>
        Public Function SaveLayout(ByVal Silent As Boolean) As Boolean

            Dim success As Boolean = False
            Dim errorMessage As String = ""

            success = SaveReportDefinition(errorMessage)

            If success Then
                If Not Silent Then RaiseEvent LayoutSaved()


                UpdateRibbonMenus()

                'Fire the layout saved to any listeners 
                Globals.ThisAddIn.UpdateIntegrationLayouts()

            Else
                RaiseEvent LayoutSaveError(errorMessage)
            End If

            Return success
        End Function

        ''' <summary>
        ''' Lists the row sets of the given workbook, which is not required to be the one held in
        ''' gObjWB. RowSets is cleared first, and each name is added with an empty second argument.
        ''' </summary>
        Public Sub RefreshRowSets(ByRef workbook As Excel.Workbook)
            Dim objRM As New XLBI.RowSetManager(workbook)
            Dim rowSetNames As System.Collections.Generic.List(Of String)
            rowSetNames = objRM.GetRowsetNameList()

            gRowSets.Clear()
            For Each rowSet As String In rowSetNames
                gRowSets.Add(New RowSetsMeta(rowSet, ""))

            Next

        End Sub

    End Class

End Namespace
