' Declares the state of a WPF UserControl that implements iMenuChild: the interface's
' ButtonClicked event, private working fields for a report layout, fixed sizing constants, and
' WithEvents references to its named child elements. Because the class is Partial, these members
' merge with every other part of WizardReportLayoutMetro into one type, so any part can read these
' fields and attach handlers to the controls with Handles clauses. No field here gets an initial
' value, so strings, lists and the parent reference start as Nothing, Booleans as False, integers
' as 0, Thickness values as zero on every side, and the nullable Booleans as Nothing until other
' code assigns them.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Shapes

Partial Public Class WizardReportLayoutMetro
       Inherits UserControl
       Implements iMenuChild

#Region "Delegates"
       ''' <summary>
       ''' Satisfies the iMenuChild contract by reusing the delegate type that the interface
       ''' declares, so a listener holding the control through iMenuChild receives the same event
       ''' that RaiseEvent ButtonClicked fires here.
       ''' </summary>
       Public Event ButtonClicked As iMenuChild.ButtonClickedEventHandler Implements iMenuChild.ButtonClicked
#End Region

#Region "Private Variables and Constants"
       ''' <summary>
       ''' Typed as WizardHomeMetro rather than a general parent type, so members of that class can
       ''' be called on it directly; it stays Nothing until something assigns it.
       ''' </summary>
       Private rootParent As WizardHomeMetro
       ''' <summary>
       ''' Starts at 0 with the instance; nothing in this declaration resets it, so any count it
       ''' keeps carries across everything done with the same control instance.
       ''' </summary>
       Private gIntRowItemDelegateCounter As Integer
       Private gStrReportFilename As String

       ''' <summary>
       ''' The layout-state flags below all begin False, so code that checks them must set them
       ''' explicitly before any step that depends on their being True.
       ''' </summary>
       Private gBlnNewReport As Boolean
       Private gIntLoadCompleteCount As Integer
       Private gBlnLoadingLayout As Boolean
       Private gBlnLoadingTabControl As Boolean

       ''' <summary>
       ''' Const values are fixed when compiled and shared by all instances, so changing a size here
       ''' changes it everywhere the name is used.
       ''' </summary>
       Private Const intBuffer As Integer = 8
       ''' <summary>
       ''' Of the widths, the value item width of 120 is larger than both the 62 minimum and the 100
       ''' maximum.
       ''' </summary>
       Private Const dblValueItemWidth As Double = 120.0
       Private Const dblMinItemWidth As Double = 62.0
       Private Const dblMaxItemWidth As Double = 100.0

       ''' <summary>
       ''' The height minimum and maximum are both 30, so any range bounded by these two constants
       ''' holds only the single value 30.
       ''' </summary>
       Private Const dblValueItemHeight As Double = 45.0
       Private Const dblMinItemHeight As Double = 30.0
       Private Const dblMaxItemHeight As Double = 30.0

       ''' <summary>
       ''' The left column panel and the ordinary column panel share the same width of 20.
       ''' </summary>
       Private Const dblLeftColumnPanelWidth As Double = 20.0
       Private Const dblColumnPanelWidth As Double = 20.0
       Private Const dblColumnPanelHeight As Double = 66.0

       ''' <summary>
       ''' Thickness is a structure, so this field holds a zero margin on all four sides until
       ''' assigned, never Nothing.
       ''' </summary>
       Private thkColumnPanelMargin As Thickness

       ''' <summary>
       ''' Row panels are 90 by 22, wider than tall, while column panels are 20 by 66, taller than
       ''' wide.
       ''' </summary>
       Private Const dblRowPanelWidth As Double = 90.0
       Private Const dblRowPanelHeight As Double = 22.0

       ''' <summary>
       ''' Dim at class level in Visual Basic declares a Private field, so this has the same access
       ''' as the fields marked Private.
       ''' </summary>
       Dim thkRowPanelMargin As Thickness

       ''' <summary>
       ''' The collapsed sizes match the expanded ones except for column panel height, which is 68
       ''' collapsed against 66 expanded, a difference of 2.
       ''' </summary>
       Private Const dblCollapsedColumnPanelWidth As Double = 20.0
       Private Const dblCollapsedColumnPanelHeight As Double = 68.0
       Private Const dblCollapsedRowPanelWidth As Double = 90.0
       Private Const dblCollapsedRowPanelHeight As Double = 22.0

       ''' <summary>
       ''' Like the other Thickness fields, this starts as a zero margin rather than Nothing.
       ''' </summary>
       Dim thkCollapsedPanelMargin As Thickness

       ''' <summary>
       ''' Both lists are Nothing until created with New; calling Add or reading Count on either
       ''' before then throws a NullReferenceException.
       ''' </summary>
       Private gLstGroupMarkers As List(Of String)
       Private gLstGroupMarkersIndex As List(Of Integer)
       ''' <summary>
       ''' One statement declares two String fields, gStrPageField and gStrFilter, each starting as
       ''' Nothing.
       ''' </summary>
       Private gStrPageField, gStrFilter As String
       Private gStrSegmentField As String
       Private gStrRowGroupingField1 As String
       Private gStrRowGroupingField2 As String
       Private gStrRowGroupingField3 As String

       ''' <summary>
       ''' Each display field sits beside a field of the same base name without the Display suffix,
       ''' keeping two separate strings for page, segment and each of the three row groupings.
       ''' </summary>
       Private gStrPageFieldDisplay As String
       Private gStrSegmentFieldDisplay As String
       Private gStrRowGroupingField1Display As String
       Private gStrRowGroupingField2Display As String
       Private gStrRowGroupingField3Display As String

       ''' <summary>
       ''' Starts as Nothing; code that compares or measures it must allow for that before it is
       ''' assigned.
       ''' </summary>
       Private gStrReportingTreeField As String

       ''' <summary>
       ''' Separate from gBlnLoadingLayout and gBlnLoadingTabControl, so setting one of these
       ''' loading flags leaves the other two unchanged.
       ''' </summary>
       Private gBlnLoading As Boolean

       Private gStrCurrentArea As String

       ''' <summary>
       ''' Starts False like the other Boolean flags.
       ''' </summary>
       Private gBlnRemovingFilter As Boolean

       ''' <summary>
       ''' Nullable Booleans have three states, Nothing, True and False, so Nothing can be told
       ''' apart from an explicit False until a value is assigned.
       ''' </summary>
       Private _ShowDetailRows As Boolean?
       Private _ShowSubtotalsAtBottom As Boolean?
#End Region

#Region "Controls"
       ''' <summary>
       ''' Typed as this class itself; with WithEvents, assigning an instance lets Handles clauses
       ''' respond to that instance's events.
       ''' </summary>
       Friend WithEvents userControl As WizardReportLayoutMetro
       ''' <summary>
       ''' WithEvents fields rewire their Handles clauses automatically when reassigned: handlers
       ''' detach from the old object and attach to the new one.
       ''' </summary>
       Friend WithEvents canvas As Canvas
       Friend WithEvents border4 As Border
       Friend WithEvents tcLayout As TabControl
       Friend WithEvents layoutDesign As TabItem
       Friend WithEvents borderData As Border
       Friend WithEvents gridLayout As Grid
       Friend WithEvents border1 As Border
       Friend WithEvents gridBoard As Grid
       Friend WithEvents gridColumnsGroup As Grid
       Friend WithEvents borderColumns As Border
       Friend WithEvents ddcHost As dragPanelCanvas
       Friend WithEvents lblColumns As Label
       Friend WithEvents ColumnGroupSelector As Border
       Friend WithEvents tbGroupColumnsDesc As TextBlock
       Friend WithEvents tbGroupBy As TextBlock
       Friend WithEvents btnSelectColumnGroup As Button
       Friend WithEvents btnClearColumnGroup As Button
       Friend WithEvents rectColumnLeft As Rectangle
       Friend WithEvents rectColumnRight As Rectangle
       Friend WithEvents loadAnimColumns As LoadingAnimation
       Friend WithEvents gridBreadCrumbs As Grid
       Friend WithEvents borderColumns1 As Border
       Friend WithEvents tbReportName As TextBlock
       Friend WithEvents gridTextColumnsGroup As Grid
       Friend WithEvents borderLeftColumns As Border
       Friend WithEvents ddcHostLeft As dragPanelCanvas
       Friend WithEvents lblTextColumns As TextBlock
       Friend WithEvents rectLeftColumnLeft As Rectangle
       Friend WithEvents rectLeftColumnRight As Rectangle
       Friend WithEvents gridRowsGroup As Grid
       Friend WithEvents borderRows As Border
       Friend WithEvents ddcvHostRows As dragPanelCanvasVert
       Friend WithEvents lblRows As Label
       Friend WithEvents SecondGroupBy As Border
       Friend WithEvents tbRowGrouping2 As TextBlock
       Friend WithEvents borderRowGrouping2Value As Border
       Friend WithEvents tbRowGroup2Desc As TextBlock
       Friend WithEvents borderSelect2 As Border
       Friend WithEvents btnSelectR2 As Button
       Friend WithEvents border15 As Border
       Friend WithEvents btnRowGrouping4 As ToggleButton
       Friend WithEvents border13 As Border
       Friend WithEvents btnRowGrouping2 As ToggleButton
       Friend WithEvents ThirdGroupBy As Border
       Friend WithEvents tbThenGroupBy As TextBlock
       Friend WithEvents tbRowGroup3Desc As TextBlock
       Friend WithEvents borderSelect3 As Border
       Friend WithEvents btnSelectR3 As Button
       Friend WithEvents border16 As Border
       Friend WithEvents btnRowGrouping5 As ToggleButton
       Friend WithEvents border14 As Border
       Friend WithEvents btnRowGrouping3 As ToggleButton
       Friend WithEvents rectRowTop As Rectangle
       Friend WithEvents rectRowBottom As Rectangle
       Friend WithEvents loadAnimRows As LoadingAnimation
       Friend WithEvents loadIconRows As LoadingIcon
       Friend WithEvents borderDetails As Border
       Friend WithEvents txtInfo As TextBox
       Friend WithEvents border9 As Border
       Friend WithEvents btnSaveLayout As Button
       Friend WithEvents border9_Copy As Border
       Friend WithEvents btnRunReport As Button
       ''' <summary>
       ''' A plain Button raises only Click, while the ToggleButton fields keep an IsChecked state
       ''' and also raise Checked and Unchecked, so handlers for the two kinds differ.
       ''' </summary>
       Friend WithEvents btnToggleCollapsedAll As Button
       Friend WithEvents btnGroupingCustom As ToggleButton
       Friend WithEvents btnQuartersCustom As ToggleButton
       ''' <summary>
       ''' A second, separately named CheckBox, chkShowSubtotalsAtBottom, is declared further down;
       ''' a Handles clause acts only on the field it names.
       ''' </summary>
       Friend WithEvents cbSubtotalsBottom As CheckBox
       Friend WithEvents border As Border
       Friend WithEvents canvasTabs As Canvas
       Friend WithEvents tcRowColumns As TabControl
       Friend WithEvents tiLayoutOptions As TabItem
       Friend WithEvents optionsTextBlock As TextBlock
       Friend WithEvents btnLayoutOptionsHelp As Button
       Friend WithEvents lstLayoutOptions As ListBox
       Friend WithEvents gridShowDetail As Grid
       Friend WithEvents chkShowAccountDetail As CheckBox
       Friend WithEvents gridShowAccountDetailWarning As Grid
       Friend WithEvents gridShowAccountDetailWarningToolTip As TextBlock
       Friend WithEvents chkShowSubtotalsAtBottom As CheckBox
       Friend WithEvents tiTextColumns As TabItem
       Friend WithEvents btnClearAllTextColumns As Button
       Friend WithEvents btnTextColumnsCommunity As Button
       Friend WithEvents btnTextColumnsHelp As Button
       Friend WithEvents lstDataItemsText As ListBox
       Friend WithEvents tbDescription As TextBlock
       Friend WithEvents tiColumns As TabItem
       Friend WithEvents btnAddSpacer As Button
       Friend WithEvents btnClearAllMeasureColumns As Button
       Friend WithEvents btnAddColumnCalculation As Button
       Friend WithEvents btnAddMultiple As Button
       Friend WithEvents btnColumnsHelp As Button
       Friend WithEvents tcColumns As TabControl
       Friend WithEvents tabFormulas As TabItem
       Friend WithEvents spGroupItems As StackPanel
       Friend WithEvents rbAll As RadioButton
       Friend WithEvents lstDataItems As ListBox
       Friend WithEvents tabCalculations As TabItem
       Friend WithEvents lstCustomItems As ListBox
       Friend WithEvents borderGroupingButton As Border
       Friend WithEvents btnGrouping As ToggleButton
       Friend WithEvents borderQuartersButton As Border
       Friend WithEvents btnQuarters As ToggleButton
       Friend WithEvents tiRows As TabItem
       Friend WithEvents btnAddSpacerRows As Button
       Friend WithEvents btnClearAllRowsColumns As Button
       Friend WithEvents btnAddRowCalculation As Button
       Friend WithEvents btnRowsHelp As Button
       Friend WithEvents tbSetFirst As TextBlock
       Friend WithEvents topGroupBy As Border
       Friend WithEvents tbGroupBy1 As TextBlock
       ''' <summary>
       ''' Typed as TextBox, unlike the TextBlock fields tbRowGroup2Desc and tbRowGroup3Desc, so
       ''' this one accepts typed input and raises TextChanged.
       ''' </summary>
       Friend WithEvents tbRowGroup1Desc As TextBox
       Friend WithEvents btnSelectR1 As Button
       Friend WithEvents tcRows As TabControl
       Friend WithEvents tabAccountRows As TabItem
       Friend WithEvents lstRowDataItems As ListBox
       Friend WithEvents tabCalculationRows As TabItem
       Friend WithEvents lstRowCustomItems As ListBox
       Friend WithEvents gridSearch As Grid
       Friend WithEvents tbSearch As TextBlock
       Friend WithEvents txtFilter As TextBox
       Friend WithEvents btnCancelSearch As Button
       Friend WithEvents btnOkSearch As Button
       ''' <summary>
       ''' Three collapse ToggleButtons sit here beside the plain collapse-all Button above; each
       ''' keeps its own IsChecked state.
       ''' </summary>
       Friend WithEvents btnToggleCollapsed As ToggleButton
       Friend WithEvents btnToggleCollapsedRows As ToggleButton
       Friend WithEvents btnToggleCollapsedText As ToggleButton
       Friend WithEvents btnLoad As Button
       Friend WithEvents canvasTopButtons As Canvas
       Friend WithEvents border5 As Border
       Friend WithEvents btnTestPageField As Button
       Friend WithEvents canvasRowGrouping As Canvas
       Friend WithEvents borderRowGrouping1 As Border
       Friend WithEvents borderRowGrouping2 As Border
       Friend WithEvents borderRowGrouping3 As Border
       Friend WithEvents borderPageField As Border
       Friend WithEvents borderSegments As Border
       Friend WithEvents borderFilter As Border
       Friend WithEvents borderValues As Border
       ''' <summary>
       ''' ListBox fields here and below expose SelectedItem and SelectionChanged, which Handles
       ''' clauses in other parts of the class can use.
       ''' </summary>
       Friend WithEvents lstValues As ListBox
       Friend WithEvents btnAddValue As Button
       Friend WithEvents btnDeleteValue As Button
       Friend WithEvents border17 As Border
       Friend WithEvents txtNewValue As TextBox
       Friend WithEvents btnOk As Button
       Friend WithEvents ReportFilterSelector As Border
       Friend WithEvents tbReportFilter As TextBlock
       Friend WithEvents tbPageFieldDesc As TextBlock
       Friend WithEvents borderSelect4 As Border
       Friend WithEvents btnSelectPageField As Button
       Friend WithEvents DataFilterSelector As Border
       Friend WithEvents borderFilterButton As Border
       Friend WithEvents btnFilter As Button
       Friend WithEvents DataFilterSelector1 As Border
       Friend WithEvents tbDataFilterDesc As TextBlock
       Friend WithEvents borderSelect6 As Border
       Friend WithEvents btnSelectDataFilter As Button
       Friend WithEvents btnDataFilterValuesToggle As Button
       Friend WithEvents HeadingBacker As Border
       Friend WithEvents ReportTreeSelector As Border
       Friend WithEvents tbReportingTree As TextBlock
       Friend WithEvents tbReportingTreeDesc As TextBlock
       Friend WithEvents borderSelect7 As Border
       Friend WithEvents btnSelectReportingTree As Button
       Friend WithEvents rowSets As TabItem
       Friend WithEvents gridRowSets As Grid
       Friend WithEvents btnMainMenu As Button
       Friend WithEvents diskIcon As DiskIcon
       Friend WithEvents btnClose As Button
       Friend WithEvents rectColorLeft As Rectangle
       Friend WithEvents rectColorRightExtension As Rectangle
       Friend WithEvents rectColorRight As Rectangle
       Friend WithEvents textBlock As TextBlock
       Friend WithEvents canvasFormulaBuilder As Canvas
       Friend WithEvents rectBlockerFB As Rectangle
       Friend WithEvents borderFormulaBuilder As Border
       Friend WithEvents rectBlockerMessage As Rectangle
       Friend WithEvents mcMain As MessageControlMetro
       ''' <summary>
       ''' Friend access makes these fields visible to any code in the same assembly, not only to
       ''' this class.
       ''' </summary>
       Friend WithEvents qcMain As QuestionControlMetro
       Friend WithEvents gridSelect As Grid
       Friend WithEvents rectBlocker As Rectangle
       Friend WithEvents borderHeading As Border
       Friend WithEvents txtSelectField1 As TextBlock
       Friend WithEvents btnCloseSelection As Button
       Friend WithEvents lstDataItemsSelect As ListBox
       Friend WithEvents lstRowDataItemsSelect As ListBox
       Friend WithEvents lstRowSetsSelect As ListBox
       Friend WithEvents lstHorizontalGroupByItemsSelect As ListBox
       ''' <summary>
       ''' Last of the WithEvents element references; each stays Nothing until it is assigned.
       ''' </summary>
       Friend WithEvents borderGrouping As Border
#End Region

   End Class
