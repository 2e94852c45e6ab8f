' Hosts a WPF editor in which a formula is built as a row of draggable tiles in ddpHost, each tile
' holding a display header and a content string. InitBuilder must run before Loaded: it stores the
' existing calculation, its parts and its flags in fields, and Loaded rebuilds the tiles from them
' through LoadCalculation or LoadRowCalculation. Item buttons, typed numbers and loaded parts all
' go through AddPanel, and ResizeColumnDragPanel then widens the host and scrolls it. Saving joins
' the tiles' content strings in child order and raises SaveClick, first asking for a name through
' mcMain when no calculation was loaded.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Blacklight.Wpf.Controls

Public Class WizardFormulaBuilder
  Implements iMenuChild

  Public Event ButtonClicked As iMenuChild.ButtonClickedEventHandler Implements iMenuChild.ButtonClicked

  Public Event CloseClick()
  ''' <summary>
  ''' Raised with the joined tile contents; NewFormula is True only from the name prompt in
  ''' mcMain_OkClick, and False when an existing calculation is saved again.
  ''' </summary>
  Public Event SaveClick(ByVal Formula As String, ByVal Id As String, ByVal Name As String, ByVal NewFormula As Boolean, ByVal Percentage As Boolean, ByVal Variance As Boolean)

  ''' <summary>
  ''' Kept only to read the ReportLayoutSelectorHeadingForeground brush from its resources when each
  ''' tile is styled.
  ''' </summary>
  Private myRootParent As WizardHome
  'Host Constants
  Private Const ConstHostMinWidth As Double = 458

  'Visuals
  Private Const ConstTileCollapsedWidth As Double = 20
  ''' <summary>
  ''' Tile size and style used for new tiles are read from the gDbl/gStr current fields below, not
  ''' from these constants directly.
  ''' </summary>
  Private Const ConstTileCollapsedHeight As Double = 68
  Private Const ConstTileNormalWidth As Double = 64
  Private Const ConstTileNormalHeight As Double = 54
  ''' <summary>
  ''' Used as a key prefix; AddPanel appends FunctionAutoResource, NormalAutoResource or
  ''' CustomAutoResource to find the tile style in Resources.
  ''' </summary>
  Private Const ConstTileNormalStyle As String = "DragDockPanelStyleColumns"
  Private Const ConstTileCollapsedStyle As String = "DragDockPanelStyleColumnsCollapsed"
  ''' <summary>
  ''' AddPanel copies these current values onto every new tile, so each tile in the host shares one
  ''' size and ResizeColumnDragPanel can measure the first child as a sample.
  ''' </summary>
  Private gDblCurrentTileWidth As Double = ConstTileNormalWidth
  Private gDblCurrentTileHeight As Double = ConstTileNormalHeight
  Private gStrCurrentTileStyle As String = ConstTileNormalStyle

  Private gStrCalcId As String
  Private gStrCalcName As String
  ''' <summary>
  ''' A non-empty value means an existing calculation is being edited: Loaded then rebuilds its
  ''' tiles, and btnSave_Click saves under the stored id and name instead of asking for a new name.
  ''' </summary>
  Private gStrCalculation As String
  ''' <summary>
  ''' Held as Object and cast back to List(Of Object) in Loaded; the list comes from InitBuilder.
  ''' </summary>
  Private gObjCalcParts As Object
  ''' <summary>
  ''' Chooses whether parts are read as row-set rows or as columns, and hides the variance option.
  ''' </summary>
  Private gBlnRowCalc As Boolean
  Private gBlnPercentage As Boolean
  Private gBlnVariance As Boolean

  ''' <summary>
  ''' Supplies the random suffixes for tile names in AddPanel and for new formula ids in
  ''' mcMain_OkClick.
  ''' </summary>
  Private gRndRandom As Random

  ''' <summary>
  ''' Seeded from a new Guid, so separate instances draw different sequences.
  ''' </summary>
  Public Sub New(ByRef rootParent As WizardHome)

    InitializeComponent()

    ' Any failure here is passed to AppErrorHandler, so the control can still be built without the
    ' theme changes or the Random; a missing Random would then fail later in AddPanel.
    Try
      'Pass in Tab Parent
      myRootParent = rootParent

      ' Insert code required on object creation below this point.
      If Globals.ThisAddIn.ThemeLoaded Then
        ' Only when a theme is loaded are the default theme entries removed, both from this
        ' control's resources and from mcMain.
        modCommon.RemoveDefaultThemeFromDictionary(Me.Resources)
        mcMain.RemoveDefaultTheme()
      End If

      ' Random Init
      gRndRandom = New Random(Guid.NewGuid().GetHashCode())

    Catch ex As Exception
      modCommon.AppErrorHandler(ex.Message, "FormulaBuilderNew")
    End Try

  End Sub

  ''' <summary>
  ''' Reads gridData's DataContext, so it returns Nothing unless that context holds a
  ''' cFormulaBuilder; InitBuilder calls InitEngine on it without a check.
  ''' </summary>
  Public ReadOnly Property DataSource() As Evdavia.Engines.cFormulaBuilder
    Get
      Return CType(gridData.GetValue(FrameworkElement.DataContextProperty), Evdavia.Engines.cFormulaBuilder)
    End Get
  End Property

  ''' <summary>
  ''' Required by iMenuChild; nothing is set up here.
  ''' </summary>
  Public Sub InitMenuChild() Implements iMenuChild.InitMenuChild

  End Sub

  ''' <summary>
  ''' Must be called before the Loaded event, because Loaded reads the fields stored here to decide
  ''' whether and how to rebuild the tiles.
  ''' </summary>
  Public Sub InitBuilder(ByVal CalculationId As String, ByVal CalculationName As String, ByVal Calculation As String, ByVal CalcParts As List(Of Object),
                         ByVal StandardItems As Object, ByVal CustomItems As Object,
                         ByVal ColumnWidth As Double, ByVal ColumnHeight As Double,
                         ByVal RowCalculation As Boolean, ByVal Percentage As Boolean, ByVal Variance As Boolean)

    ' The standard and custom item collections go to the engine, not to fields of this class.
    DataSource.InitEngine(StandardItems, CustomItems)

    gStrCalcId = CalculationId
    gStrCalcName = CalculationName
    gStrCalculation = Calculation
    gObjCalcParts = CalcParts
    gBlnRowCalc = RowCalculation
    gBlnPercentage = Percentage
    gBlnVariance = Variance


    ' Setting the sliders fires their ValueChanged handlers, which copy the values into the
    ' ColumnTBWidth and ColumnTBHeight resources.
    sliderItemSize.Value = ColumnWidth
    sliderItemSizeHeight.Value = ColumnHeight

    ' Row calculations have no variance option: its border is collapsed and border18 is moved to a
    ' margin of 140 to take the freed space.
    If gBlnRowCalc Then
      borderVariance.Visibility = Visibility.Collapsed
      border18.Margin = New Thickness(140, 12.3, 0, 0)
    End If

  End Sub

  ''' <summary>
  ''' An empty stored calculation means a new formula, so no tiles are loaded and the host stays
  ''' empty.
  ''' </summary>
  Private Sub WizardFormulaBuilder_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    ' Insert code required on form load below this point.

    If Not String.IsNullOrEmpty(gStrCalculation) Then
      If gBlnRowCalc Then
        LoadRowCalculation(gStrCalculation, CType(gObjCalcParts, List(Of Object)))
      Else
        LoadCalculation(gStrCalculation, CType(gObjCalcParts, List(Of Object)))
      End If
    End If

    'Localization Labels
    tbFormulaBuilder.Text = GetResValue("FORMULA_BUILDER_WIZARDFORMULABUILDER", "Formula Builder")

    ' The main and Extra buttons share one resource key, so both read the same localized text.
    btnCollapseToggle.Content = GetResValue("COLLAPSE_WIZARDFORMULABUILDER", "Collapse")
    btnCollapseToggleExtra.Content = GetResValue("COLLAPSE_WIZARDFORMULABUILDER", "Collapse")

    btnClearAll.Content = GetResValue("CLEAR_ALL_WIZARDFORMULABUILDER", "Clear All")
    btnClearAllExtra.Content = GetResValue("CLEAR_ALL_WIZARDFORMULABUILDER", "Clear All")

    lblFormula.Content = GetResValue("MY_FORMULA_WIZARDFORMULABUILDER", "My Formula")

    tbStandard.Text = GetResValue("STANDARD_ITEMS_WIZARDFORMULABUILDER", "Standard Items")
    tbStandard_Copy.Text = GetResValue("FUNCTION_ITEMS_WIZARDFORMULABUILDER", "Function Items")
    tbCustom.Text = GetResValue("CALCULATED_ITEMS_WIZARDFORMULABUILDER", "Calculated Items")

    btnAddValue.Content = GetResValue("ADD_VALUE_WIZARDFORMULABUILDER", "Add Value")
    btnAddValue.ToolTip = GetResValue("ADD_VALUE_TOOLTIP_WIZARDFORMULABUILDER", "Add Numeric Value")
    txtValue.ToolTip = GetResValue("ADD_VALUE_TOOLTIP_WIZARDFORMULABUILDER", "Add Numeric Value")

    gsSelectionItems.ToolTip = GetResValue("TOGGLE_STANDARD_CUSTOM_ITEMS_WIZARDFORMULABUILDER", "Toggle Standard vs Custom Items")

    btnTogglePercentage.Content = GetResValue("IS_PERCENTAGE_WIZARDFORMULABUILDER", "is Percentage")
    btnTogglePercentage.ToolTip = GetResValue("IS_PERCENTAGE_WIZARDFORMULABUILDER", "is Percentage")

    btnToggleVariance.Content = GetResValue("IS_VARIANCE_WIZARDFORMULABUILDER", "   is Variance")
    btnToggleVariance.ToolTip = GetResValue("IS_VARIANCE_WIZARDFORMULABUILDER", "   is Variance")

    btnTogglePercentageOld.Content = GetResValue("IS_PERCENT_SIGN_WIZARDFORMULABUILDER", "is %")
    btnTogglePercentageOld.ToolTip = GetResValue("IS_PERCENT_SIGN_WIZARDFORMULABUILDER", "is %")

    btnSave.Content = GetResValue("SAVE_WIZARDFORMULABUILDER", "Save")
    btnSave.ToolTip = GetResValue("SAVE_WIZARDFORMULABUILDER", "Save")

    btnClose.Content = GetResValue("CANCEL_WIZARDFORMULABUILDER", "Cancel")
    btnClose.ToolTip = GetResValue("CANCEL_WIZARDFORMULABUILDER", "Cancel")

    btnSave_Copy.Content = GetResValue("SAVE_WIZARDFORMULABUILDER", "Save")
    btnSave_Copy.ToolTip = GetResValue("SAVE_WIZARDFORMULABUILDER", "Save")

    btnClose_Copy.Content = GetResValue("CANCEL_WIZARDFORMULABUILDER", "Cancel")
    btnClose_Copy.ToolTip = GetResValue("CANCEL_WIZARDFORMULABUILDER", "Cancel")

  End Sub

#Region " Load Calculation"

  ''' <summary>
  ''' Each part becomes one tile in list order, so the saved string is rebuilt in the same sequence
  ''' the parts were given.
  ''' </summary>
  Private Sub LoadCalculation(ByVal Value As String, ByVal Parts As List(Of Object))
    gStrCalculation = Value

    Dim ParamName As String
    Dim ID As String
    Dim paramTag As Integer

    For Each CurrentObject As Object In Parts
      ParamName = ""
      ID = ""
      ' Defaults to 3 so that any part that is not a column falls through to a function tile.
      paramTag = 3

      If TypeOf CurrentObject Is Global.Evdavia.XLBI.ColumnBase Then

        ParamName = CType(CurrentObject, Global.Evdavia.XLBI.ColumnBase).DesignDisplayName
        ID = CType(CurrentObject, Global.Evdavia.XLBI.ColumnBase).Name
        ' StaticColumn gives a data tile; any other ColumnBase gives a calc tile. Both store the
        ' column Name as content, so the formula holds names, not display names.
        If TypeOf CurrentObject Is Global.Evdavia.XLBI.StaticColumn Then
          paramTag = 1
        Else
          'This also includes things like FormulaColumns and SummaryColumns
          paramTag = 2
        End If

      Else
        ' A part that is neither a column nor a String makes this cast throw, and Loaded has no
        ' handler around it.
        ParamName = CType(CurrentObject, String)

      End If

      Select Case paramTag
        Case 1
          AddPanel(ddpHost, "DataItem", ParamName, ID)
        Case 2
          AddPanel(ddpHost, "CalcItem", ParamName, ID)
        Case 3
          ' Function parts pass their text as both header and content, so the operator or value
          ' goes into the formula as written.
          AddPanel(ddpHost, "FuncItem", ParamName, ParamName)
      End Select

      ' Resizing after each tile keeps the host width in step with the child count as the list
      ' grows.
      ResizeColumnDragPanel()
      ddpHost.UpdateLayout()

      ' The toggles are set from the stored flags on each pass, so with an empty parts list they
      ' keep their default state.
      If gBlnPercentage Then
        btnTogglePercentage.IsChecked = True
      Else
        btnTogglePercentage.IsChecked = False
      End If

      btnToggleVariance.IsChecked = gBlnVariance

    Next


  End Sub


  ''' <summary>
  ''' Works like LoadCalculation for row groups (the rows of a row set). A data row gives a data tile,
  ''' and any other row is cast to a calc row. The row's ID is saved and its text shown.
  ''' </summary>
  Private Sub LoadRowCalculation(ByVal Value As String, ByVal Parts As List(Of Object))
    ' Same flow as LoadCalculation; only the type tests differ.
    gStrCalculation = Value

    Dim ParamName As String
    Dim ID As String
    Dim paramTag As Integer

    For Each CurrentObject As Object In Parts
      ParamName = ""
      ID = ""
      paramTag = 3

      If TypeOf CurrentObject Is Global.Evdavia.XLBI.RowSetRowBase Then
        ' Any RowSetRowBase gives its ID as the tile content, so the saved formula references rows
        ' by ID.
        ID = CType(CurrentObject, Global.Evdavia.XLBI.RowSetRowBase).ID

        If TypeOf CurrentObject Is Global.Evdavia.XLBI.RowSetDataRow Then
          ParamName = CType(CurrentObject, Global.Evdavia.XLBI.RowSetDataRow).Text
          paramTag = 1

        Else
          ParamName = CType(CurrentObject, Global.Evdavia.XLBI.RowSetCalcRow).Text
          paramTag = 2
        End If

      Else
        ParamName = CType(CurrentObject, String)

      End If

      Select Case paramTag
        Case 1
          AddPanel(ddpHost, "DataItem", ParamName, ID)
        Case 2
          AddPanel(ddpHost, "CalcItem", ParamName, ID)
        Case 3
          AddPanel(ddpHost, "FuncItem", ParamName, ParamName)
      End Select

      ResizeColumnDragPanel()
      ddpHost.UpdateLayout()


      If gBlnPercentage Then
        btnTogglePercentage.IsChecked = True
      Else
        btnTogglePercentage.IsChecked = False
      End If

      btnToggleVariance.IsChecked = gBlnVariance

    Next


  End Sub

#End Region

#Region " ColumnReportList"

  Private Sub gsSelectionItems_PreviewMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gsSelectionItems.PreviewMouseDoubleClick

  End Sub

  ''' <summary>
  ''' Swaps the star widths of columns 0 and 2 between 0.904 and 0.034, so one list fills the panel
  ''' and the other shrinks to a strip; Tag records which side is open.
  ''' </summary>
  Private Sub gsSelectionItems_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gsSelectionItems.PreviewMouseLeftButtonDown
    Dim gridLengthAnimation1 As New Evdavia.GridLengthAnimation
    Dim gridLengthAnimation2 As New Evdavia.GridLengthAnimation

    gridLengthAnimation1.Duration = TimeSpan.FromSeconds(0.4)
    gridLengthAnimation2.Duration = TimeSpan.FromSeconds(0.4)

    ' Only the first animation's Completed event restores the labels; both animations share the
    ' 0.4 second duration, so they end together.
    AddHandler gridLengthAnimation1.Completed, AddressOf GridSplitter_Moved
    If gsSelectionItems.Tag = "Custom" Then
      gridLengthAnimation1.FromValue = New GridLength(0.034, GridUnitType.Star)
      gridLengthAnimation1.ToValue = New GridLength(0.904, GridUnitType.Star)

      gridLengthAnimation2.FromValue = New GridLength(0.904, GridUnitType.Star)
      gridLengthAnimation2.ToValue = New GridLength(0.034, GridUnitType.Star)

      gsSelectionItems.Tag = ""
      ' The splitter is mirrored with ScaleTransform(-1, 1) while the custom side is open and
      ' reset here when it closes.
      gsSelectionItems.RenderTransform = Nothing
    Else
      gridLengthAnimation1.FromValue = New GridLength(0.904, GridUnitType.Star)
      gridLengthAnimation1.ToValue = New GridLength(0.034, GridUnitType.Star)

      gridLengthAnimation2.FromValue = New GridLength(0.034, GridUnitType.Star)
      gridLengthAnimation2.ToValue = New GridLength(0.904, GridUnitType.Star)

      gsSelectionItems.Tag = "Custom"
      gsSelectionItems.RenderTransform = New System.Windows.Media.ScaleTransform(-1, 1)

    End If

    ' Labels are hidden while the columns animate, and GridSplitter_Moved shows them again.
    tbStandard.Visibility = Windows.Visibility.Hidden
    tbCustom.Visibility = Windows.Visibility.Hidden

    gridSelectionItems.ColumnDefinitions(0).BeginAnimation(ColumnDefinition.WidthProperty, gridLengthAnimation1)
    gridSelectionItems.ColumnDefinitions(2).BeginAnimation(ColumnDefinition.WidthProperty, gridLengthAnimation2)

    ' Marks the press handled so the splitter is not also dragged by the same mouse press.
    e.Handled = True
  End Sub

  Private Sub GridSplitter_Moved()
    tbStandard.Visibility = Windows.Visibility.Visible
    tbCustom.Visibility = Windows.Visibility.Visible
  End Sub

  ''' <summary>
  ''' Not attached with Handles here; sender must be a ToggleButton whose ContentTwo holds the
  ''' item's id, which becomes the tile content.
  ''' </summary>
  Private Sub ToggleButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    'RoutedEventHandler

    SimulateVisualClick(sender)

    AddPanel(ddpHost, "DataItem", sender)

    ResizeColumnDragPanel()


  End Sub

  Private Sub ToggleButtonCalc_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    'RoutedEventHandler
    SimulateVisualClick(sender)

    AddPanel(ddpHost, "CalcItem", sender)

    ResizeColumnDragPanel()
  End Sub

  Private Sub FunctionButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    'RoutedEventHandler
    SimulateVisualClick(sender)

    AddPanel(ddpHost, "FuncItem", sender)
    ResizeColumnDragPanel()
  End Sub

  ''' <summary>
  ''' Unchecks the clicked toggle 0.1 seconds later, so toggles act as momentary buttons: they flash
  ''' checked and then return.
  ''' </summary>
  Private Sub SimulateVisualClick(ByVal button As Object)
    Dim dt As Windows.Threading.DispatcherTimer

    dt = New System.Windows.Threading.DispatcherTimer

    dt.Interval = TimeSpan.FromSeconds(0.1)
    ' The timer carries its button in Tag, so one shared tick handler can serve any number of
    ' timers at once.
    dt.Tag = button

    AddHandler dt.Tick, AddressOf dtTimer_Tick

    dt.Start()
  End Sub

  Private Sub dtTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
    Dim dt As System.Windows.Threading.DispatcherTimer
    Dim button As System.Windows.Controls.Primitives.ToggleButton

    dt = CType(sender, System.Windows.Threading.DispatcherTimer)
    ' Stopped on the first tick, so each timer fires exactly once.
    dt.Stop()

    button = CType(dt.Tag, System.Windows.Controls.Primitives.ToggleButton)
    button.IsChecked = False
    dt = Nothing
  End Sub

  Private Sub lstDataItems_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstDataItems.SelectionChanged
    ' Clears the selection at once so no item stays highlighted; the change to -1 raises this
    ' handler again, which sets -1 again and ends there.
    lstDataItems.SelectedIndex = -1
  End Sub

  Private Sub lstCustomItems_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstCustomItems.SelectionChanged
    lstCustomItems.SelectedIndex = -1
  End Sub

  Private Sub lstFunctions_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstFunctions.SelectionChanged
    lstFunctions.SelectedIndex = -1
  End Sub


  ''' <summary>
  ''' Builds one tile from a ToggleButton: the header shows its Content, while Content receives
  ''' ContentTwo, the string GetCalculation later joins.
  ''' </summary>
  Private Sub AddPanel(ByRef Host As DragDockPanelHostCustom, ByVal Tag As String, ByVal sender As Object)
    Try
      Dim myTempItemWidth As Double = gDblCurrentTileWidth
      Dim myTempItemHeight As Double = gDblCurrentTileHeight
      Dim dblRandomXY As Double = -50
      Dim dblRandomAngle As Double = -10

      Dim tb As Windows.Controls.Primitives.ToggleButton = CType(sender, System.Windows.Controls.Primitives.ToggleButton)
      ' The cleaned header text forms part of the panel Name, and the random number added below
      ' makes two tiles with the same header unlikely to share a name.
      Dim str1 As String = StripIllegalChars(tb.Content, False)
      Dim str2 As String = ToggleButtonExtra.GetContentTwo(tb)

      Dim dropShadowEffect As New System.Windows.Media.Effects.DropShadowEffect
      dropShadowEffect.Color = System.Windows.Media.Color.FromArgb(1, 180, 180, 180)
      dropShadowEffect.Opacity = 0.8
      dropShadowEffect.ShadowDepth = 4

      Dim dragDockPanel As New DragDockPanel
      dragDockPanel.Name = "ddPanel" & str1 & gRndRandom.Next.ToString
      dragDockPanel.ToolTip = AddRemoveMessage(tb.ToolTip)

      dragDockPanel.Header = tb.Content
      dragDockPanel.Content = str2
      dragDockPanel.Width = myTempItemWidth
      dragDockPanel.Height = myTempItemHeight
      dragDockPanel.Margin = New Thickness(8, 5, 8, 5)
      ' For example, with the normal style a DataItem looks up
      ' DragDockPanelStyleColumnsNormalAutoResource; an unknown Tag leaves the default style.
      Select Case Tag
        Case "FuncItem"
          dragDockPanel.Style = CType(Resources(gStrCurrentTileStyle & "FunctionAutoResource"), Style)
        Case "DataItem"
          dragDockPanel.Style = CType(Resources(gStrCurrentTileStyle & "NormalAutoResource"), Style)
        Case "CalcItem"
          dragDockPanel.Style = CType(Resources(gStrCurrentTileStyle & "CustomAutoResource"), Style)
      End Select

      dragDockPanel.Foreground = CType(myRootParent.Resources("ReportLayoutSelectorHeadingForeground"), Brush)
      dragDockPanel.Effect = dropShadowEffect
      dragDockPanel.Opacity = 0.92
      AddHandler dragDockPanel.Click, AddressOf DragPanel_Click
      AddHandler dragDockPanel.RightClick, AddressOf DragPanel_RightClick
      ' The tile is handed to the host with the fixed offset -50 and angle -10.
      Host.AddPanel(dragDockPanel, dblRandomXY, dblRandomAngle)

    Catch ex As Exception
      MsgBox(GetResValue("NEW_FORMULA_WIZARDFORMULABUILDER_MSGBOX_HEADR", "Error Adding Panel"), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, GetResValue("NEW_FORMULA_WIZARDFORMULABUILDER_MSGBOX_CONTENT", "Formula Builder"))
    End Try

  End Sub

  ''' <summary>
  ''' Wraps a display name and content string in a temporary ToggleButton, so loaded parts take the
  ''' same path as clicked buttons.
  ''' </summary>
  Private Sub AddPanel(ByRef Host As DragDockPanelHostCustom, ByVal Tag As String, ByVal DesignName As String, ByVal Name As String)
    Dim TB As New Windows.Controls.Primitives.ToggleButton

    TB.Content = DesignName
    TB.ToolTip = DesignName
    ToggleButtonExtra.SetContentTwo(TB, Name)


    AddPanel(Host, Tag, TB)


  End Sub

  ''' <summary>
  ''' Two line breaks separate the item's own tooltip from the localized remove hint.
  ''' </summary>
  Private Function AddRemoveMessage(source As String) As String
    Return source + vbCrLf + vbCrLf + GetResValue("RIGHTCLICK_TO_REMOVE_WIZARDREPORTLAYOUT", "Right Click to Remove")
  End Function

  Private Sub DragPanel_Click(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

  End Sub

  ''' <summary>
  ''' Right-click is the only way shown to remove a single tile; the host is then resized and relaid
  ''' out.
  ''' </summary>
  Private Sub DragPanel_RightClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
    Dim dragDockPanel As DragDockPanel = CType(sender, DragDockPanel)
    ddpHost.RemovePanel(dragDockPanel)
    ResizeColumnDragPanel()
    ddpHost.UpdateLayout()
  End Sub

  ''' <summary>
  ''' Sizes ddpHost to the tile count plus two spare tile widths, never below ConstHostMinWidth.
  ''' Example: tiles 64 wide with margins 8 and 8 give 80; three tiles give 5 × 80 = 400, raised to
  ''' 458.
  ''' </summary>
  Private Sub ResizeColumnDragPanel()
    'NOTE - this is a totally custom function for this app - NOT generic.

    Dim myTempWidth As Double = 183.2
    ' Share of the border width kept visible past the last tile: 0.55 up to 7 tiles, 0.75 from 8,
    ' 0.9 from 17, 1 from 26.
    Dim myPercentage As Double = 0.55

    ' The empty host keeps 183.2, which the minimum then lifts to 458.
    If ddpHost.Children.Count > 0 Then
      Dim sampleDDP As DragDockPanel = CType(ddpHost.Children(0), DragDockPanel)
      Dim sampleWidth As Double = sampleDDP.Width + sampleDDP.Margin.Left + sampleDDP.Margin.Right

      myTempWidth = (ddpHost.Children.Count + 2) * sampleWidth
    End If

    If myTempWidth < ConstHostMinWidth Then myTempWidth = ConstHostMinWidth
    ddpHost.Width = myTempWidth


    If ddpHost.Children.Count > 7 Then myPercentage = 0.75
    If ddpHost.Children.Count > 16 Then myPercentage = 0.9
    If ddpHost.Children.Count > 25 Then myPercentage = 1

    ' Under six tiles the row is shown from its left end; otherwise it scrolls toward the newest
    ' tile.
    If ddpHost.Children.Count < 6 Then
      scrollColumns.ScrollToLeftEnd()
    Else
      scrollColumns.ScrollToHorizontalOffset(GetScrollPosition(ddpHost, borderColumns, myPercentage, False))
    End If

  End Sub
  ''' <summary>
  ''' Returns the total tile length minus Buffer times the border's size. Example: ten tiles of 80
  ''' with a border 600 wide and Buffer 0.75 give 800 − 450 = 350.
  ''' </summary>
  Private Function GetScrollPosition(ByRef HostPanel As DragDockPanelHostCustom, ByVal SurroundingBorder As Border, ByVal Buffer As Double, ByVal Vertical As Boolean) As Double
    'This functions works with a 0. based buffer,

    Dim SampleWidth As Double
    ' Stays 0 when the host is empty; the result can be negative when the tiles take less room
    ' than the buffered border.
    Dim TotalWidth As Double = 0

    If HostPanel.Children.Count > 0 Then
      Dim SampleDDP As DragDockPanel
      SampleDDP = CType(HostPanel.Children(0), DragDockPanel)
      'Caclulate Sample Size
      If Vertical Then
        ' Vertical measures tile height with top and bottom margins instead of width; only the
        ' horizontal form is called here.
        SampleWidth = SampleDDP.Height + SampleDDP.Margin.Top + SampleDDP.Margin.Bottom
      Else
        SampleWidth = SampleDDP.Width + SampleDDP.Margin.Left + SampleDDP.Margin.Right
      End If
      SampleDDP = Nothing

      TotalWidth = HostPanel.Children.Count * SampleWidth

      If Vertical Then
        TotalWidth -= SurroundingBorder.Height * Buffer
      Else
        TotalWidth -= SurroundingBorder.Width * Buffer
      End If
    End If

    Return TotalWidth
  End Function

  ''' <summary>
  ''' While the left button is held, such as during a tile drag, the pointer over the left or right
  ''' edge strip scrolls 5 pixels per move event.
  ''' </summary>
  Private Sub borderColumns_PreviewMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles borderColumns.PreviewMouseMove
    If e.LeftButton = Input.MouseButtonState.Pressed Then

      'Scroll Left
      If e.MouseDevice.GetPosition(borderColumns).X < rectColumnLeft.Width Then
        scrollColumns.ScrollToHorizontalOffset(scrollColumns.HorizontalOffset - 5)
      End If

      'scroll right
      If e.MouseDevice.GetPosition(borderColumns).X > borderColumns.Width - rectColumnRight.Width Then
        scrollColumns.ScrollToHorizontalOffset(scrollColumns.HorizontalOffset + 5)
      End If

    End If
  End Sub

  Private Sub scrollColumns_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs) Handles scrollColumns.PreviewMouseWheel
    If scrollColumns.ScrollableWidth > 0 Then
      ' Wheel up (Delta above 0) moves 20 pixels right and wheel down 20 left; nothing happens
      ' when everything already fits.
      scrollColumns.ScrollToHorizontalOffset(scrollColumns.HorizontalOffset + IIf(e.Delta > 0, 20, -20))
    End If
  End Sub

#End Region

#Region " Event"

  Private Sub btnCollapseToggle_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCollapseToggle.Click

  End Sub

  Private Sub btnClose_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnClose.Click
    RaiseEvent CloseClick()
  End Sub

  ''' <summary>
  ''' An empty host shows a message; a new formula asks for a name first; an existing one is saved
  ''' at once with its stored id and name.
  ''' </summary>
  Private Sub btnSave_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSave.Click

    If ddpHost.Children.Count = 0 Then
      ShowMessage(GetResValue("REPORTDESIGNER_NEWFORMULA_BLANKFORMULA_SAVEBTN", "You cannot save a blank formula."))
    Else

      If String.IsNullOrEmpty(gStrCalculation) Then
        GetInput(GetResValue("REPORTDESIGNER_ENTER_NEWFORMULA_LABEL", "Enter New Formula Name:"))
      Else
        RaiseEvent SaveClick(GetCalculation, gStrCalcId, gStrCalcName, False, btnTogglePercentage.IsChecked, btnToggleVariance.IsChecked)
      End If


    End If

  End Sub

#End Region

#Region " Methods"

  ''' <summary>
  ''' Tag records the mode so mcMain_OkClick knows that OK only dismisses the message.
  ''' </summary>
  Private Sub ShowMessage(ByVal Message As String)
    ' for use in case we need to have a message.
    mcMain.GoToMessageMode(Message)

    mcMain.IsHitTestVisible = True
    mcMain.Tag = "Message"
    Dim da As New System.Windows.Media.Animation.DoubleAnimation(100, TimeSpan.FromSeconds(1))
    mcMain.BeginAnimation(UIElement.OpacityProperty, da)

  End Sub

  ''' <summary>
  ''' Same as ShowMessage but in input mode, with focus moved to the text box so a name can be typed
  ''' at once.
  ''' </summary>
  Private Sub GetInput(ByVal Message As String)
    mcMain.GoToInputMode(Message)

    mcMain.IsHitTestVisible = True
    mcMain.Tag = "Input"
    Dim da As New System.Windows.Media.Animation.DoubleAnimation(100, TimeSpan.FromSeconds(1))
    mcMain.BeginAnimation(UIElement.OpacityProperty, da)

    mcMain.tbInput.Focus()

  End Sub

  ''' <summary>
  ''' Hit testing is turned off at once, so the fading overlay no longer catches clicks during the
  ''' 0.2 second fade.
  ''' </summary>
  Private Sub HideInputBox()
    Dim da As New System.Windows.Media.Animation.DoubleAnimation(0, TimeSpan.FromSeconds(0.2))
    mcMain.BeginAnimation(UIElement.OpacityProperty, da)

    mcMain.IsHitTestVisible = False

  End Sub

  Private Sub mcMain_CancelClick() Handles mcMain.CancelClick

    HideInputBox()

  End Sub

  ''' <summary>
  ''' Empty input is ignored and the prompt stays open, so a new formula is never saved without a
  ''' name.
  ''' </summary>
  Private Sub mcMain_OkClick(ByVal Input As String) Handles mcMain.OkClick

    If mcMain.Tag = "Message" Then

      HideInputBox()

    Else

      ' To get rid of any annoying spaces, this should catch them.
      If Not String.IsNullOrEmpty(Input) Then
        HideInputBox()

        ' The new id is GetSafeID of the name plus a random number, so two formulas given the same
        ' name get different ids.
        RaiseEvent SaveClick(GetCalculation, Global.Evdavia.XLBI.SafeIDMaker.GetSafeID(Input & gRndRandom.Next), Input, True, btnTogglePercentage.IsChecked, btnToggleVariance.IsChecked)
      End If

    End If

  End Sub
  ''' <summary>
  ''' Joins tile contents in ddpHost child order with no separator; for example, contents Sales, +
  ''' and 2 give Sales+2.
  ''' </summary>
  Private Function GetCalculation() As String
    Dim value As String = ""

    For Each dragPanel As DragDockPanel In ddpHost.Children
      'NOTE - would like to put a space here for the new row promo string
      ' But can't parse it back... yet.
      value += dragPanel.Content

    Next

    Return value
  End Function

#End Region

#Region " Custom Controls"

  ''' <summary>
  ''' Tile size is driven through the ColumnTBWidth and ColumnTBHeight resources rather than by
  ''' setting sizes directly.
  ''' </summary>
  Private Sub sliderItemSize_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sliderItemSize.ValueChanged
    Me.Resources("ColumnTBWidth") = sliderItemSize.Value
  End Sub

  Private Sub sliderItemSizeHeight_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sliderItemSizeHeight.ValueChanged
    Me.Resources("ColumnTBHeight") = sliderItemSizeHeight.Value
  End Sub

  ''' <summary>
  ''' Removes every tile at once; the host then falls back to its minimum width.
  ''' </summary>
  Private Sub btnClearAll_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnClearAll.Click
    'Clear All has to go here because it deals entirely with the OC.
    ddpHost.Children.Clear()
    ResizeColumnDragPanel()
    ddpHost.UpdateLayout()
  End Sub

  ''' <summary>
  ''' Digits from the top row (D0 to D9 without Shift), the number pad, Decimal and OemPeriod pass
  ''' through; every other key, Enter included, is marked handled so the box never receives it.
  ''' </summary>
  Private Sub txtValue_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtValue.KeyDown
    Dim Valid As Boolean = False

    Dim KeyString As String = e.Key.ToString

    ' Key names are matched by length: D5 has two characters and NumPad5 has seven.
    If KeyString.Length = 2 Then
      If KeyString.Substring(0, 1) = "D" And IsNumeric(KeyString.Substring(1, 1)) And (Keyboard.Modifiers And ModifierKeys.Shift) = 0 Then
        'D0, D1, D2, D3...
        Valid = True
      End If
    ElseIf KeyString.Length = 7 Then
      If KeyString.Substring(0, 6) = "NumPad" And IsNumeric(KeyString.Substring(6, 1)) Then
        'NumPad0, NumPad1, NumPad2, NumPad3...
        Valid = True
      End If
    End If

    If KeyString = "Decimal" Then Valid = True
    If KeyString = "OemPeriod" Then Valid = True

    If Not Valid Then e.Handled = True

    ' Enter is still acted on after being swallowed: it adds the typed value as if Add Value was
    ' clicked.
    If e.Key = Key.Enter Then
      btnAddValue_Click(btnAddValue, New System.Windows.RoutedEventArgs)
    End If


  End Sub

  ''' <summary>
  ''' The typed text is used as both header and content, so it enters the formula exactly as typed;
  ''' an empty box adds nothing.
  ''' </summary>
  Private Sub btnAddValue_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnAddValue.Click

    Dim value As String = txtValue.Text
    If String.IsNullOrEmpty(value) Then Exit Sub

    'Add Panel
    Dim tb As New Windows.Controls.Primitives.ToggleButton
    tb.Content = value
    tb.SetValue(ToggleButtonExtra.ContentTwoProperty, value)

    tb.ToolTip = value
    AddPanel(ddpHost, "FuncItem", tb)

    ResizeColumnDragPanel()

    'Empty Textbox
    txtValue.Text = ""

  End Sub

  ''' <summary>
  ''' Clicking only toggles the state; the value is read from IsChecked when SaveClick is raised.
  ''' </summary>
  Private Sub btnTogglePercentage_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnTogglePercentage.Click
    If btnTogglePercentage.IsChecked Then

    Else

    End If
  End Sub

#End Region

End Class
