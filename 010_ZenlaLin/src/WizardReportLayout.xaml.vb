Imports System.ComponentModel
Imports Evdavia.NET.IO
Imports System.Windows.Threading

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
<System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")>
Partial Public Class WizardReportLayout
    Inherits System.Windows.Controls.UserControl
    Implements iMenuChild, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector

    Private gIntRowItemDelegateCounter As Integer

    ''' <summary>
    ''' This is Nothing until assigned; no default filename is set in this declaration.
    ''' </summary>
    Private gStrReportFilename As String

    Private gBlnNewReport As Boolean

    Private gIntLoadCompleteCount As Integer

    ''' <summary>
    ''' gBlnLoadingLayout and gBlnLoading are separate flags, both False for a new instance. Setting
    ''' or clearing one leaves the other unchanged.
    ''' </summary>
    Private gBlnLoadingLayout As Boolean

    Private Const intBuffer As Integer = 8
    ''' <summary>
    ''' The default width of 100 sits at the top of the 62 to 100 range, so items start at the
    ''' widest allowed width.
    ''' </summary>
    Private Const dblValueItemWidth As Double = 100
    Private Const dblMinItemWidth As Double = 62
    Private Const dblMaxItemWidth As Double = 100
    ''' <summary>
    ''' The default, minimum and maximum heights are all 30, so the height range has only one value.
    ''' </summary>
    Private Const dblValueItemHeight As Double = 30
    Private Const dblMinItemHeight As Double = 30
    Private Const dblMaxItemHeight As Double = 30
    Private Const dblLeftColumnPanelWidth As Double = 20
    Private Const dblColumnPanelWidth As Double = 20
    ''' <summary>
    ''' An expanded column panel is 66 high, while a collapsed one is 68 (see the collapsed
    ''' constants below). The width is 20 in both states.
    ''' </summary>
    Private Const dblColumnPanelHeight As Double = 66
    ''' <summary>
    ''' Thickness is a structure, and Visual Basic allows Const only for intrinsic types and
    ''' enumerations, so the margins are fields. Each stays at zero thickness on every side until
    ''' assigned.
    ''' </summary>
    Private thkColumnPanelMargin As System.Windows.Thickness
    Private Const dblRowPanelWidth As Double = 90
    Private Const dblRowPanelHeight As Double = 22
    ''' <summary>
    ''' This is a field rather than a Const for the same reason as the column margin, and it is zero
    ''' thickness until assigned.
    ''' </summary>
    Private thkRowPanelMargin As System.Windows.Thickness
    Private Const dblCollapsedColumnPanelWidth As Double = 20
    Private Const dblCollapsedColumnPanelHeight As Double = 68
    ''' <summary>
    ''' A row panel keeps the same 90 by 22 size whether it is collapsed or expanded.
    ''' </summary>
    Private Const dblCollapsedRowPanelWidth As Double = 90
    Private Const dblCollapsedRowPanelHeight As Double = 22
    ''' <summary>
    ''' This is a single margin for collapsed panels, not a separate value for columns and rows. It
    ''' is zero thickness until assigned.
    ''' </summary>
    Private thkCollapsedPanelMargin As System.Windows.Thickness

    ''' <summary>
    ''' Both lists are declared without New, so they stay Nothing until assigned. Any member call on
    ''' them before then throws NullReferenceException.
    ''' </summary>
    Private gLstGroupMarkers As List(Of String)
    Private gLstGroupMarkersIndex As List(Of Integer)

    Private gStrPageField As String
    Private gStrFilter As String
    Private gStrSegmentField As String
    Private gStrRowGroupingField1 As String
    Private gStrRowGroupingField2 As String
    Private gStrRowGroupingField3 As String
    Private gStrPageFieldDisplay As String
    Private gStrSegmentFieldDisplay As String
    Private gStrRowGroupingField1Display As String
    Private gStrRowGroupingField2Display As String
    Private gStrRowGroupingField3Display As String
    Private gStrReportingTreeField As String

    Private gBlnLoading As Boolean

    Private gStrCurrentArea As String

    Private rootParent As WizardHome

    '''<summary>
    '''WizardReportLayout Control.
    '''</summary>
    Friend WithEvents userControl As ZenlaLin.WizardReportLayout
    
    '''<summary>
    '''canvas Name Field.
    '''</summary>
    Friend WithEvents canvas As System.Windows.Controls.Canvas
    
    '''<summary>
    '''border4 Name Field.
    '''</summary>
    Friend WithEvents border4 As System.Windows.Controls.Border
    
    '''<summary>
    '''textBlock Name Field.
    '''</summary>
    Friend WithEvents textBlock As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderData Name Field.
    '''</summary>
    Friend WithEvents borderData As System.Windows.Controls.Border
    
    '''<summary>
    '''gridLayout Name Field.
    '''</summary>
    Friend WithEvents gridLayout As System.Windows.Controls.Grid
    
    '''<summary>
    '''border1 Name Field.
    '''</summary>
    Friend WithEvents border1 As System.Windows.Controls.Border
    
    '''<summary>
    '''gridBoard Name Field.
    '''</summary>
    Friend WithEvents gridBoard As System.Windows.Controls.Grid
    
    '''<summary>
    '''gridColumnsGroup Name Field.
    '''</summary>
    Friend WithEvents gridColumnsGroup As System.Windows.Controls.Grid
    
    '''<summary>
    '''borderColumns Name Field.
    '''</summary>
    Friend WithEvents borderColumns As System.Windows.Controls.Border
    
    '''<summary>
    '''ddcHost Name Field.
    '''</summary>
    Friend WithEvents ddcHost As ZenlaLin.dragPanelCanvas
    
    '''<summary>
    '''lblColumns Name Field.
    '''</summary>
    Friend WithEvents lblColumns As System.Windows.Controls.Label
    
    '''<summary>
    '''rectColumnLeft Name Field.
    '''</summary>
    Friend WithEvents rectColumnLeft As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''border7 Name Field.
    '''</summary>
    Friend WithEvents border7 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnAddSpacer Name Field.
    '''</summary>
    Friend WithEvents btnAddSpacer As System.Windows.Controls.Button
    
    '''<summary>
    '''border6 Name Field.
    '''</summary>
    Friend WithEvents border6 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnTestSegments Name Field.
    '''</summary>
    Friend WithEvents btnTestSegments As System.Windows.Controls.Button
    
    '''<summary>
    '''border8 Name Field.
    '''</summary>
    Friend WithEvents border8 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnClearAllMeasureColumns Name Field.
    '''</summary>
    Friend WithEvents btnClearAllMeasureColumns As System.Windows.Controls.Button
    
    '''<summary>
    '''border18 Name Field.
    '''</summary>
    Friend WithEvents border18 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnToggleTotals Name Field.
    '''</summary>
    Friend WithEvents btnToggleTotals As System.Windows.Controls.Primitives.ToggleButton
    
    '''<summary>
    '''rectColumnRight Name Field.
    '''</summary>
    Friend WithEvents rectColumnRight As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''loadAnimColumns Name Field.
    '''</summary>
    Friend WithEvents loadAnimColumns As ZenlaLin.LoadingAnimation
    
    '''<summary>
    '''gridBreadCrumbs Name Field.
    '''</summary>
    Friend WithEvents gridBreadCrumbs As System.Windows.Controls.Grid
    
    '''<summary>
    '''borderColumns1 Name Field.
    '''</summary>
    Friend WithEvents borderColumns1 As System.Windows.Controls.Border
    
    '''<summary>
    '''tbReportName Name Field.
    '''</summary>
    Friend WithEvents tbReportName As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''gridTextColumnsGroup Name Field.
    '''</summary>
    Friend WithEvents gridTextColumnsGroup As System.Windows.Controls.Grid
    
    '''<summary>
    '''borderLeftColumns Name Field.
    '''</summary>
    Friend WithEvents borderLeftColumns As System.Windows.Controls.Border
    
    '''<summary>
    '''ddcHostLeft Name Field.
    '''</summary>
    Friend WithEvents ddcHostLeft As ZenlaLin.dragPanelCanvas
    
    '''<summary>
    '''lblTextColumns Name Field.
    '''</summary>
    Friend WithEvents lblTextColumns As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''rectLeftColumnLeft Name Field.
    '''</summary>
    Friend WithEvents rectLeftColumnLeft As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''rectLeftColumnRight Name Field.
    '''</summary>
    Friend WithEvents rectLeftColumnRight As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''gridRowsGroup Name Field.
    '''</summary>
    Friend WithEvents gridRowsGroup As System.Windows.Controls.Grid
    
    '''<summary>
    '''borderRows Name Field.
    '''</summary>
    Friend WithEvents borderRows As System.Windows.Controls.Border
    
    '''<summary>
    '''ddcvHostRows Name Field.
    '''</summary>
    Friend WithEvents ddcvHostRows As ZenlaLin.dragPanelCanvasVert
    
    '''<summary>
    '''lblRows Name Field.
    '''</summary>
    Friend WithEvents lblRows As System.Windows.Controls.Label
    
    '''<summary>
    '''border3 Name Field.
    '''</summary>
    Friend WithEvents border3 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnClearAllRowsColumns Name Field.
    '''</summary>
    Friend WithEvents btnClearAllRowsColumns As System.Windows.Controls.Button
    
    '''<summary>
    '''border2 Name Field.
    '''</summary>
    Friend WithEvents border2 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnAddSpacerRows Name Field.
    '''</summary>
    Friend WithEvents btnAddSpacerRows As System.Windows.Controls.Button
    
    '''<summary>
    '''topGroupBy Name Field.
    '''</summary>
    Friend WithEvents topGroupBy As System.Windows.Controls.Border
    
    '''<summary>
    '''tbGroupBy1 Name Field.
    '''</summary>
    Friend WithEvents tbGroupBy1 As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbRowGroup1Desc Name Field.
    '''</summary>
    Friend WithEvents tbRowGroup1Desc As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderSelect1 Name Field.
    '''</summary>
    Friend WithEvents borderSelect1 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnSelectR1 Name Field.
    '''</summary>
    Friend WithEvents btnSelectR1 As System.Windows.Controls.Button
    
    '''<summary>
    '''border12 Name Field.
    '''</summary>
    Friend WithEvents border12 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnRowGrouping1 Name Field.
    '''</summary>
    Friend WithEvents btnRowGrouping1 As System.Windows.Controls.Primitives.ToggleButton
    
    '''<summary>
    '''SecondGroupBy Name Field.
    '''</summary>
    Friend WithEvents SecondGroupBy As System.Windows.Controls.Border
    
    '''<summary>
    '''tbRowGrouping2 Name Field.
    '''</summary>
    Friend WithEvents tbRowGrouping2 As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderRowGrouping2Value Name Field.
    '''</summary>
    Friend WithEvents borderRowGrouping2Value As System.Windows.Controls.Border
    
    '''<summary>
    '''tbRowGroup2Desc Name Field.
    '''</summary>
    Friend WithEvents tbRowGroup2Desc As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderSelect2 Name Field.
    '''</summary>
    Friend WithEvents borderSelect2 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnSelectR2 Name Field.
    '''</summary>
    Friend WithEvents btnSelectR2 As System.Windows.Controls.Button
    
    '''<summary>
    '''border15 Name Field.
    '''</summary>
    Friend WithEvents border15 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnRowGrouping4 Name Field.
    '''</summary>
    Friend WithEvents btnRowGrouping4 As System.Windows.Controls.Primitives.ToggleButton
    
    '''<summary>
    '''border13 Name Field.
    '''</summary>
    Friend WithEvents border13 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnRowGrouping2 Name Field.
    '''</summary>
    Friend WithEvents btnRowGrouping2 As System.Windows.Controls.Primitives.ToggleButton
    
    '''<summary>
    '''ThirdGroupBy Name Field.
    '''</summary>
    Friend WithEvents ThirdGroupBy As System.Windows.Controls.Border
    
    '''<summary>
    '''tbThenGroupBy Name Field.
    '''</summary>
    Friend WithEvents tbThenGroupBy As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbRowGroup3Desc Name Field.
    '''</summary>
    Friend WithEvents tbRowGroup3Desc As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderSelect3 Name Field.
    '''</summary>
    Friend WithEvents borderSelect3 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnSelectR3 Name Field.
    '''</summary>
    Friend WithEvents btnSelectR3 As System.Windows.Controls.Button
    
    '''<summary>
    '''border16 Name Field.
    '''</summary>
    Friend WithEvents border16 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnRowGrouping5 Name Field.
    '''</summary>
    Friend WithEvents btnRowGrouping5 As System.Windows.Controls.Primitives.ToggleButton
    
    '''<summary>
    '''border14 Name Field.
    '''</summary>
    Friend WithEvents border14 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnRowGrouping3 Name Field.
    '''</summary>
    Friend WithEvents btnRowGrouping3 As System.Windows.Controls.Primitives.ToggleButton
    
    '''<summary>
    '''rectRowTop Name Field.
    '''</summary>
    Friend WithEvents rectRowTop As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''rectRowBottom Name Field.
    '''</summary>
    Friend WithEvents rectRowBottom As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''loadAnimRows Name Field.
    '''</summary>
    Friend WithEvents loadAnimRows As ZenlaLin.LoadingAnimation
    
    '''<summary>
    '''loadIconRows Name Field.
    '''</summary>
    Friend WithEvents loadIconRows As ZenlaLin.LoadingIcon
    
    '''<summary>
    '''borderDetails Name Field.
    '''</summary>
    Friend WithEvents borderDetails As System.Windows.Controls.Border
    
    '''<summary>
    '''txtInfo Name Field.
    '''</summary>
    Friend WithEvents txtInfo As System.Windows.Controls.TextBox
    
    '''<summary>
    '''border9 Name Field.
    '''</summary>
    Friend WithEvents border9 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnSaveLayout Name Field.
    '''</summary>
    Friend WithEvents btnSaveLayout As System.Windows.Controls.Button
    
    '''<summary>
    '''border9_Copy Name Field.
    '''</summary>
    Friend WithEvents border9_Copy As System.Windows.Controls.Border
    
    '''<summary>
    '''btnRunReport Name Field.
    '''</summary>
    Friend WithEvents btnRunReport As System.Windows.Controls.Button
    
    '''<summary>
    '''btnToggleCollapsedAll Name Field.
    '''</summary>
    Friend WithEvents btnToggleCollapsedAll As System.Windows.Controls.Button
    
    '''<summary>
    '''btnGroupingCustom Name Field.
    '''</summary>
    Friend WithEvents btnGroupingCustom As System.Windows.Controls.Primitives.ToggleButton
    
    '''<summary>
    '''btnQuartersCustom Name Field.
    '''</summary>
    Friend WithEvents btnQuartersCustom As System.Windows.Controls.Primitives.ToggleButton
    
    '''<summary>
    '''cbSubtotalsBottom Name Field.
    '''</summary>
    Friend WithEvents cbSubtotalsBottom As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''tbSearch Name Field.
    '''</summary>
    Friend WithEvents tbSearch As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtFilter Name Field.
    '''</summary>
    Friend WithEvents txtFilter As System.Windows.Controls.TextBox
    
    '''<summary>
    '''btnCancelSearch Name Field.
    '''</summary>
    Friend WithEvents btnCancelSearch As System.Windows.Controls.Button
    
    '''<summary>
    '''btnOkSearch Name Field.
    '''</summary>
    Friend WithEvents btnOkSearch As System.Windows.Controls.Button
    
    '''<summary>
    '''border Name Field.
    '''</summary>
    Friend WithEvents border As System.Windows.Controls.Border
    
    '''<summary>
    '''canvasTabs Name Field.
    '''</summary>
    Friend WithEvents canvasTabs As System.Windows.Controls.Canvas
    
    '''<summary>
    '''tcRowColumns Name Field.
    '''</summary>
    Friend WithEvents tcRowColumns As System.Windows.Controls.TabControl
    
    '''<summary>
    '''tiTextColumns Name Field.
    '''</summary>
    Friend WithEvents tiTextColumns As System.Windows.Controls.TabItem
    
    '''<summary>
    '''lstDataItemsText Name Field.
    '''</summary>
    Friend WithEvents lstDataItemsText As System.Windows.Controls.ListBox
    
    '''<summary>
    '''tiColumns Name Field.
    '''</summary>
    Friend WithEvents tiColumns As System.Windows.Controls.TabItem
    
    '''<summary>
    '''lstDataItems Name Field.
    '''</summary>
    Friend WithEvents lstDataItems As System.Windows.Controls.ListBox
    
    '''<summary>
    '''lstCustomItems Name Field.
    '''</summary>
    Friend WithEvents lstCustomItems As System.Windows.Controls.ListBox
    
    '''<summary>
    '''tiRows Name Field.
    '''</summary>
    Friend WithEvents tiRows As System.Windows.Controls.TabItem
    
    '''<summary>
    '''lstRowDataItems Name Field.
    '''</summary>
    Friend WithEvents lstRowDataItems As System.Windows.Controls.ListBox
    
    '''<summary>
    '''lstRowCustomItems Name Field.
    '''</summary>
    Friend WithEvents lstRowCustomItems As System.Windows.Controls.ListBox
    
    '''<summary>
    '''tbSetFirst Name Field.
    '''</summary>
    Friend WithEvents tbSetFirst As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderGroupingButton Name Field.
    '''</summary>
    Friend WithEvents borderGroupingButton As System.Windows.Controls.Border
    
    '''<summary>
    '''btnGrouping Name Field.
    '''</summary>
    Friend WithEvents btnGrouping As System.Windows.Controls.Primitives.ToggleButton
    
    '''<summary>
    '''borderQuartersButton Name Field.
    '''</summary>
    Friend WithEvents borderQuartersButton As System.Windows.Controls.Border
    
    '''<summary>
    '''btnQuarters Name Field.
    '''</summary>
    Friend WithEvents btnQuarters As System.Windows.Controls.Primitives.ToggleButton
    
    '''<summary>
    '''gridBottomLeftButtons Name Field.
    '''</summary>
    Friend WithEvents gridBottomLeftButtons As System.Windows.Controls.Grid
    
    '''<summary>
    '''sliderItemSize Name Field.
    '''</summary>
    Friend WithEvents sliderItemSize As System.Windows.Controls.Slider
    
    '''<summary>
    '''sliderItemSizeHeight Name Field.
    '''</summary>
    Friend WithEvents sliderItemSizeHeight As System.Windows.Controls.Slider
    
    '''<summary>
    '''btnLargeButtons Name Field.
    '''</summary>
    Friend WithEvents btnLargeButtons As System.Windows.Controls.Button
    
    '''<summary>
    '''btnSmallButtons Name Field.
    '''</summary>
    Friend WithEvents btnSmallButtons As System.Windows.Controls.Button
    
    '''<summary>
    '''btnToggleCollapsed Name Field.
    '''</summary>
    Friend WithEvents btnToggleCollapsed As System.Windows.Controls.Primitives.ToggleButton
    
    '''<summary>
    '''btnToggleCollapsedRows Name Field.
    '''</summary>
    Friend WithEvents btnToggleCollapsedRows As System.Windows.Controls.Primitives.ToggleButton
    
    '''<summary>
    '''btnToggleCollapsedText Name Field.
    '''</summary>
    Friend WithEvents btnToggleCollapsedText As System.Windows.Controls.Primitives.ToggleButton
    
    '''<summary>
    '''btnLoad Name Field.
    '''</summary>
    Friend WithEvents btnLoad As System.Windows.Controls.Button
    
    '''<summary>
    '''gridSelect Name Field.
    '''</summary>
    Friend WithEvents gridSelect As System.Windows.Controls.Grid
    
    '''<summary>
    '''rectBlocker Name Field.
    '''</summary>
    Friend WithEvents rectBlocker As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''borderHeading Name Field.
    '''</summary>
    Friend WithEvents borderHeading As System.Windows.Controls.Border
    
    '''<summary>
    '''txtSelectField1 Name Field.
    '''</summary>
    Friend WithEvents txtSelectField1 As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtSelectField2 Name Field.
    '''</summary>
    Friend WithEvents txtSelectField2 As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtSelectField3 Name Field.
    '''</summary>
    Friend WithEvents txtSelectField3 As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtSelectField4 Name Field.
    '''</summary>
    Friend WithEvents txtSelectField4 As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtSelectField5 Name Field.
    '''</summary>
    Friend WithEvents txtSelectField5 As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''btnCloseSelection Name Field.
    '''</summary>
    Friend WithEvents btnCloseSelection As System.Windows.Controls.Button
    
    '''<summary>
    '''lstDataItemsSelect Name Field.
    '''</summary>
    Friend WithEvents lstDataItemsSelect As System.Windows.Controls.ListBox
    
    '''<summary>
    '''lstRowDataItemsSelect Name Field.
    '''</summary>
    Friend WithEvents lstRowDataItemsSelect As System.Windows.Controls.ListBox
    
    '''<summary>
    '''canvasFormulaBuilder Name Field.
    '''</summary>
    Friend WithEvents canvasFormulaBuilder As System.Windows.Controls.Canvas
    
    '''<summary>
    '''rectBlockerFB Name Field.
    '''</summary>
    Friend WithEvents rectBlockerFB As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''borderFormulaBuilder Name Field.
    '''</summary>
    Friend WithEvents borderFormulaBuilder As System.Windows.Controls.Border
    
    '''<summary>
    '''rectBlockerMessage Name Field.
    '''</summary>
    Friend WithEvents rectBlockerMessage As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''mcMain Name Field.
    '''</summary>
    Friend WithEvents mcMain As ZenlaLin.MessageControl
    
    '''<summary>
    '''qcMain Name Field.
    '''</summary>
    Friend WithEvents qcMain As ZenlaLin.QuestionControl
    
    '''<summary>
    '''canvasTopButtons Name Field.
    '''</summary>
    Friend WithEvents canvasTopButtons As System.Windows.Controls.Canvas
    
    '''<summary>
    '''border5 Name Field.
    '''</summary>
    Friend WithEvents border5 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnTestPageField Name Field.
    '''</summary>
    Friend WithEvents btnTestPageField As System.Windows.Controls.Button
    
    '''<summary>
    '''canvasRowGrouping Name Field.
    '''</summary>
    Friend WithEvents canvasRowGrouping As System.Windows.Controls.Canvas
    
    '''<summary>
    '''borderRowGrouping1 Name Field.
    '''</summary>
    Friend WithEvents borderRowGrouping1 As System.Windows.Controls.Border
    
    '''<summary>
    '''borderRowGrouping2 Name Field.
    '''</summary>
    Friend WithEvents borderRowGrouping2 As System.Windows.Controls.Border
    
    '''<summary>
    '''borderRowGrouping3 Name Field.
    '''</summary>
    Friend WithEvents borderRowGrouping3 As System.Windows.Controls.Border
    
    '''<summary>
    '''borderPageField Name Field.
    '''</summary>
    Friend WithEvents borderPageField As System.Windows.Controls.Border
    
    '''<summary>
    '''borderSegments Name Field.
    '''</summary>
    Friend WithEvents borderSegments As System.Windows.Controls.Border
    
    '''<summary>
    '''borderFilter Name Field.
    '''</summary>
    Friend WithEvents borderFilter As System.Windows.Controls.Border
    
    '''<summary>
    '''borderValues Name Field.
    '''</summary>
    Friend WithEvents borderValues As System.Windows.Controls.Border
    
    '''<summary>
    '''lstValues Name Field.
    '''</summary>
    Friend WithEvents lstValues As System.Windows.Controls.ListBox
    
    '''<summary>
    '''btnAddValue Name Field.
    '''</summary>
    Friend WithEvents btnAddValue As System.Windows.Controls.Button
    
    '''<summary>
    '''btnDeleteValue Name Field.
    '''</summary>
    Friend WithEvents btnDeleteValue As System.Windows.Controls.Button
    
    '''<summary>
    '''border17 Name Field.
    '''</summary>
    Friend WithEvents border17 As System.Windows.Controls.Border
    
    '''<summary>
    '''txtNewValue Name Field.
    '''</summary>
    Friend WithEvents txtNewValue As System.Windows.Controls.TextBox
    
    '''<summary>
    '''btnOk Name Field.
    '''</summary>
    Friend WithEvents btnOk As System.Windows.Controls.Button
    
    '''<summary>
    '''borderGrouping Name Field.
    '''</summary>
    Friend WithEvents borderGrouping As System.Windows.Controls.Border
    
    '''<summary>
    '''ReportFilterSelector Name Field.
    '''</summary>
    Friend WithEvents ReportFilterSelector As System.Windows.Controls.Border
    
    '''<summary>
    '''tbReportFilter Name Field.
    '''</summary>
    Friend WithEvents tbReportFilter As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbPageFieldDesc Name Field.
    '''</summary>
    Friend WithEvents tbPageFieldDesc As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderSelect4 Name Field.
    '''</summary>
    Friend WithEvents borderSelect4 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnSelectPageField Name Field.
    '''</summary>
    Friend WithEvents btnSelectPageField As System.Windows.Controls.Button
    
    '''<summary>
    '''DataFilterSelector Name Field.
    '''</summary>
    Friend WithEvents DataFilterSelector As System.Windows.Controls.Border
    
    '''<summary>
    '''borderFilterButton Name Field.
    '''</summary>
    Friend WithEvents borderFilterButton As System.Windows.Controls.Border
    
    '''<summary>
    '''btnFilter Name Field.
    '''</summary>
    Friend WithEvents btnFilter As System.Windows.Controls.Button
    
    '''<summary>
    '''ColumnGroupSelector Name Field.
    '''</summary>
    Friend WithEvents ColumnGroupSelector As System.Windows.Controls.Border
    
    '''<summary>
    '''tbGroupBy Name Field.
    '''</summary>
    Friend WithEvents tbGroupBy As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbGroupColumnsDesc Name Field.
    '''</summary>
    Friend WithEvents tbGroupColumnsDesc As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderSelect5 Name Field.
    '''</summary>
    Friend WithEvents borderSelect5 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnSelectColumnGroup Name Field.
    '''</summary>
    Friend WithEvents btnSelectColumnGroup As System.Windows.Controls.Button
    
    '''<summary>
    '''DataFilterSelector1 Name Field.
    '''</summary>
    Friend WithEvents DataFilterSelector1 As System.Windows.Controls.Border
    
    '''<summary>
    '''tbDataFilterDesc Name Field.
    '''</summary>
    Friend WithEvents tbDataFilterDesc As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderSelect6 Name Field.
    '''</summary>
    Friend WithEvents borderSelect6 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnSelectDataFilter Name Field.
    '''</summary>
    Friend WithEvents btnSelectDataFilter As System.Windows.Controls.Button
    
    '''<summary>
    '''btnDataFilterValuesToggle Name Field.
    '''</summary>
    Friend WithEvents btnDataFilterValuesToggle As System.Windows.Controls.Button
    
    '''<summary>
    '''HeadingBacker Name Field.
    '''</summary>
    Friend WithEvents HeadingBacker As System.Windows.Controls.Border
    
    '''<summary>
    '''ReportTreeSelector Name Field.
    '''</summary>
    Friend WithEvents ReportTreeSelector As System.Windows.Controls.Border
    
    '''<summary>
    '''tbReportingTree Name Field.
    '''</summary>
    Friend WithEvents tbReportingTree As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbReportingTreeDesc Name Field.
    '''</summary>
    Friend WithEvents tbReportingTreeDesc As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderSelect7 Name Field.
    '''</summary>
    Friend WithEvents borderSelect7 As System.Windows.Controls.Border
    
    '''<summary>
    '''btnSelectReportingTree Name Field.
    '''</summary>
    Friend WithEvents btnSelectReportingTree As System.Windows.Controls.Button
    
    '''<summary>
    '''diskIcon Name Field.
    '''</summary>
    Friend WithEvents diskIcon As ZenlaLin.DiskIcon
    
    '''<summary>
    '''btnClose Name Field.
    '''</summary>
    Friend WithEvents btnClose As System.Windows.Controls.Button
    
    '''<summary>
    '''btnMainMenu Name Field.
    '''</summary>
    Friend WithEvents btnMainMenu As System.Windows.Controls.Button
    
    Private _contentLoaded As Boolean

    ''' <summary>
    ''' This event is declared against iMenuChild.ButtonClicked, so a host that holds this control
    ''' only through iMenuChild still receives the commands raised below.
    ''' </summary>
    Public Event ButtonClicked As iMenuChild.ButtonClickedEventHandler Implements iMenuChild.ButtonClicked

    Public Event BringFormToFront As BringFormToFrontEventHandler

    ''' <summary>
    ''' This reads the effective DataContext of borderData, not of this control. Since DataContext
    ''' inherits down the element tree, the value may come from an ancestor of borderData.
    ''' </summary>
    Public ReadOnly Property DataSource() As Evdavia.Engines.cReportLayout
        Get
            ' CType returns Nothing while no data context is set, and throws InvalidCastException
            ' if the context holds any type other than cReportLayout. Callers must therefore
            ' expect Nothing.
            Return CType(borderData.GetValue(DataContextProperty), Evdavia.Engines.cReportLayout)
        End Get
    End Property

    ''' <summary>
    ''' These properties are plain backing-field wrappers with no validation and no change
    ''' notification. The class does not implement INotifyPropertyChanged, so bindings to them do
    ''' not refresh when a value changes.
    ''' </summary>
    Public Property PageField As String
        Get
            Return gStrPageField
        End Get
        Set(value As String)
            gStrPageField = value
        End Set
    End Property

    ''' <summary>
    ''' Filter has no display counterpart, so only the value itself is stored.
    ''' </summary>
    Public Property Filter As String
        Get
            Return gStrFilter
        End Get
        Set(value As String)
            gStrFilter = value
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

    ''' <summary>
    ''' The three row grouping levels are independent fields, and no code here enforces that level 2
    ''' or 3 is empty when an earlier level is empty.
    ''' </summary>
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

    ''' <summary>
    ''' The display text is stored separately from PageField. Setting one never updates the other,
    ''' and nothing here checks that they match.
    ''' </summary>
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

    ''' <summary>
    ''' This is the display text for row grouping level 1, kept apart from RowGroupingField1 and not
    ''' synchronised with it.
    ''' </summary>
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

    ''' <summary>
    ''' Unlike the page, segment and row grouping fields, the reporting tree has no display
    ''' counterpart.
    ''' </summary>
    Public Property ReportingTreeField As String
        Get
            Return gStrReportingTreeField
        End Get
        Set(value As String)
            gStrReportingTreeField = value
        End Set
    End Property

    Private Sub btnClose_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        ' The close button raises the "LoadReport" command, not a close command. Navigation
        ' commands carry an empty second argument; only RunReport passes a filename.
        RaiseEvent ButtonClicked("LoadReport", "")
    End Sub

    Private Sub btnMainMenu_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnMainMenu.Click
        ' This handler only raises the command and makes no save call of its own.
        RaiseEvent ButtonClicked("MainMenu", "")
    End Sub

    Private Sub btnRunReport_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnRunReport.Click
        ' The save runs first, and RunReport is raised only when DoSaveLayout returns True. On
        ' False no navigation event fires, so the screen stays where it is.
        If DoSaveLayout(True) Then
            ' The filename is read from DataSource only after the save call. DataSource must be
            ' set by this point, because a Nothing data context makes this call throw
            ' NullReferenceException.
            RaiseEvent ButtonClicked("RunReport", DataSource.GetReportDefinitionFilename())
        End If
    End Sub

End Class
