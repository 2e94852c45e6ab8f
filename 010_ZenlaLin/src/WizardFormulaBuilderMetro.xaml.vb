' Hosts a drag-and-drop formula builder in which tiles for data items, calculated items, operators
' and typed numbers are placed on a horizontal strip, and their fragments are joined into one
' formula string. InitBuilder must run before the control loads: it stores the calculation, its
' parts and its flags, and picks the colour brushes. The Loaded handler then rebuilds tiles from
' those parts. Both loaded parts and clicked buttons go through AddPanel, which styles each tile
' from the current brushes. Saving either raises SaveClick at once for an existing calculation, or
' first asks for a name through the mcMain overlay.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports Evdavia.XLBI
Imports System.ComponentModel

Public Class WizardFormulaBuilderMetro
    Implements iMenuChild

    ''' <summary>
    ''' The strip is never set narrower than this, however few tiles it holds.
    ''' </summary>
    Private Const ConstHostMinWidth As Double = 458
    ''' <summary>
    ''' Sizes for tiles in the collapsed layout, paired with the collapsed style key below.
    ''' </summary>
    Private Const ConstTileCollapsedWidth As Double = 20
    Private Const ConstTileCollapsedHeight As Double = 68
    ''' <summary>
    ''' Default tile size in device-independent pixels. AddPanel reads the current-size fields,
    ''' which start from these values.
    ''' </summary>
    Private Const ConstTileNormalWidth As Double = 56
    Private Const ConstTileNormalHeight As Double = 49
    ''' <summary>
    ''' Style keys are prefixes: AddPanel appends "CustomAutoResource" to the current one to find
    ''' the tile style in Me.Resources.
    ''' </summary>
    Private Const ConstTileNormalStyle As String = "DragDockPanelStyleColumns"
    Private Const ConstTileCollapsedStyle As String = "DragDockPanelStyleColumnsCollapsed"

    Private gDblCurrentTileWidth As Double = ConstTileNormalWidth
    Private gDblCurrentTileHeight As Double = ConstTileNormalHeight
    Private gStrCurrentTileStyle As String = ConstTileNormalStyle
    ''' <summary>
    ''' Id, name, formula text and parts of the calculation being edited, all set by InitBuilder. An
    ''' empty gStrCalculation means a new calculation, which makes Save ask for a name.
    ''' </summary>
    Private gStrCalcId As String
    Private gStrCalcName As String
    Private gStrCalculation As String
    Private gObjCalcParts As Object
    ''' <summary>
    ''' True when the formula combines report rows rather than columns. This switches colours,
    ''' captions and how tile fragments are built.
    ''' </summary>
    Private gBlnRowCalc As Boolean
    Private gBlnPercentage As Boolean
    Private gBlnVariance As Boolean
    ''' <summary>
    ''' Seeded from a new Guid, so separate instances draw different sequences.
    ''' </summary>
    Private gRndRandom As Random

    Public Event ButtonClicked As iMenuChild.ButtonClickedEventHandler Implements iMenuChild.ButtonClicked
    Public Event CloseClick()
    Public Event SaveClick(ByVal Formula As String, ByVal Id As String, ByVal Name As String, ByVal NewFormula As Boolean, ByVal Percentage As Boolean, ByVal Variance As Boolean)

    Private myRootParent As WizardHomeMetro

    Public ReadOnly Property DataSource() As Evdavia.Engines.cFormulaBuilderMetro
        Get
            ' The formula engine comes from the grid's DataContext, so it must be bound before
            ' InitBuilder calls InitEngine on it.
            Return Me.gridData.GetValue(FrameworkElement.DataContextProperty)
        End Get
    End Property

    ''' <summary>
    ''' Loaded theme resources are stripped only when the add-in has its own theme. Any failure here
    ''' goes to AppErrorHandler instead of escaping the constructor.
    ''' </summary>
    Public Sub New(ByRef rootParent As WizardHomeMetro)
        MyBase.New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Try
            myRootParent = rootParent

            If Globals.ThisAddIn.ThemeLoaded Then
                RemoveDefaultThemeFromDictionary(Me.Resources)
                Me.mcMain.RemoveDefaultTheme()
            End If

            gRndRandom = New Random(Guid.NewGuid().GetHashCode())

        Catch ex As Exception
            AppErrorHandler(ex.Message, "FormulaBuilderNew")
        End Try
    End Sub

    Public Sub InitMenuChild() Implements iMenuChild.InitMenuChild

    End Sub

    ''' <summary>
    ''' Must run before Loaded, which reads the stored calculation and parts. Setting the sliders
    ''' raises their ValueChanged handlers, and these copy the sizes into resources.
    ''' </summary>
    Public Sub InitBuilder(ByVal CalculationId As String, ByVal CalculationName As String, ByVal Calculation As String, ByVal CalcParts As List(Of Object), ByVal StandardItems As Object, ByVal CustomItems As Object, ByVal ColumnWidth As Double, ByVal ColumnHeight As Double, ByVal RowCalculation As Boolean, ByVal Percentage As Boolean, ByVal Variance As Boolean)
        DataSource.InitEngine(StandardItems, CustomItems)
        Me.gStrCalcId = CalculationId
        Me.gStrCalcName = CalculationName
        Me.gStrCalculation = Calculation
        Me.gObjCalcParts = CalcParts
        Me.gBlnRowCalc = RowCalculation
        Me.gBlnPercentage = Percentage
        Me.gBlnVariance = Variance
        Me.sliderItemSize.Value = ColumnWidth
        Me.sliderItemSizeHeight.Value = ColumnHeight

        ' The brushes are swapped in Me.Resources before any tile exists, because AddPanel copies
        ' the brush into each tile when it creates it. Row mode also hides the variance toggle, so
        ' a row calculation saves whatever state that toggle still has.
        If Me.gBlnRowCalc Then
            Me.btnToggleVariance.Visibility = Windows.Visibility.Collapsed
            Me.Resources("PrimaryColorBrush") = New SolidColorBrush(Color.FromRgb(0, 157, 24))
            Me.Resources("SecondaryColorBrush") = New SolidColorBrush(Color.FromRgb(125, 192, 52))
        Else
            Me.Resources("PrimaryColorBrush") = New SolidColorBrush(Color.FromRgb(38, 118, 234))
            Me.Resources("SecondaryColorBrush") = New SolidColorBrush(Color.FromRgb(112, 164, 241))
        End If
    End Sub

    Private Sub WizardFormulaBuilder_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Tiles are rebuilt only for an existing calculation. A new one starts with an empty
        ' strip.
        If Not String.IsNullOrEmpty(Me.gStrCalculation) Then
            If Me.gBlnRowCalc Then
                Me.LoadRowCalculation(Me.gStrCalculation, Me.gObjCalcParts)
            Else
                Me.LoadCalculation(Me.gStrCalculation, Me.gObjCalcParts)
            End If
        End If

        Me.tbFormulaBuilder.Text = GetResValue("ZENLALIN_CALCULATOR", "Calculator")
        Me.btnCollapseToggle.Content = GetResValue("COLLAPSE_WIZARDFORMULABUILDER", "Collapse")
        Me.btnCollapseToggleExtra.Content = GetResValue("COLLAPSE_WIZARDFORMULABUILDER", "Collapse")
        Me.btnClearAll.Content = GetResValue("CLEAR_ALL_WIZARDFORMULABUILDER", "Clear All").ToLower
        Me.lblFormula.Content = GetResValue("ZENLALIN_CALCULATION_AREA", "Calculation Area")

        If Me.gBlnRowCalc Then
            Me.tiAccount.Header = GetResValue("ZENLALIN_ACCOUNT_ROWS", "account rows")
            Me.tiCalculation.Header = GetResValue("ZENLALIN_CALCULATION_ROWS", "calculation rows")
        Else
            Me.tiAccount.Header = GetResValue("ZENLALIN_FORMULA_COLUMNS", "formula columns")
            Me.tiCalculation.Header = GetResValue("ZENLALIN_ACCOUNT_COLUMNS", "calculation columns")
        End If

        Me.btnAddValue.Content = GetResValue("ZENLALIN_ADDVALUE", "add value")
        Me.btnAddValue.ToolTip = GetResValue("ZENLALIN_ADDVALUE_TOOLTIP", "add value")
        Me.txtValue.ToolTip = GetResValue("ZENLALIN_ADDVALUE_TOOLTIP", "enter value")
        Me.btnTogglePercentage.Content = GetResValue("ZENLALIN_TOGGLEPERCENTAGE_SET", "set %")
        Me.btnTogglePercentage.ToolTip = GetResValue("ZENLALIN_TOGGLEPERCENTAGE_SET_TOOLTIP", "set %")
        Me.btnToggleVariance.Content = GetResValue("ZENLALIN_SETVARIANCE", "set variance")
        Me.btnToggleVariance.ToolTip = GetResValue("ZENLALIN_SETVARIANCE_TOOLTIP", "set variance")


        Me.btnSave.Content = GetResValue("FORMULABUILDER_SAVE", "Save").ToLower
        Me.btnSave.ToolTip = GetResValue("FORMULABUILDER_SAVE", "Save").ToLower

        Me.btnClose.Content = GetResValue("FORMULABUILDER_CANCEL", "Cancel").ToLower
        Me.btnClose.ToolTip = GetResValue("FORMULABUILDER_CANCEL", "Cancel").ToLower

        ' These assignments come after the earlier ones for the same two controls, so their
        ' resource keys set the final text.
        Me.tbFormulaBuilder.Text = GetResValue("FORMULABUILDER_CALCULATOR", "Calculator")
        Me.lblFormula.Content = GetResValue("FORMULABUILDER_LABELFORMULA", "Calculation Area")
    End Sub

    ''' <summary>
    ''' Each part becomes one tile in list order. Static columns become data tiles, other columns
    ''' become calculated tiles, and anything else, such as an operator string, becomes a function
    ''' tile whose text is also its fragment.
    ''' </summary>
    Private Sub LoadCalculation(ByVal Value As String, ByVal Parts As List(Of Object))
        Me.gStrCalculation = Value
        For Each part In Parts
            Dim sPartTitle As String = ""
            Dim sPartId As String = ""
            Dim iPartType As Integer = 3

            If TypeOf part Is ColumnBase Then
                sPartTitle = DirectCast(part, ColumnBase).DesignDisplayName
                sPartId = DirectCast(part, ColumnBase).Name

                If TypeOf part Is StaticColumn Then
                    iPartType = 1
                Else
                    iPartType = 2
                End If
            Else
                ' A non-column part is converted to a string implicitly, so it must be
                ' convertible, or this line throws.
                sPartTitle = part
            End If
            Select Case iPartType
                Case 1
                    Me.AddPanel(Me.ddpHost, "DataItem", sPartTitle, sPartId)
                Case 2
                    Me.AddPanel(Me.ddpHost, "CalcItem", sPartTitle, sPartId)
                Case 3
                    Me.AddPanel(Me.ddpHost, "FuncItem", sPartTitle, sPartTitle)
            End Select

            ' Resizing after each tile keeps the strip wide enough for the tiles added so far. The
            ' two toggles are set from the stored flags so a later save keeps them.
            Me.ResizeColumnDragPanel()
            Me.ddpHost.UpdateLayout()
            If Me.gBlnPercentage Then
                Me.btnTogglePercentage.IsChecked = True
            Else
                Me.btnTogglePercentage.IsChecked = False
            End If
            Me.btnToggleVariance.IsChecked = Me.gBlnVariance
        Next

    End Sub

    Private Sub LoadRowCalculation(ByVal Value As String, ByVal Parts As List(Of Object))
        Me.gStrCalculation = Value
        For Each part In Parts
            Dim sPartTitle As String = ""
            Dim sPartId As String = ""
            Dim sPartRowCode As String = ""
            Dim iPartType As Integer = 3

            If TypeOf part Is RowSetRowBase Then
                sPartId = DirectCast(part, RowSetRowBase).ID
                sPartRowCode = DirectCast(part, RowSetRowBase).RowCode


                If TypeOf part Is RowSetDataRow Then
                    sPartTitle = DirectCast(part, RowSetDataRow).Text
                    iPartType = 1
                Else
                    ' Any row that is not a data row is cast as a calculated row. A row of another
                    ' derived type would throw here.
                    sPartTitle = DirectCast(part, RowSetCalcRow).Text
                    iPartType = 2
                End If

            Else
                sPartTitle = part

            End If
            Select Case iPartType
                Case 1
                    Me.AddPanel(Me.ddpHost, "DataItem", sPartTitle, sPartId, sPartRowCode)
                Case 2
                    Me.AddPanel(Me.ddpHost, "CalcItem", sPartTitle, sPartId, sPartRowCode)
                Case 3
                    Me.AddPanel(Me.ddpHost, "FuncItem", sPartTitle, sPartTitle)
            End Select

            Me.ResizeColumnDragPanel()
            Me.ddpHost.UpdateLayout()
            If Me.gBlnPercentage Then
                Me.btnTogglePercentage.IsChecked = True
            Else
                Me.btnTogglePercentage.IsChecked = False
            End If
            Me.btnToggleVariance.IsChecked = Me.gBlnVariance
        Next

    End Sub

    ''' <summary>
    ''' Each add-button handler expects a ToggleButton sender carrying its fragment in ContentTwo,
    ''' and in row mode its row code in ContentThree.
    ''' </summary>
    Private Sub ToggleButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.SimulateVisualClick(sender)

        Me.AddPanel(Me.ddpHost, "DataItem", sender)
        Me.ResizeColumnDragPanel()
    End Sub

    Private Sub ToggleButtonCalc_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.SimulateVisualClick(sender)

        Me.AddPanel(Me.ddpHost, "CalcItem", sender)
        Me.ResizeColumnDragPanel()
    End Sub

    Private Sub FunctionButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.SimulateVisualClick(sender)

        Me.AddPanel(Me.ddpHost, "FuncItem", sender)
        Me.ResizeColumnDragPanel()
    End Sub

    ''' <summary>
    ''' A toggle button stays checked after a click. This one-shot timer unchecks it after 0.1 s, so
    ''' the click shows as a brief press. The button rides in the timer's Tag, so one handler can
    ''' serve every button.
    ''' </summary>
    Private Sub SimulateVisualClick(ByVal button As Object)
        Dim dtTimer As System.Windows.Threading.DispatcherTimer = New System.Windows.Threading.DispatcherTimer

        dtTimer.Interval = TimeSpan.FromSeconds(0.1)
        dtTimer.Tag = button

        AddHandler dtTimer.Tick, AddressOf dtTimer_Tick
        dtTimer.Start()
    End Sub

    Private Sub dtTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim dtTimer As System.Windows.Threading.DispatcherTimer = CType(sender, System.Windows.Threading.DispatcherTimer)
        ' Stopping first keeps the timer from ticking again. The button must be a ToggleButton or
        ' the cast throws inside the tick.
        dtTimer.Stop()

        Dim btn As ToggleButton = CType(dtTimer.Tag, ToggleButton)
        btn.IsChecked = False

        dtTimer = Nothing
    End Sub

    Private Sub lstDataItems_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstDataItems.SelectionChanged
        ' Clearing the selection at once means no item stays highlighted, so the lists act like
        ' rows of buttons.
        lstDataItems.SelectedIndex = -1
    End Sub

    Private Sub lstCustomItems_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstCustomItems.SelectionChanged
        lstCustomItems.SelectedIndex = -1
    End Sub

    Private Sub lstFunctions_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstFunctions.SelectionChanged
        lstFunctions.SelectedIndex = -1
    End Sub

    Private Sub AddPanel(ByRef Host As Blacklight.Wpf.Controls.DragDockPanelHostCustom, ByVal Tag As String, ByVal sender As Object)
        Try
            Dim iWidth As Double = Me.gDblCurrentTileWidth
            Dim iHeight As Double = Me.gDblCurrentTileHeight
            ' Negative offsets hand the new tile to the host at a position left of and above its
            ' origin.
            Dim iTop As Double = -50
            Dim iLeft As Double = -10

            Dim btnSender As ToggleButton = CType(sender, ToggleButton)
            ' A random suffix keeps tile names distinct when the same item is added twice. For
            ' example, two "Sales" tiles might be named ddPanelSales1734 and ddPanelSales90211.
            Dim txtPanelName As String = StripIllegalChars(btnSender.Content, False)
            Dim sContent As String = ToggleButtonExtra.GetContentTwo(btnSender)

            If Not Tag = "FuncItem" Then
                If Me.gBlnRowCalc Then
                    sContent = ToggleButtonExtra.GetContentThree(btnSender)
                    sContent = "@" & sContent & "@"
                End If
            End If

            Dim newPanel As New Blacklight.Wpf.Controls.DragDockPanel With {
                .Name = "ddPanel" & txtPanelName & gRndRandom.Next.ToString,
                .ToolTip = AddRemoveMessage(btnSender.ToolTip),
                .Header = btnSender.Content,
                .Content = sContent,
                .Width = iWidth,
                .Height = iHeight,
                .FontFamily = New FontFamily("Segoe WP"),
                .FontSize = 11,
                .Margin = New Thickness(8, 5, 8, 5)
            }

            ' Function tiles are white with primary-coloured border and text. Data tiles are
            ' filled with the primary brush and calculated tiles with the secondary one, both with
            ' white text. With the default style the key looked up is
            ' "DragDockPanelStyleColumnsCustomAutoResource".
            Select Case Tag
                Case "FuncItem"
                    newPanel.Style = Me.Resources(Me.gStrCurrentTileStyle & "CustomAutoResource")
                    newPanel.Background = New SolidColorBrush(Colors.White)
                    newPanel.BorderBrush = Me.Resources("PrimaryColorBrush")
                    newPanel.Foreground = Me.Resources("PrimaryColorBrush")
                Case "DataItem"
                    newPanel.Style = Me.Resources(Me.gStrCurrentTileStyle & "CustomAutoResource")
                    newPanel.Background = Me.Resources("PrimaryColorBrush")
                    newPanel.BorderBrush = Me.Resources("PrimaryColorBrush")
                    newPanel.Foreground = New SolidColorBrush(Colors.White)
                Case "CalcItem"
                    newPanel.Style = Me.Resources(Me.gStrCurrentTileStyle & "CustomAutoResource")
                    newPanel.Background = Me.Resources("SecondaryColorBrush")
                    newPanel.BorderBrush = Me.Resources("SecondaryColorBrush")
                    newPanel.Foreground = New SolidColorBrush(Colors.White)
            End Select

            AddHandler newPanel.Click, AddressOf DragPanel_Click
            AddHandler newPanel.RightClick, AddressOf DragPanel_RightClick

            Host.AddPanel(newPanel, iTop, iLeft)
        Catch ex As Exception
            MsgBox(GetResValue("NEW_FORMULA_WIZARDFORMULABUILDER_MSGBOX_HEADR", "Error Adding Panel"), MsgBoxStyle.Critical, GetResValue("FORMULABUILDER_CALCULATOR", "Calculator"))
        End Try

    End Sub
    ''' <summary>
    ''' Wraps stored values in a temporary ToggleButton so loaded parts take the same path as
    ''' clicked buttons. The name goes to ContentTwo and the row code to ContentThree, and an
    ''' omitted row code stays empty.
    ''' </summary>
    Private Sub AddPanel(ByRef Host As Blacklight.Wpf.Controls.DragDockPanelHostCustom, ByVal Tag As String, ByVal DesignName As String, ByVal Name As String, Optional ByVal RowCode As String = "")
        Dim newButton As New ToggleButton With {
            .Content = DesignName,
            .ToolTip = DesignName
        }
        ToggleButtonExtra.SetContentTwo(newButton, Name)
        ToggleButtonExtra.SetContentThree(newButton, RowCode)
        AddPanel(Host, Tag, newButton)
    End Sub

    ''' <summary>
    ''' Appends the removal hint after a blank line, so a tooltip "Sales" becomes "Sales", an empty
    ''' line, then the hint.
    ''' </summary>
    Private Function AddRemoveMessage(ByVal source As String) As String
        Return source & vbNewLine & vbNewLine & GetResValue("RIGHTCLICK_TO_REMOVE_WIZARDREPORTLAYOUT", "Right Click to Remove")
    End Function

    Private Sub DragPanel_Click(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

    End Sub

    ''' <summary>
    ''' Right-click is the only way shown here to remove a single tile. The strip is resized and
    ''' laid out again so its width and scroll follow the smaller count.
    ''' </summary>
    Private Sub DragPanel_RightClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim btnSender As Blacklight.Wpf.Controls.DragDockPanel = CType(sender, Blacklight.Wpf.Controls.DragDockPanel)
        Me.ddpHost.RemovePanel(btnSender)
        Me.ResizeColumnDragPanel()
        Me.ddpHost.UpdateLayout()
    End Sub

    ''' <summary>
    ''' Sets the strip width to two more tiles than it holds, measured from the first tile's width
    ''' plus its side margins. Default tiles are 56 + 8 + 8 = 72, so 5 tiles give 7 × 72 = 504.
    ''' Three tiles give 360, which is raised to 458. It then scrolls the strip to the left for
    ''' fewer than 6 tiles, or towards the newest ones otherwise.
    ''' </summary>
    Private Sub ResizeColumnDragPanel()
        Dim iWidth As Double = 183.2
        Dim iBuffer As Double = 0.55

        If Me.ddpHost.Children.Count > 0 Then
            Dim iTileWidth As Double = 0

            With CType(Me.ddpHost.Children(0), Blacklight.Wpf.Controls.DragDockPanel)
                iTileWidth = .Width + .Margin.Left + .Margin.Right
            End With

            iWidth = (Me.ddpHost.Children.Count + 2) * iTileWidth

        End If

        If iWidth < ConstHostMinWidth Then iWidth = ConstHostMinWidth
        Me.ddpHost.Width = iWidth

        ' The buffer is the share of the border width held back from the end when scrolling: 0.55
        ' up to 7 tiles, 0.75 for 8–16, 0.9 for 17–25, and 1 above 25.
        If Me.ddpHost.Children.Count > 7 Then iBuffer = 0.75
        If Me.ddpHost.Children.Count > 16 Then iBuffer = 0.9
        If Me.ddpHost.Children.Count > 25 Then iBuffer = 1

        If Me.ddpHost.Children.Count < 6 Then
            Me.scrollColumns.ScrollToLeftEnd()
        Else
            Me.scrollColumns.ScrollToHorizontalOffset(Me.GetScrollPosition(Me.ddpHost, Me.borderColumns, iBuffer, False))
        End If
    End Sub

    ''' <summary>
    ''' Returns the total tile length minus the buffered border size. With 10 tiles of 72 and a
    ''' border 400 wide at buffer 0.75, this gives 720 − 300 = 420. An empty host returns 0. All
    ''' tiles are assumed to share the first tile's size.
    ''' </summary>
    Private Function GetScrollPosition(ByRef HostPanel As Blacklight.Wpf.Controls.DragDockPanelHostCustom, ByVal SurroundingBorder As Border, ByVal Buffer As Double, ByVal Vertical As Boolean) As Double
        Dim dblRetVal As Double = 0
        If HostPanel.Children.Count > 0 Then
            Dim iTileWidth As Double

            With CType(HostPanel.Children(0), Blacklight.Wpf.Controls.DragDockPanel)
                If Vertical Then
                    iTileWidth = .Height + .Margin.Top + .Margin.Bottom
                Else
                    iTileWidth = .Width + .Margin.Left + .Margin.Right
                End If
            End With

            dblRetVal = HostPanel.Children.Count * iTileWidth

            If Vertical Then
                dblRetVal = dblRetVal - (SurroundingBorder.Height * Buffer)
            Else
                dblRetVal = dblRetVal - (SurroundingBorder.Width * Buffer)
            End If
        End If

        Return dblRetVal
    End Function

    ''' <summary>
    ''' While the left button is held, as when a tile is dragged, a pointer over the left edge strip
    ''' scrolls 5 px left on each move event. Over the right edge strip it scrolls 5 px right.
    ''' </summary>
    Private Sub borderColumns_PreviewMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles borderColumns.PreviewMouseMove
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            If e.MouseDevice.GetPosition(Me.borderColumns).X < Me.rectColumnLeft.Width Then
                Me.scrollColumns.ScrollToHorizontalOffset(Me.scrollColumns.HorizontalOffset - 5)
            End If
            If e.MouseDevice.GetPosition(Me.borderColumns).X > Me.borderColumns.Width - Me.rectColumnRight.Width Then
                Me.scrollColumns.ScrollToHorizontalOffset(Me.scrollColumns.HorizontalOffset + 5)
            End If
        End If

    End Sub

    Private Sub scrollColumns_PreviewMouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles scrollColumns.PreviewMouseWheel
        If Me.scrollColumns.ScrollableWidth > 0 Then
            ' Wheel up adds 20 to the offset and wheel down subtracts 20. Nothing happens when all
            ' tiles already fit.
            Me.scrollColumns.ScrollToHorizontalOffset(Me.scrollColumns.HorizontalOffset + IIf(e.Delta > 0, 20, -20))
        End If

    End Sub

    Private Sub btnCollapseToggle_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCollapseToggle.Click

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        RaiseEvent CloseClick()
    End Sub

    ''' <summary>
    ''' A blank strip cannot be saved. An existing calculation raises SaveClick with its own id and
    ''' name and NewFormula False. A new one first opens the name prompt, and mcMain_OkClick
    ''' finishes the save.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSave.Click
        If Me.ddpHost.Children.Count = 0 Then
            Me.ShowMessage(GetResValue("REPORTDESIGNER_NEWFORMULA_BLANKCALC_SAVEBTN", "You cannot save a blank calculation."))
        Else
            If String.IsNullOrEmpty(Me.gStrCalculation) Then
                Me.GetInput(GetResValue("REPORTDESIGNER_ENTER_NEWCALC_LABEL", "Enter New Calculation Name:"))
            Else
                RaiseEvent SaveClick(Me.GetCalculation, Me.gStrCalcId, Me.gStrCalcName, False, Me.btnTogglePercentage.IsChecked, Me.btnToggleVariance.IsChecked)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The overlay's Tag records which mode it is in, so mcMain_OkClick knows whether OK just
    ''' closes a message. Turning on hit testing lets the overlay take input during the fade-in.
    ''' </summary>
    Private Sub ShowMessage(ByVal Message As String)
        Me.mcMain.GoToMessageMode(Message)
        Me.mcMain.IsHitTestVisible = True
        Me.mcMain.Tag = "Message"
        Dim animation As System.Windows.Media.Animation.DoubleAnimation = New System.Windows.Media.Animation.DoubleAnimation(100, TimeSpan.FromSeconds(1))
        Me.mcMain.BeginAnimation(UserControl.OpacityProperty, animation)
    End Sub

    Private Sub GetInput(ByVal Message As String)
        Me.mcMain.GoToInputMode(Message, "")
        Me.mcMain.IsHitTestVisible = True
        Me.mcMain.Tag = "Input"
        Dim animation As System.Windows.Media.Animation.DoubleAnimation = New System.Windows.Media.Animation.DoubleAnimation(100, TimeSpan.FromSeconds(1))
        Me.mcMain.BeginAnimation(UserControl.OpacityProperty, animation)
        ' Focus goes to the input box so the name can be typed at once.
        Me.mcMain.tbInput.Focus()
    End Sub

    Private Sub HideInputBox()
        Dim animation As System.Windows.Media.Animation.DoubleAnimation = New System.Windows.Media.Animation.DoubleAnimation(0, TimeSpan.FromSeconds(0.2))
        Me.mcMain.BeginAnimation(UserControl.OpacityProperty, animation)
        ' Turning off hit testing lets clicks pass through the fading overlay to the builder
        ' again.
        Me.mcMain.IsHitTestVisible = False
    End Sub

    Private Sub mcMain_CancelClick() Handles mcMain.CancelClick
        Me.HideInputBox()
    End Sub

    Private Sub mcMain_OkClick(ByVal Input As String) Handles mcMain.OkClick
        ' In message mode OK only closes. In input mode an empty name keeps the prompt open and
        ' nothing is saved.
        If Me.mcMain.Tag = "Message" Then
            Me.HideInputBox()
        Else
            If Not String.IsNullOrEmpty(Input) Then
                Me.HideInputBox()
                ' The new id comes from the typed name plus a random number, passed through
                ' GetSafeID, so two calculations with the same name get different ids. NewFormula
                ' is True here only.
                Dim strId As String = Global.Evdavia.XLBI.SafeIDMaker.GetSafeID(Input & gRndRandom.Next)
                RaiseEvent SaveClick(Me.GetCalculation, strId, Input, True, Me.btnTogglePercentage.IsChecked, Me.btnToggleVariance.IsChecked)
            End If
        End If
    End Sub

    Private Function GetCalculation() As String
        Dim strRetVal As String = ""
        Dim ddp As Blacklight.Wpf.Controls.DragDockPanel = Nothing
        For Each ddp In Me.ddpHost.Children
            strRetVal = strRetVal + ddp.Content
        Next

        Return strRetVal
    End Function

    Private Sub sliderItemSize_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sliderItemSize.ValueChanged
        ' Storing the size as a resource lets anything bound to ColumnTBWidth or ColumnTBHeight
        ' follow the slider.
        Me.Resources("ColumnTBWidth") = Me.sliderItemSize.Value
    End Sub

    Private Sub sliderItemSizeHeight_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sliderItemSizeHeight.ValueChanged
        Me.Resources("ColumnTBHeight") = Me.sliderItemSizeHeight.Value
    End Sub

    Private Sub btnClearAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClearAll.Click
        ' With no children left, the resize sets the strip to its minimum width and scrolls to the
        ' left.
        Me.ddpHost.Children.Clear()
        Me.ResizeColumnDragPanel()
        Me.ddpHost.UpdateLayout()
    End Sub

    ''' <summary>
    ''' Only D0–D9 without Shift, NumPad0–NumPad9, Decimal and OemPeriod pass. Every other key, including
    ''' Backspace and Enter, is marked handled.
    ''' </summary>
    Private Sub txtValue_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtValue.KeyDown
        ' Key names tell digits apart: D5 is two characters and NumPad7 is seven. Shift is
        ' rejected on the top-row digits because it turns them into symbols.
        Dim blnValid As Boolean = False
        Dim strKey As String = e.Key.ToString
        'http://msdn.microsoft.com/en-us/library/system.windows.input.key.aspx
        If strKey.Length = 2 Then
            If strKey.Substring(0, 1) = "D" And IsNumeric(strKey.Substring(1, 1)) And (Keyboard.Modifiers And ModifierKeys.Shift) = 0 Then
                blnValid = True
            End If
        ElseIf strKey.Length = 7 Then
            If strKey.Substring(0, 6) = "NumPad" And IsNumeric(strKey.Substring(6, 1)) Then
                blnValid = True
            End If
        End If

        If strKey = "Decimal" Then blnValid = True
        If strKey = "OemPeriod" Then blnValid = True

        If Not blnValid Then
            e.Handled = True
        End If

        ' Enter has already been marked handled above, so it puts no text in the box. It still
        ' adds the typed value as a tile.
        If e.Key = Key.Enter Then
            Me.btnAddValue_Click(Me.btnAddValue, New RoutedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' The typed text becomes a function-style tile whose text is also its formula fragment. Empty
    ''' text adds no tile.
    ''' </summary>
    Private Sub btnAddValue_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddValue.Click
        Dim strValue As String = Me.txtValue.Text
        If String.IsNullOrEmpty(strValue) Then Exit Sub
        Dim ddp As New ToggleButton With {
            .Content = strValue
        }
        ddp.SetValue(ToggleButtonExtra.ContentTwoProperty, strValue)
        ddp.ToolTip = strValue

        ' A typed number is a plain fragment with no row code, so it is added as a function tile
        ' in both row and column mode.
        Me.AddPanel(Me.ddpHost, "FuncItem", ddp)
        Me.ResizeColumnDragPanel()

        Me.txtValue.Text = ""
    End Sub

    ''' <summary>
    ''' The toggle's IsChecked is read when saving and passed on as the percentage flag in
    ''' SaveClick.
    ''' </summary>
    Private Sub btnTogglePercentage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTogglePercentage.Click

        If Me.btnTogglePercentage.IsChecked Then

        Else

        End If

    End Sub
End Class
