' Binds the named elements and event handlers declared in this control's XAML markup to the
' code-behind class when WPF loads that markup. The XAML loader calls Connect once for each
' numbered element, passing an integer id and the object it just created. Each id is cast to its
' expected element type and stored in a field of the partial class, and a few ids also get Click,
' Checked, mouse or right-button handlers attached. Ids 2 through 32 belong to elements inside
' styles and templates; they arrive through the IStyleConnector method instead, which only
' attaches handlers and stores no fields. The ids must match the markup, so adding, removing or
' retyping an element there means changing the matching branch here as well.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports ZenlaLinToSyracuseBridge
Imports Evdavia.NET.ReportingTrees
Imports ALXLBISDK
Imports System.Windows.Markup
Imports Evdavia.Integration.AlxApp
Imports System.Windows.Threading
Imports ZenlaLin.ExcelGenie.Commands
Imports ExcelGenieEvdaviaAddin
Imports ZenlaLin.ExcelGenie.Rules
Imports Evdavia.NET.Integration.Interfaces


Partial Public Class WizardReportLayoutMetro 
    Inherits UserControl
    Implements iMenuChild, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector

#Region "XAML Form Layout Code Behind"


    ''' <summary>
    ''' Receives each numbered element of the main markup tree. The branch for the given id casts
    ''' the target with DirectCast, which throws InvalidCastException if the element's type in the
    ''' markup no longer matches the type named here. Every matched branch returns at once, so at
    ''' most one field is set per call. The ids tested here are 1 and 33 through 220.
    ''' DebuggerNonUserCode makes the debugger step over this method, and EditorBrowsable Never
    ''' hides it from IntelliSense listings.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub Connect(connectionId As Integer, target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        ' Id 1 is cast to WizardReportLayoutMetro itself, so userControl ends up holding the root
        ' of the markup, which is the same control instance whose Connect is running.
        If connectionId = 1 Then
            Me.userControl = DirectCast(target, WizardReportLayoutMetro)
            Return
        End If
        ' The ids jump from 1 to 33 because 2 through 32 are handled by
        ' System_Windows_Markup_IStyleConnector_Connect below. If one of them arrived here, it
        ' would match no branch and fall through to the final _contentLoaded assignment.
        If connectionId = 33 Then
            Me.canvas = DirectCast(target, Canvas)
            Return
        End If
        If connectionId = 34 Then
            Me.border4 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 35 Then
            Me.tcLayout = DirectCast(target, TabControl)
            Return
        End If
        If connectionId = 36 Then
            Me.layoutDesign = DirectCast(target, TabItem)
            Return
        End If
        If connectionId = 37 Then
            Me.borderData = DirectCast(target, Border)
            Return
        End If
        If connectionId = 38 Then
            Me.gridLayout = DirectCast(target, Grid)
            Return
        End If
        If connectionId = 39 Then
            Me.border1 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 40 Then
            Me.gridBoard = DirectCast(target, Grid)
            Return
        End If
        If connectionId = 41 Then
            Me.gridColumnsGroup = DirectCast(target, Grid)
            Return
        End If
        If connectionId = 42 Then
            Me.borderColumns = DirectCast(target, Border)
            Return
        End If
        If connectionId = 43 Then
            ' ddcHost is cast to dragPanelCanvas, not a stock WPF panel, so the element in the
            ' markup must be of that type or derive from it for the cast to succeed.
            Me.ddcHost = DirectCast(target, dragPanelCanvas)
            Return
        End If
        If connectionId = 44 Then
            Me.lblColumns = DirectCast(target, Label)
            Return
        End If
        If connectionId = 45 Then
            Me.ColumnGroupSelector = DirectCast(target, Border)
            Return
        End If
        If connectionId = 46 Then
            Me.tbGroupColumnsDesc = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 47 Then
            Me.tbGroupBy = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 48 Then
            Me.btnSelectColumnGroup = DirectCast(target, Button)
            Return
        End If
        If connectionId = 49 Then
            Me.btnClearColumnGroup = DirectCast(target, Button)
            ' Besides storing the button, this branch subscribes btnClearColumnGroup_Click to its
            ' Click event. It runs once for each load of the markup, so subscribing the same
            ' handler a second time elsewhere would make it run twice per click.
            AddHandler Me.btnClearColumnGroup.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnClearColumnGroup_Click)
            Return
        End If
        If connectionId = 50 Then
            ' Shapes.Rectangle and Primitives.ToggleButton are partly qualified names that VB
            ' resolves through the imported System.Windows and System.Windows.Controls namespaces.
            ' They become System.Windows.Shapes.Rectangle and
            ' System.Windows.Controls.Primitives.ToggleButton.
            Me.rectColumnLeft = DirectCast(target, Shapes.Rectangle)
            Return
        End If
        If connectionId = 51 Then
            Me.rectColumnRight = DirectCast(target, Shapes.Rectangle)
            Return
        End If
        If connectionId = 52 Then
            ' The columns area has only a LoadingAnimation (id 52). The rows area has both a
            ' LoadingAnimation and a LoadingIcon (ids 87 and 88), and each of these is a separate
            ' field with its own expected type.
            Me.loadAnimColumns = DirectCast(target, LoadingAnimation)
            Return
        End If
        If connectionId = 53 Then
            Me.gridBreadCrumbs = DirectCast(target, Grid)
            Return
        End If
        If connectionId = 54 Then
            Me.borderColumns1 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 55 Then
            Me.tbReportName = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 56 Then
            Me.gridTextColumnsGroup = DirectCast(target, Grid)
            Return
        End If
        If connectionId = 57 Then
            Me.borderLeftColumns = DirectCast(target, Border)
            Return
        End If
        If connectionId = 58 Then
            Me.ddcHostLeft = DirectCast(target, dragPanelCanvas)
            Return
        End If
        If connectionId = 59 Then
            ' lblTextColumns is cast to TextBlock, unlike lblColumns (id 44) and lblRows (id 65),
            ' which are cast to Label. The element type in the markup decides the cast, not the
            ' prefix in the field name.
            Me.lblTextColumns = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 60 Then
            Me.rectLeftColumnLeft = DirectCast(target, Shapes.Rectangle)
            Return
        End If
        If connectionId = 61 Then
            Me.rectLeftColumnRight = DirectCast(target, Shapes.Rectangle)
            Return
        End If
        If connectionId = 62 Then
            Me.gridRowsGroup = DirectCast(target, Grid)
            Return
        End If
        If connectionId = 63 Then
            Me.borderRows = DirectCast(target, Border)
            Return
        End If
        If connectionId = 64 Then
            ' The rows host uses dragPanelCanvasVert, a different type from the dragPanelCanvas
            ' used by ddcHost and ddcHostLeft, so these hosts cannot be swapped in the markup
            ' without changing the casts.
            Me.ddcvHostRows = DirectCast(target, dragPanelCanvasVert)
            Return
        End If
        If connectionId = 65 Then
            Me.lblRows = DirectCast(target, Label)
            Return
        End If
        If connectionId = 66 Then
            Me.SecondGroupBy = DirectCast(target, Border)
            Return
        End If
        If connectionId = 67 Then
            Me.tbRowGrouping2 = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 68 Then
            Me.borderRowGrouping2Value = DirectCast(target, Border)
            Return
        End If
        If connectionId = 69 Then
            Me.tbRowGroup2Desc = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 70 Then
            Me.borderSelect2 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 71 Then
            Me.btnSelectR2 = DirectCast(target, Button)
            Return
        End If
        If connectionId = 72 Then
            Me.border15 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 73 Then
            ' The row-grouping ToggleButtons arrive out of numeric order: btnRowGrouping4 is id
            ' 73, btnRowGrouping2 is id 75, btnRowGrouping5 is id 82 and btnRowGrouping3 is id 84.
            ' The ids, not the digits in the field names, decide which field receives which
            ' element.
            Me.btnRowGrouping4 = DirectCast(target, Primitives.ToggleButton)
            Return
        End If
        If connectionId = 74 Then
            Me.border13 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 75 Then
            Me.btnRowGrouping2 = DirectCast(target, Primitives.ToggleButton)
            Return
        End If
        If connectionId = 76 Then
            Me.ThirdGroupBy = DirectCast(target, Border)
            Return
        End If
        If connectionId = 77 Then
            Me.tbThenGroupBy = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 78 Then
            Me.tbRowGroup3Desc = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 79 Then
            Me.borderSelect3 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 80 Then
            Me.btnSelectR3 = DirectCast(target, Button)
            Return
        End If
        If connectionId = 81 Then
            Me.border16 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 82 Then
            Me.btnRowGrouping5 = DirectCast(target, Primitives.ToggleButton)
            Return
        End If
        If connectionId = 83 Then
            Me.border14 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 84 Then
            Me.btnRowGrouping3 = DirectCast(target, Primitives.ToggleButton)
            Return
        End If
        If connectionId = 85 Then
            Me.rectRowTop = DirectCast(target, Shapes.Rectangle)
            Return
        End If
        If connectionId = 86 Then
            Me.rectRowBottom = DirectCast(target, Shapes.Rectangle)
            Return
        End If
        If connectionId = 87 Then
            Me.loadAnimRows = DirectCast(target, LoadingAnimation)
            Return
        End If
        If connectionId = 88 Then
            Me.loadIconRows = DirectCast(target, LoadingIcon)
            Return
        End If
        If connectionId = 89 Then
            Me.borderDetails = DirectCast(target, Border)
            Return
        End If
        If connectionId = 90 Then
            ' txtInfo is an editable TextBox rather than a TextBlock, so the element must stay a
            ' TextBox in the markup for this cast to hold.
            Me.txtInfo = DirectCast(target, TextBox)
            Return
        End If
        If connectionId = 91 Then
            Me.border9 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 92 Then
            Me.btnSaveLayout = DirectCast(target, Button)
            Return
        End If
        If connectionId = 93 Then
            Me.border9_Copy = DirectCast(target, Border)
            Return
        End If
        If connectionId = 94 Then
            Me.btnRunReport = DirectCast(target, Button)
            Return
        End If
        If connectionId = 95 Then
            Me.btnToggleCollapsedAll = DirectCast(target, Button)
            ' btnToggleCollapsedAll is a plain Button and gets a Click handler here. The related
            ' btnToggleCollapsed, btnToggleCollapsedRows and btnToggleCollapsedText (ids 156 to
            ' 158) are ToggleButtons and are only stored.
            AddHandler Me.btnToggleCollapsedAll.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnToggleCollapsedAll_Click)
            Return
        End If
        If connectionId = 96 Then
            Me.btnGroupingCustom = DirectCast(target, Primitives.ToggleButton)
            Return
        End If
        If connectionId = 97 Then
            Me.btnQuartersCustom = DirectCast(target, Primitives.ToggleButton)
            Return
        End If
        If connectionId = 98 Then
            ' cbSubtotalsBottom here and chkShowSubtotalsAtBottom (id 110) are two separate
            ' CheckBox fields, and each one receives its own element.
            Me.cbSubtotalsBottom = DirectCast(target, CheckBox)
            Return
        End If
        If connectionId = 99 Then
            Me.border = DirectCast(target, Border)
            Return
        End If
        If connectionId = 100 Then
            Me.canvasTabs = DirectCast(target, Canvas)
            Return
        End If
        If connectionId = 101 Then
            Me.tcRowColumns = DirectCast(target, TabControl)
            Return
        End If
        If connectionId = 102 Then
            Me.tiLayoutOptions = DirectCast(target, TabItem)
            Return
        End If
        If connectionId = 103 Then
            Me.optionsTextBlock = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 104 Then
            Me.btnLayoutOptionsHelp = DirectCast(target, Button)
            Return
        End If
        If connectionId = 105 Then
            Me.lstLayoutOptions = DirectCast(target, ListBox)
            Return
        End If
        If connectionId = 106 Then
            Me.gridShowDetail = DirectCast(target, Grid)
            Return
        End If
        If connectionId = 107 Then
            Me.chkShowAccountDetail = DirectCast(target, CheckBox)
            ' This one element gets three subscriptions in a single branch: Checked, plus
            ' MouseEnter and MouseLeave. The mouse events use MouseEventHandler rather than
            ' RoutedEventHandler because they carry MouseEventArgs.
            AddHandler Me.chkShowAccountDetail.Checked, New System.Windows.RoutedEventHandler(AddressOf Me.chkShowAccountDetail_Checked)
            AddHandler Me.chkShowAccountDetail.MouseEnter, New System.Windows.Input.MouseEventHandler(AddressOf Me.chkShowAccountDetail_MouseEnter)
            AddHandler Me.chkShowAccountDetail.MouseLeave, New System.Windows.Input.MouseEventHandler(AddressOf Me.chkShowAccountDetail_MouseLeave)
            Return
        End If
        If connectionId = 108 Then
            Me.gridShowAccountDetailWarning = DirectCast(target, Grid)
            Return
        End If
        If connectionId = 109 Then
            ' Despite its name, gridShowAccountDetailWarningToolTip is cast to TextBlock, so the
            ' element in the markup must be a TextBlock.
            Me.gridShowAccountDetailWarningToolTip = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 110 Then
            Me.chkShowSubtotalsAtBottom = DirectCast(target, CheckBox)
            Return
        End If
        If connectionId = 111 Then
            Me.tiTextColumns = DirectCast(target, TabItem)
            Return
        End If
        If connectionId = 112 Then
            Me.btnClearAllTextColumns = DirectCast(target, Button)
            Return
        End If
        If connectionId = 113 Then
            Me.btnTextColumnsCommunity = DirectCast(target, Button)
            Return
        End If
        If connectionId = 114 Then
            Me.btnTextColumnsHelp = DirectCast(target, Button)
            Return
        End If
        If connectionId = 115 Then
            Me.lstDataItemsText = DirectCast(target, ListBox)
            Return
        End If
        If connectionId = 116 Then
            Me.tbDescription = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 117 Then
            Me.tiColumns = DirectCast(target, TabItem)
            Return
        End If
        If connectionId = 118 Then
            Me.btnAddSpacer = DirectCast(target, Button)
            Return
        End If
        If connectionId = 119 Then
            Me.btnClearAllMeasureColumns = DirectCast(target, Button)
            Return
        End If
        If connectionId = 120 Then
            Me.btnAddColumnCalculation = DirectCast(target, Button)
            Return
        End If
        If connectionId = 121 Then
            Me.btnAddMultiple = DirectCast(target, Button)
            Return
        End If
        If connectionId = 122 Then
            Me.btnColumnsHelp = DirectCast(target, Button)
            Return
        End If
        If connectionId = 123 Then
            Me.tcColumns = DirectCast(target, TabControl)
            Return
        End If
        If connectionId = 124 Then
            Me.tabFormulas = DirectCast(target, TabItem)
            Return
        End If
        If connectionId = 125 Then
            Me.spGroupItems = DirectCast(target, StackPanel)
            Return
        End If
        If connectionId = 126 Then
            Me.rbAll = DirectCast(target, RadioButton)
            Return
        End If
        If connectionId = 127 Then
            Me.lstDataItems = DirectCast(target, ListBox)
            Return
        End If
        If connectionId = 128 Then
            Me.tabCalculations = DirectCast(target, TabItem)
            Return
        End If
        If connectionId = 129 Then
            Me.lstCustomItems = DirectCast(target, ListBox)
            ' PreviewMouseRightButtonDown is the tunnelling form of the right-button event. The
            ' handler therefore sees a right-press on lstCustomItems before any handler on the
            ' elements inside the list, and before the bubbling MouseRightButtonDown fires.
            AddHandler Me.lstCustomItems.PreviewMouseRightButtonDown, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.lstCustomItems_PreviewMouseRightButtonDown)
            Return
        End If
        If connectionId = 130 Then
            ' Id 130 is a MenuItem whose reference is not kept. It is cast only to attach
            ' tbThis_ContextMenu_NewFormula_Click, the same handler that template ids 9 and 13
            ' attach, so all three menu items run one handler.
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThis_ContextMenu_NewFormula_Click)
            Return
        End If
        If connectionId = 131 Then
            Me.borderGroupingButton = DirectCast(target, Border)
            Return
        End If
        If connectionId = 132 Then
            Me.btnGrouping = DirectCast(target, Primitives.ToggleButton)
            Return
        End If
        If connectionId = 133 Then
            Me.borderQuartersButton = DirectCast(target, Border)
            Return
        End If
        If connectionId = 134 Then
            Me.btnQuarters = DirectCast(target, Primitives.ToggleButton)
            Return
        End If
        If connectionId = 135 Then
            Me.tiRows = DirectCast(target, TabItem)
            Return
        End If
        If connectionId = 136 Then
            Me.btnAddSpacerRows = DirectCast(target, Button)
            Return
        End If
        If connectionId = 137 Then
            Me.btnClearAllRowsColumns = DirectCast(target, Button)
            Return
        End If
        If connectionId = 138 Then
            Me.btnAddRowCalculation = DirectCast(target, Button)
            Return
        End If
        If connectionId = 139 Then
            Me.btnRowsHelp = DirectCast(target, Button)
            Return
        End If
        If connectionId = 140 Then
            Me.tbSetFirst = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 141 Then
            Me.topGroupBy = DirectCast(target, Border)
            Return
        End If
        If connectionId = 142 Then
            Me.tbGroupBy1 = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 143 Then
            ' tbRowGroup1Desc is cast to TextBox, while the descriptions for the second and third
            ' row groups (ids 69 and 78) are cast to TextBlock. Each cast must match its own
            ' element.
            Me.tbRowGroup1Desc = DirectCast(target, TextBox)
            Return
        End If
        If connectionId = 144 Then
            Me.btnSelectR1 = DirectCast(target, Button)
            Return
        End If
        If connectionId = 145 Then
            Me.tcRows = DirectCast(target, TabControl)
            Return
        End If
        If connectionId = 146 Then
            Me.tabAccountRows = DirectCast(target, TabItem)
            Return
        End If
        If connectionId = 147 Then
            Me.lstRowDataItems = DirectCast(target, ListBox)
            ' This uses the same tunnelling right-button pattern as lstCustomItems (id 129), here
            ' for the row data list, with its own handler.
            AddHandler Me.lstRowDataItems.PreviewMouseRightButtonDown, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.lstRowDataItems_PreviewMouseRightButtonDown)
            Return
        End If
        If connectionId = 148 Then
            Me.tabCalculationRows = DirectCast(target, TabItem)
            Return
        End If
        If connectionId = 149 Then
            Me.lstRowCustomItems = DirectCast(target, ListBox)
            ' The row custom-items list gets its own PreviewMouseRightButtonDown handler, separate
            ' from the one used for the column custom-items list.
            AddHandler Me.lstRowCustomItems.PreviewMouseRightButtonDown, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.lstRowCustomItems_PreviewMouseRightButtonDown)
            Return
        End If
        If connectionId = 150 Then
            ' This is the row counterpart of id 130. The MenuItem is not stored, and
            ' tbThisRow_ContextMenu_NewFormula_Click is also attached by template ids 21 and 25.
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThisRow_ContextMenu_NewFormula_Click)
            Return
        End If
        If connectionId = 151 Then
            Me.gridSearch = DirectCast(target, Grid)
            Return
        End If
        If connectionId = 152 Then
            Me.tbSearch = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 153 Then
            Me.txtFilter = DirectCast(target, TextBox)
            Return
        End If
        If connectionId = 154 Then
            Me.btnCancelSearch = DirectCast(target, Button)
            Return
        End If
        If connectionId = 155 Then
            Me.btnOkSearch = DirectCast(target, Button)
            Return
        End If
        If connectionId = 156 Then
            Me.btnToggleCollapsed = DirectCast(target, Primitives.ToggleButton)
            Return
        End If
        If connectionId = 157 Then
            Me.btnToggleCollapsedRows = DirectCast(target, Primitives.ToggleButton)
            Return
        End If
        If connectionId = 158 Then
            Me.btnToggleCollapsedText = DirectCast(target, Primitives.ToggleButton)
            Return
        End If
        If connectionId = 159 Then
            Me.btnLoad = DirectCast(target, Button)
            ' btnLoad is stored and also has btnLoad_Click subscribed to its Click event in this
            ' branch.
            AddHandler Me.btnLoad.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnLoad_Click)
            Return
        End If
        If connectionId = 160 Then
            Me.canvasTopButtons = DirectCast(target, Canvas)
            Return
        End If
        If connectionId = 161 Then
            Me.border5 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 162 Then
            Me.btnTestPageField = DirectCast(target, Button)
            ' btnTestPageField has btnTestPageField_Click attached here. The other selector
            ' buttons nearby, btnSelectPageField (id 181), btnSelectDataFilter (id 188) and
            ' btnSelectReportingTree (id 195), are only stored in this method.
            AddHandler Me.btnTestPageField.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnTestPageField_Click)
            Return
        End If
        If connectionId = 163 Then
            Me.canvasRowGrouping = DirectCast(target, Canvas)
            Return
        End If
        If connectionId = 164 Then
            Me.borderRowGrouping1 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 165 Then
            Me.borderRowGrouping2 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 166 Then
            Me.borderRowGrouping3 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 167 Then
            Me.borderPageField = DirectCast(target, Border)
            Return
        End If
        If connectionId = 168 Then
            Me.borderSegments = DirectCast(target, Border)
            Return
        End If
        If connectionId = 169 Then
            Me.borderFilter = DirectCast(target, Border)
            Return
        End If
        If connectionId = 170 Then
            Me.borderValues = DirectCast(target, Border)
            Return
        End If
        If connectionId = 171 Then
            Me.lstValues = DirectCast(target, ListBox)
            Return
        End If
        If connectionId = 172 Then
            Me.btnAddValue = DirectCast(target, Button)
            Return
        End If
        If connectionId = 173 Then
            Me.btnDeleteValue = DirectCast(target, Button)
            Return
        End If
        If connectionId = 174 Then
            Me.border17 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 175 Then
            Me.txtNewValue = DirectCast(target, TextBox)
            Return
        End If
        If connectionId = 176 Then
            Me.btnOk = DirectCast(target, Button)
            Return
        End If
        If connectionId = 177 Then
            Me.ReportFilterSelector = DirectCast(target, Border)
            Return
        End If
        If connectionId = 178 Then
            Me.tbReportFilter = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 179 Then
            Me.tbPageFieldDesc = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 180 Then
            Me.borderSelect4 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 181 Then
            Me.btnSelectPageField = DirectCast(target, Button)
            Return
        End If
        If connectionId = 182 Then
            Me.DataFilterSelector = DirectCast(target, Border)
            Return
        End If
        If connectionId = 183 Then
            Me.borderFilterButton = DirectCast(target, Border)
            Return
        End If
        If connectionId = 184 Then
            Me.btnFilter = DirectCast(target, Button)
            ' btnFilter is the only element in the filter area that gets a handler in this method.
            ' btnDataFilterValuesToggle (id 189) is only stored.
            AddHandler Me.btnFilter.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnFilter_Click)
            Return
        End If
        If connectionId = 185 Then
            Me.DataFilterSelector1 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 186 Then
            Me.tbDataFilterDesc = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 187 Then
            Me.borderSelect6 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 188 Then
            Me.btnSelectDataFilter = DirectCast(target, Button)
            Return
        End If
        If connectionId = 189 Then
            Me.btnDataFilterValuesToggle = DirectCast(target, Button)
            Return
        End If
        If connectionId = 190 Then
            Me.HeadingBacker = DirectCast(target, Border)
            Return
        End If
        If connectionId = 191 Then
            Me.ReportTreeSelector = DirectCast(target, Border)
            Return
        End If
        If connectionId = 192 Then
            Me.tbReportingTree = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 193 Then
            Me.tbReportingTreeDesc = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 194 Then
            Me.borderSelect7 = DirectCast(target, Border)
            Return
        End If
        If connectionId = 195 Then
            Me.btnSelectReportingTree = DirectCast(target, Button)
            Return
        End If
        If connectionId = 196 Then
            Me.rowSets = DirectCast(target, TabItem)
            Return
        End If
        If connectionId = 197 Then
            Me.gridRowSets = DirectCast(target, Grid)
            Return
        End If
        If connectionId = 198 Then
            Me.btnMainMenu = DirectCast(target, Button)
            Return
        End If
        If connectionId = 199 Then
            Me.diskIcon = DirectCast(target, DiskIcon)
            Return
        End If
        If connectionId = 200 Then
            Me.btnClose = DirectCast(target, Button)
            Return
        End If
        If connectionId = 201 Then
            Me.rectColorLeft = DirectCast(target, Shapes.Rectangle)
            Return
        End If
        If connectionId = 202 Then
            Me.rectColorRightExtension = DirectCast(target, Shapes.Rectangle)
            Return
        End If
        If connectionId = 203 Then
            Me.rectColorRight = DirectCast(target, Shapes.Rectangle)
            Return
        End If
        If connectionId = 204 Then
            Me.textBlock = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 205 Then
            Me.canvasFormulaBuilder = DirectCast(target, Canvas)
            Return
        End If
        If connectionId = 206 Then
            Me.rectBlockerFB = DirectCast(target, Shapes.Rectangle)
            Return
        End If
        If connectionId = 207 Then
            Me.borderFormulaBuilder = DirectCast(target, Border)
            Return
        End If
        If connectionId = 208 Then
            Me.rectBlockerMessage = DirectCast(target, Shapes.Rectangle)
            Return
        End If
        If connectionId = 209 Then
            ' mcMain and qcMain (id 210) are cast to MessageControlMetro and QuestionControlMetro.
            ' Replacing either one in the markup with a different control type would make its cast
            ' throw when the markup loads.
            Me.mcMain = DirectCast(target, MessageControlMetro)
            Return
        End If
        If connectionId = 210 Then
            Me.qcMain = DirectCast(target, QuestionControlMetro)
            Return
        End If
        If connectionId = 211 Then
            Me.gridSelect = DirectCast(target, Grid)
            Return
        End If
        If connectionId = 212 Then
            Me.rectBlocker = DirectCast(target, Shapes.Rectangle)
            Return
        End If
        If connectionId = 213 Then
            Me.borderHeading = DirectCast(target, Border)
            Return
        End If
        If connectionId = 214 Then
            Me.txtSelectField1 = DirectCast(target, TextBlock)
            Return
        End If
        If connectionId = 215 Then
            Me.btnCloseSelection = DirectCast(target, Button)
            ' Within the selection panel (ids 211 to 220), btnCloseSelection is the only element
            ' that gets a handler here. The selection ListBoxes and borderGrouping are only
            ' stored.
            AddHandler Me.btnCloseSelection.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnCloseSelection_Click)
            Return
        End If
        If connectionId = 216 Then
            Me.lstDataItemsSelect = DirectCast(target, ListBox)
            Return
        End If
        If connectionId = 217 Then
            Me.lstRowDataItemsSelect = DirectCast(target, ListBox)
            Return
        End If
        If connectionId = 218 Then
            Me.lstRowSetsSelect = DirectCast(target, ListBox)
            Return
        End If
        If connectionId = 219 Then
            ' lstHorizontalGroupByItemsSelect is the fourth selection list, after the column, row
            ' and row-set lists (ids 216 to 218). Each one is a distinct ListBox field.
            Me.lstHorizontalGroupByItemsSelect = DirectCast(target, ListBox)
            Return
        End If
        If connectionId = 220 Then
            Me.borderGrouping = DirectCast(target, Border)
            Return
        End If
        ' This line is reached only when the id matched none of the branches above, because every
        ' matching branch returns first. For example, id 221 or any id from 2 to 32 would end up
        ' here and set _contentLoaded to True.
        Me._contentLoaded = True
    End Sub

    ''' <summary>
    ''' Receives elements that live inside styles or templates, which are ids 2 through 32. Such an
    ''' element can be created once for each templated item, for example once for each entry shown
    ''' in a ListBox, so this method can run more than once for the same id. For that reason none of
    ''' the targets is stored in a field; each instance only gets its handler.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub System_Windows_Markup_IStyleConnector_Connect(connectionId As Integer, target As Object) Implements System.Windows.Markup.IStyleConnector.Connect
        ' Unlike in Connect, these branches do not return, so each call tests every id in turn.
        ' Because the ids are distinct, at most one handler is still attached per call.
        If connectionId = 2 Then
            AddHandler DirectCast(target, Primitives.ToggleButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ToggleButton_Click)
        End If
        ' Ids 2 and 3 both attach ToggleButton_Click, so a click on either template button runs
        ' the same handler. The sender is the event argument that tells the two apart.
        If connectionId = 3 Then
            AddHandler DirectCast(target, Primitives.ToggleButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ToggleButton_Click)
        End If
        ' Ids 4 and 5 share ToggleButtonTC_Click in the same way that ids 2 and 3 share
        ' ToggleButton_Click.
        If connectionId = 4 Then
            AddHandler DirectCast(target, Primitives.ToggleButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ToggleButtonTC_Click)
        End If
        If connectionId = 5 Then
            AddHandler DirectCast(target, Primitives.ToggleButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ToggleButtonTC_Click)
        End If
        If connectionId = 6 Then
            ' Id 6 starts a group: a CustomToggleButton_Click toggle followed by three
            ' context-menu items (ids 7 to 9). Ids 10 to 13 repeat the same group with the same
            ' four handlers.
            AddHandler DirectCast(target, Primitives.ToggleButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.CustomToggleButton_Click)
        End If
        If connectionId = 7 Then
            ' Ids 7, 8 and 9 attach the edit, delete and new-formula handlers. Ids 11, 12 and 13
            ' attach exactly the same ones, so both menus reach identical code.
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThis_ContextMenu_EditFormula_Click)
        End If
        If connectionId = 8 Then
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThis_ContextMenu_Delete_Click)
        End If
        If connectionId = 9 Then
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThis_ContextMenu_NewFormula_Click)
        End If
        If connectionId = 10 Then
            AddHandler DirectCast(target, Primitives.ToggleButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.CustomToggleButton_Click)
        End If
        If connectionId = 11 Then
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThis_ContextMenu_EditFormula_Click)
        End If
        If connectionId = 12 Then
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThis_ContextMenu_Delete_Click)
        End If
        If connectionId = 13 Then
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThis_ContextMenu_NewFormula_Click)
        End If
        If connectionId = 14 Then
            ' Ids 14 and 16 attach RowToggleButton_Click, and each is followed by a menu item (ids
            ' 15 and 17) wired to tbThis_ContextMenu_SwitchSign_Click.
            AddHandler DirectCast(target, Primitives.ToggleButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.RowToggleButton_Click)
        End If
        If connectionId = 15 Then
            ' This sign-switch item reuses a tbThis handler, not a tbThisRow one, even though it
            ' follows a row toggle; id 17 does the same.
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThis_ContextMenu_SwitchSign_Click)
        End If
        If connectionId = 16 Then
            AddHandler DirectCast(target, Primitives.ToggleButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.RowToggleButton_Click)
        End If
        If connectionId = 17 Then
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThis_ContextMenu_SwitchSign_Click)
        End If
        If connectionId = 18 Then
            ' Ids 18 to 25 mirror ids 6 to 13 for rows: a RowCustomToggleButton_Click toggle
            ' followed by edit, delete and new-formula items that use the tbThisRow handlers,
            ' repeated twice.
            AddHandler DirectCast(target, Primitives.ToggleButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.RowCustomToggleButton_Click)
        End If
        If connectionId = 19 Then
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThisRow_ContextMenu_EditFormula_Click)
        End If
        If connectionId = 20 Then
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThisRow_ContextMenu_Delete_Click)
        End If
        If connectionId = 21 Then
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThisRow_ContextMenu_NewFormula_Click)
        End If
        If connectionId = 22 Then
            AddHandler DirectCast(target, Primitives.ToggleButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.RowCustomToggleButton_Click)
        End If
        If connectionId = 23 Then
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThisRow_ContextMenu_EditFormula_Click)
        End If
        If connectionId = 24 Then
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThisRow_ContextMenu_Delete_Click)
        End If
        If connectionId = 25 Then
            AddHandler DirectCast(target, MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.tbThisRow_ContextMenu_NewFormula_Click)
        End If
        If connectionId = 26 Then
            ' Ids 26 and 27 share ToggleButtonSelect_Click. Ids 28, 29 and 32 each attach their
            ' own select handler, for rows, group-by and row sets.
            AddHandler DirectCast(target, Primitives.ToggleButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ToggleButtonSelect_Click)
        End If
        If connectionId = 27 Then
            AddHandler DirectCast(target, Primitives.ToggleButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ToggleButtonSelect_Click)
        End If
        If connectionId = 28 Then
            AddHandler DirectCast(target, Primitives.ToggleButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.RowToggleButtonSelect_Click)
        End If
        If connectionId = 29 Then
            AddHandler DirectCast(target, Primitives.ToggleButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ToggleButtonGroupBySelect_Click)
        End If
        If connectionId = 30 Then
            ' Ids 30 and 31 are cast to Button, not ToggleButton. ToggleButton derives from
            ' ButtonBase and not from Button, so these casts would throw if the template used a
            ' ToggleButton here.
            AddHandler DirectCast(target, Button).Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnLayoutLookup_Click)
        End If
        If connectionId = 31 Then
            AddHandler DirectCast(target, Button).Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnLayoutClear_Click)
        End If
        If connectionId = 32 Then
            ' Id 32 is the last one handled. Any other id matches nothing in this method and the
            ' call returns without effect, whereas Connect sets _contentLoaded for an id it does
            ' not recognise.
            AddHandler DirectCast(target, Primitives.ToggleButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ToggleButtonRowSetSelect_Click)
        End If
    End Sub

#End Region

End Class
