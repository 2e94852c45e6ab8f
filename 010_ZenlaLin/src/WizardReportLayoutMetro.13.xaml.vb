Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports ZenlaLin.Evdavia.Engines

''' <summary>
''' The members the designer's pieces call and the handlers its buttons and list templates are wired to, written over
''' cReportLayoutMetro: construction, the layout's fields, messages and questions, the tiles of the three canvases, the
''' selection panel, the row grouping and report filter setters, and the formula builder.
''' </summary>
Partial Public Class WizardReportLayoutMetro
    Inherits UserControl

    Private ReadOnly gRndSpacer As New Random

#Region "Construction and fields"

    ''' <summary>The designer of a layout of the active workbook (a new one: nothing to load).</summary>
    Public Sub New(ByVal Home As WizardHomeMetro, ByVal LayoutName As String, ByVal NewLayout As Boolean)
        InitializeComponent()
        rootParent = Home
        gStrReportFilename = LayoutName
        gBlnNewReport = NewLayout
        borderData.DataContext = New cReportLayoutMetro
    End Sub

    ''' <summary>The layout engine: borderData's data context, which the designer's lists bind to.</summary>
    Public ReadOnly Property DataSource() As cReportLayoutMetro
        Get
            Return CType(borderData.DataContext, cReportLayoutMetro)
        End Get
    End Property

    Public Property PageField As String
        Get
            Return gStrPageField
        End Get
        Set(value As String)
            gStrPageField = value
        End Set
    End Property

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

    ''' <summary>Names over 20 characters keep their first 18 and gain "...".</summary>
    Private Function TrimLongGroupingName(ByVal Name As String) As String
        If Len(Name) > 20 Then Return Left(Name, 18) & "..."
        Return Name
    End Function

#End Region

#Region "Navigation"

    ''' <summary>The button reads "Back": to the screen the layouts are loaded from.</summary>
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        RaiseEvent ButtonClicked("LoadReport", "")
    End Sub

    Private Sub btnMainMenu_Click(sender As Object, e As RoutedEventArgs) Handles btnMainMenu.Click
        RaiseEvent ButtonClicked("MainMenu", "")
    End Sub

    ''' <summary>Saves the layout (no message on success) and, once it is saved, asks for it to be generated.</summary>
    Private Sub btnRunReport_Click(sender As Object, e As RoutedEventArgs) Handles btnRunReport.Click
        If DoSaveLayout(True) Then RaiseEvent ButtonClicked("RunReport", DataSource.GetReportDefinitionFilename())
    End Sub

#End Region

#Region "Messages and questions"

    ''' <summary>Shows the message over the designer; Tag names the part of the layout OK leads to ("" just closes it).</summary>
    Private Sub ShowMessage(ByVal Message As String, Optional ByVal Tag As String = "")
        mcMain.GoToMessageMode(Message)
        mcMain.IsHitTestVisible = True
        mcMain.Tag = Tag
        rectBlockerMessage.Visibility = Visibility.Visible
        ToggleButtonsEnabled(Nothing, False)
        mcMain.BeginAnimation(OpacityProperty, New DoubleAnimation(1, TimeSpan.FromSeconds(0.3)))
    End Sub

    Private Sub HideMessage()
        mcMain.BeginAnimation(OpacityProperty, New DoubleAnimation(0, TimeSpan.FromSeconds(0.2)))
        mcMain.IsHitTestVisible = False
        rectBlockerMessage.Visibility = Visibility.Collapsed
        ToggleButtonsEnabled(Nothing, True)
    End Sub

    ''' <summary>
    ''' OK on a message: it closes, and a message about a part of the layout shows that part (a missing row set is taken
    ''' off the layout, as the message says).
    ''' </summary>
    Private Sub mcMain_OkClick(ByVal Input As String) Handles mcMain.OkClick
        HideMessage()
        Dim strTag As String = CStr(mcMain.Tag)
        mcMain.Tag = ""
        If String.IsNullOrEmpty(strTag) Then Return

        tcLayout.SelectedIndex = 0
        Select Case strTag
            Case "OpenRowGrouping1"
                tcRowColumns.SelectedIndex = 3
                btnSelectR1_Click(btnSelectR1, New RoutedEventArgs)
            Case "RowSetMissing"
                tcRowColumns.SelectedIndex = 3
                RowGrouping1Clear(tbRowGroup1Desc)
            Case "LayoutOptions", "NoGroupByValuesSelected"
                tcRowColumns.SelectedIndex = 0
            Case "ColumnsZero"
                tcRowColumns.SelectedIndex = 2
            Case "RowsZero"
                tcRowColumns.SelectedIndex = 3
        End Select
    End Sub

    ''' <summary>Asks the question; AnsweredTag names what Yes does, to ObjectTag.</summary>
    Private Sub AskQuestion(ByVal Question As String, ByVal AnsweredTag As String, ByVal ObjectTag As Object)
        qcMain.AskQuestion(Question)
        qcMain.IsHitTestVisible = True
        qcMain.Tag = AnsweredTag
        border1.Tag = ObjectTag
        rectBlockerMessage.Visibility = Visibility.Visible
        ToggleButtonsEnabled(Nothing, False)
        qcMain.BeginAnimation(OpacityProperty, New DoubleAnimation(1, TimeSpan.FromSeconds(0.3)))
    End Sub

    Private Sub HideQuestion()
        qcMain.BeginAnimation(OpacityProperty, New DoubleAnimation(0, TimeSpan.FromSeconds(0.2)))
        qcMain.IsHitTestVisible = False
        rectBlockerMessage.Visibility = Visibility.Collapsed
        ToggleButtonsEnabled(Nothing, True)
    End Sub

    ''' <summary>Yes: what was asked is done (a calculation deleted, its tile first; the row set changed or cleared).</summary>
    Private Sub qcMain_YesClick() Handles qcMain.YesClick
        HideQuestion()
        Dim strTag As String = CStr(qcMain.Tag)
        Dim objTarget As Object = border1.Tag
        qcMain.Tag = ""
        border1.Tag = Nothing

        Select Case strTag
            Case "DeleteFormula", "DeleteRowFormula"
                Dim tb As ToggleButton = objTarget
                Dim blnRow As Boolean = strTag = "DeleteRowFormula"
                If tb.IsChecked Then
                    tb.IsChecked = False
                    ClickToggleButton(tb, If(blnRow, "RowGroupCustom", "CalcColumn"))
                End If
                If blnRow Then
                    DataSource.DeleteRowCalculation(tb.GetContentTwo)
                Else
                    DataSource.DeleteCalculation(tb.GetContentTwo)
                End If
            Case "RowGrouping1Set"
                RowGrouping1Set(objTarget)
            Case "RowGrouping1Clear"
                RowGrouping1Clear(objTarget)
        End Select
    End Sub

    ''' <summary>No: nothing is done.</summary>
    Private Sub qcMain_NoClick() Handles qcMain.NoClick
        HideQuestion()
        qcMain.Tag = ""
        border1.Tag = Nothing
    End Sub

#End Region

#Region "Tiles"

    Private Function AddRemoveMessage(ByVal Source As String) As String
        Return Source & vbCrLf & vbCrLf & GetResValue("RIGHTCLICK_TO_REMOVE_WIZARDREPORTLAYOUT", "Right Click to Remove")
    End Function

    ''' <summary>The tile colours: blue columns, green rows, the lighter shade for calculations (as the formula builder's).</summary>
    Private Function GetTileBrush(ByVal Tag As String) As Brush
        Select Case Tag
            Case "CalcColumn" : Return New SolidColorBrush(Color.FromRgb(112, 164, 241))
            Case "RowGroup" : Return New SolidColorBrush(Color.FromRgb(0, 157, 24))
            Case "RowGroupCustom" : Return New SolidColorBrush(Color.FromRgb(125, 192, 52))
            Case Else : Return New SolidColorBrush(Color.FromRgb(38, 118, 234))
        End Select
    End Function

    ''' <summary>
    ''' The list item's tile on the canvas Host (a dragPanelCanvas or dragPanelCanvasVert): its RawData is the item's name,
    ''' which the layout saves and which takes the tile off again.
    ''' </summary>
    Private Sub AddPanelNew(ByVal Host As Object, ByVal Tag As String, ByVal sender As Object)
        Dim tb As ToggleButton = sender
        Host.AddDragPanel("ddPanel" & Global.Evdavia.XLBI.SafeIDMaker.GetSafeID(tb.GetContentTwo), CStr(tb.Content), AddRemoveMessage(CStr(tb.ToolTip)),
                          Tag, GetTileBrush(Tag), Brushes.White, tb.GetContentTwo, gBlnLoadingLayout)
    End Sub

    ''' <summary>A spacer tile (named ddPanelSp___Spacer..., saved by its text).</summary>
    Private Sub AddSpacerPanelNew(ByVal Host As Object, ByVal Tag As String, ByVal Text As String)
        Host.AddDragPanel("ddPanelSp___Spacer" & gRndSpacer.Next, Text, AddRemoveMessage(Text), Tag, Brushes.LightGray, Brushes.Black, "", gBlnLoadingLayout)
    End Sub

    ''' <summary>A list toggle's click: checked puts the item's tile on the canvas, unchecked takes it off.</summary>
    Private Sub ToggleTile(ByVal Host As Object, ByVal Tag As String, ByVal sender As Object)
        ResetToggles()
        Dim tb As ToggleButton = sender
        If tb.IsChecked Then
            AddPanelNew(Host, Tag, tb)
        Else
            Host.RemovePanel(tb)
        End If
    End Sub

    Private Sub ToggleButton_Click(sender As Object, e As RoutedEventArgs)
        ToggleTile(ddcHost, "DataColumn", sender)
    End Sub

    Private Sub ToggleButtonTC_Click(sender As Object, e As RoutedEventArgs)
        ToggleTile(ddcHostLeft, "LeftColumn", sender)
    End Sub

    Private Sub CustomToggleButton_Click(sender As Object, e As RoutedEventArgs)
        ToggleTile(ddcHost, "CalcColumn", sender)
    End Sub

    Private Sub RowToggleButton_Click(sender As Object, e As RoutedEventArgs)
        ToggleTile(ddcvHostRows, "RowGroup", sender)
    End Sub

    Private Sub RowCustomToggleButton_Click(sender As Object, e As RoutedEventArgs)
        ToggleTile(ddcvHostRows, "RowGroupCustom", sender)
    End Sub

    ''' <summary>
    ''' The tile kind of the list the shown tab holds: text columns (tab 1), columns (tab 2) or rows (tab 3); their
    ''' calculations while the custom grouping or quarters panel is open.
    ''' </summary>
    Private Function GetTabTag() As String
        Dim blnCustom As Boolean = CStr(btnGroupingCustom.Tag) = "X" OrElse CStr(btnQuartersCustom.Tag) = "X"
        Select Case tcRowColumns.SelectedIndex
            Case 2 : Return If(blnCustom, "CalcColumn", "DataColumn")
            Case 3 : Return If(blnCustom, "RowGroupCustom", "RowGroup")
            Case Else : Return "LeftColumn"
        End Select
    End Function

    ''' <summary>Runs the click of a toggle whose IsChecked the caller set (setting it raises no Click); Tag "" for the shown tab.</summary>
    Private Sub ClickToggleButton(ByVal tbTemp As ToggleButton, Optional ByVal Tag As String = "")
        Select Case If(Tag = "", GetTabTag(), Tag)
            Case "LeftColumn" : ToggleButtonTC_Click(tbTemp, New RoutedEventArgs)
            Case "DataColumn" : ToggleButton_Click(tbTemp, New RoutedEventArgs)
            Case "CalcColumn" : CustomToggleButton_Click(tbTemp, New RoutedEventArgs)
            Case "RowGroup" : RowToggleButton_Click(tbTemp, New RoutedEventArgs)
            Case "RowGroupCustom" : RowCustomToggleButton_Click(tbTemp, New RoutedEventArgs)
        End Select
    End Sub

    ''' <summary>The list of a tile kind; Tag "" for the shown tab.</summary>
    Private Function GetListBox(Optional ByVal Tag As String = "") As ListBox
        Select Case If(Tag = "", GetTabTag(), Tag)
            Case "LeftColumn" : Return lstDataItemsText
            Case "CalcColumn" : Return lstCustomItems
            Case "RowGroup" : Return lstRowDataItems
            Case "RowGroupCustom" : Return lstRowCustomItems
            Case Else : Return lstDataItems
        End Select
    End Function

    ''' <summary>The canvas of a tile kind; Tag "" for the shown tab.</summary>
    Private Function GetDDPHost(Optional ByVal Tag As String = "") As UserControl
        Select Case If(Tag = "", GetTabTag(), Tag)
            Case "LeftColumn" : Return ddcHostLeft
            Case "RowGroup", "RowGroupCustom" : Return ddcvHostRows
            Case Else : Return ddcHost
        End Select
    End Function

    Private Function GetTag(ByVal Group As Boolean) As String
        Return If(Group, "RowGroup", "DataColumn")
    End Function

    ''' <summary>The canvas of a tile kind lays its tiles out again.</summary>
    Private Sub ResizePanel(Optional ByVal Tag As String = "")
        GetDDPHost(Tag).UpdateLayout()
    End Sub

    Private Sub RemoveSpacer(ByVal Name As String, ByVal Tag As String)
        Dim objHost As Object = GetDDPHost(Tag)
        objHost.RemovePanel(Name)
        ResizePanel(Tag)
    End Sub

    ''' <summary>The list toggles and tiles back to their standard size (as wide and high as they may grow).</summary>
    Private Sub ResetSizeChanges()
        Resources("ColumnTBWidth") = dblMaxItemWidth
        Resources("RowTBWidth") = dblMaxItemWidth
        Resources("ColumnTBHeight") = dblMaxItemHeight
        Resources("RowTBHeight") = dblMaxItemHeight
    End Sub

    ''' <summary>The grouping, quarters and row grouping toggles take clicks (True) or not, but for the one that asks (sender).</summary>
    Private Sub ToggleButtonsEnabled(ByVal sender As Object, ByVal Switch As Boolean)
        For Each btn As ToggleButton In {btnGrouping, btnGroupingCustom, btnQuarters, btnQuartersCustom, btnRowGrouping2, btnRowGrouping3}
            If btn IsNot sender Then btn.IsEnabled = Switch
        Next
    End Sub

#End Region

#Region "Selection panel"

    ''' <summary>The selection panel's list of a kind of choice (the data filter's is the field list).</summary>
    Private Function GetSelectList(ByVal selectionType As gridSelect_SelectionTypes) As ListBox
        Select Case selectionType
            Case gridSelect_SelectionTypes.RowSets : Return lstRowSetsSelect
            Case gridSelect_SelectionTypes.GroupByFields : Return lstHorizontalGroupByItemsSelect
            Case Else : Return lstDataItemsSelect
        End Select
    End Function

    ''' <summary>
    ''' Closes the selection panel: its list (all lists when cancelled) hidden and unticked; cancelled, the select button
    ''' that opened it offers Select again.
    ''' </summary>
    Private Sub CloseSelectionPanel(ByVal selectionType As gridSelect_SelectionTypes, Optional ByVal Cancel As Boolean = False)
        gridSelect.IsHitTestVisible = False
        rectBlocker.Visibility = Visibility.Collapsed
        borderHeading.Tag = ""
        btnClearAllRowsColumns.IsHitTestVisible = True
        btnAddSpacerRows.IsHitTestVisible = True
        canvasTopButtons.IsEnabled = True

        If Cancel AndAlso canvasTopButtons.Tag IsNot Nothing Then
            DirectCast(canvasTopButtons.Tag, Button).Content = GetResValue("SELECT_PROPERTYSETTER", "Select")
            DirectCast(canvasTopButtons.Tag, Button).Tag = Nothing
        End If

        Dim lists As ListBox() = If(Cancel, {lstDataItemsSelect, lstRowDataItemsSelect, lstRowSetsSelect, lstHorizontalGroupByItemsSelect}, {GetSelectList(selectionType)})
        For Each lst As ListBox In lists
            lst.Visibility = Visibility.Collapsed
            For Each item As Object In lst.Items
                Dim tb As ToggleButton = GetToggleButton(item, lst)
                If tb IsNot Nothing Then tb.IsChecked = False
            Next
        Next
        gridSelect.BeginAnimation(OpacityProperty, New DoubleAnimation(0, TimeSpan.FromMilliseconds(200)))
    End Sub

    ''' <summary>
    ''' The choice clicked in the selection panel (its name, else its text) goes to the field the panel was opened for: the
    ''' target in rectBlocker.Tag (a text box or block, or a setter) names the field in its Tag and shows the text.
    ''' </summary>
    Private Sub SetSelectedField(ByVal sender As Object, ByVal selectionType As gridSelect_SelectionTypes)
        Dim tb As ToggleButton = sender
        Dim strDisplay As String = CStr(tb.Content)
        Dim strName As String = tb.GetContentTwo
        If String.IsNullOrEmpty(strName) Then strName = strDisplay
        CloseSelectionPanel(selectionType)

        Dim objTarget As Object = rectBlocker.Tag
        Dim blnSetter As Boolean = TypeOf objTarget Is PropertySetter OrElse TypeOf objTarget Is PropertySetterRows
        If blnSetter Then
            objTarget.SetTextboxValue(strDisplay)
        Else
            objTarget.Text = TrimLongGroupingName(strDisplay)
            objTarget.ToolTip = strDisplay
        End If

        Select Case CStr(objTarget.Tag)
            Case "PageField"
                PageField = strName
                PageFieldDisplay = strDisplay
            Case "Filter"
                Filter = strName
            Case "Segments"
                SegmentField = strName
                SegmentFieldDisplay = strDisplay
            Case "RowGrouping1"
                RowGroupingField1 = strName
                RowGroupingField1Display = strDisplay
                DataSource.ReloadRowSet(strName, strDisplay)
                tbSetFirst.Visibility = Visibility.Collapsed
                tcRowColumns.SelectedIndex = 3
            Case "RowGrouping2"
                RowGroupingField2 = strName
                RowGroupingField2Display = strDisplay
            Case "RowGrouping3"
                RowGroupingField3 = strName
                RowGroupingField3Display = strDisplay
        End Select

        If blnSetter Then objTarget.CloseMe()
    End Sub

    Private Sub ToggleButtonSelect_Click(sender As Object, e As RoutedEventArgs)
        SetSelectedField(sender, gridSelect_SelectionTypes.OthersMaybeTheseAreColumns)
    End Sub

    Private Sub RowToggleButtonSelect_Click(sender As Object, e As RoutedEventArgs)
        SetSelectedField(sender, gridSelect_SelectionTypes.OthersMaybeTheseAreColumns)
    End Sub

    Private Sub ToggleButtonGroupBySelect_Click(sender As Object, e As RoutedEventArgs)
        SetSelectedField(sender, gridSelect_SelectionTypes.GroupByFields)
    End Sub

    Private Sub ToggleButtonRowSetSelect_Click(sender As Object, e As RoutedEventArgs)
        SetSelectedField(sender, gridSelect_SelectionTypes.RowSets)
    End Sub

    ''' <summary>
    ''' A select button: in Select mode it opens the selection panel for the field (its text shown in Target) and turns into
    ''' Clear; in Clear mode it shows "(none)" again, turns into Select and returns True for the caller to clear the field.
    ''' </summary>
    Private Function SelectOrClear(ByVal selectionType As gridSelect_SelectionTypes, ByVal Target As TextBlock, ByVal Field As String, ByVal SetButton As Button) As Boolean
        If SetButton.Tag Is Nothing Then
            Target.Tag = Field
            OpenSelectionPanel(selectionType, Target, SetButton)
            SetButton.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
            SetButton.Tag = "X"
            Return False
        End If
        Target.Text = GetResValue("NONE1_WIZARDREPORTLAYOUT", "(none)")
        Target.ToolTip = Target.Text
        SetButton.Content = GetResValue("SELECT_PROPERTYSETTER", "Select")
        SetButton.Tag = Nothing
        Return True
    End Function

    ''' <summary>The report filter (page field), picked from the field list.</summary>
    Private Sub btnSelectPageField_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectPageField.Click
        If SelectOrClear(gridSelect_SelectionTypes.OthersMaybeTheseAreColumns, tbPageFieldDesc, "PageField", btnSelectPageField) Then
            PageField = ""
            PageFieldDisplay = ""
        End If
    End Sub

    ''' <summary>The column grouping (segments), picked from the layout's group-by fields.</summary>
    Private Sub btnSelectColumnGroup_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectColumnGroup.Click
        If SelectOrClear(gridSelect_SelectionTypes.GroupByFields, tbGroupColumnsDesc, "Segments", btnSelectColumnGroup) Then
            SegmentField = ""
            SegmentFieldDisplay = ""
        End If
    End Sub

    Private Sub btnClearColumnGroup_Click(sender As Object, e As RoutedEventArgs)
        If btnSelectColumnGroup.Tag IsNot Nothing Then btnSelectColumnGroup_Click(btnSelectColumnGroup, e)
    End Sub

    Private Sub btnSelectR2_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectR2.Click
        If SelectOrClear(gridSelect_SelectionTypes.OthersMaybeTheseAreColumns, tbRowGroup2Desc, "RowGrouping2", btnSelectR2) Then
            RowGroupingField2 = ""
            RowGroupingField2Display = ""
        End If
    End Sub

    Private Sub btnSelectR3_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectR3.Click
        If SelectOrClear(gridSelect_SelectionTypes.OthersMaybeTheseAreColumns, tbRowGroup3Desc, "RowGrouping3", btnSelectR3) Then
            RowGroupingField3 = ""
            RowGroupingField3Display = ""
        End If
    End Sub

    ''' <summary>
    ''' The row set (row grouping 1), picked from the workbook's row sets. Changing it takes the placed rows off, so with
    ''' rows placed the user is asked first.
    ''' </summary>
    Private Sub btnSelectR1_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectR1.Click
        tbRowGroup1Desc.Tag = "RowGrouping1"
        If String.IsNullOrEmpty(RowGroupingField1) OrElse ddcvHostRows.Children.Count = 0 Then
            OpenSelectionPanel(gridSelect_SelectionTypes.RowSets, tbRowGroup1Desc, Nothing)
        Else
            AskQuestion(GetResValue("SURE_CLEAR_SELECTED_ROWS_WIZARDREPORTLAYOUT_BTNTESTPAGEFIELD_CLICK", "Are you sure?" & vbCrLf & "This will clear all selected Row items."), "RowGrouping1Set", tbRowGroup1Desc)
        End If
    End Sub

    Private Sub RowGrouping1Set(ByVal Target As Object)
        btnClearAllRowsColumns_Click(btnClearAllRowsColumns, New RoutedEventArgs)
        OpenSelectionPanel(gridSelect_SelectionTypes.RowSets, Target, Nothing)
    End Sub

    ''' <summary>The row set is taken off the layout, with the rows placed from it.</summary>
    Private Sub RowGrouping1Clear(ByVal Target As Object)
        btnClearAllRowsColumns_Click(btnClearAllRowsColumns, New RoutedEventArgs)
        Target.Text = GetResValue("NONE4_WIZARDREPORTLAYOUT", "(none)")
        RowGroupingField1 = ""
        RowGroupingField1Display = ""
        DataSource.ReloadRowSet("", "")
    End Sub

#End Region

#Region "Setters: report filter, row groupings 2 and 3"

    ''' <summary>Opens or closes the report filter's setter (the page field) in its border.</summary>
    Private Sub btnTestPageField_Click(sender As Object, e As RoutedEventArgs)
        If borderPageField.Child Is Nothing Then
            Dim setter As New PropertySetter
            setter.InitPropertySetter(GetResValue("ZENLALIN_REPORTLAYOUT_PAGEFIELD", "Report Filter"), PageFieldDisplay)
            setter.Tag = "PageField"
            AddHandler setter.CloseClick, Sub() btnTestPageField_Click(btnTestPageField, e)
            AddHandler setter.SetClick, Sub(s As Object) OpenSelectionPanel(gridSelect_SelectionTypes.OthersMaybeTheseAreColumns, s)
            AddHandler setter.ClearClick, Sub(s As PropertySetter)
                                              s.SetTextboxValue("")
                                              PageField = ""
                                              PageFieldDisplay = ""
                                          End Sub
            borderPageField.Child = setter
            borderPageField.BeginAnimation(HeightProperty, New DoubleAnimation(setter.Height, TimeSpan.FromSeconds(0.3)))
        Else
            If CStr(borderHeading.Tag) <> "" Then CloseSelectionPanel(gridSelect_SelectionTypes.OthersMaybeTheseAreColumns)
            borderPageField.Child = Nothing
            borderPageField.BeginAnimation(HeightProperty, New DoubleAnimation(0, TimeSpan.FromSeconds(0.3)))
        End If
    End Sub

    Private Sub btnRowGrouping2_Click(sender As Object, e As RoutedEventArgs) Handles btnRowGrouping2.Click
        ToggleRowGroupingSetter(borderRowGrouping2, btnRowGrouping2, "RowGrouping2", RowGroupingField2Display)
    End Sub

    Private Sub btnRowGrouping3_Click(sender As Object, e As RoutedEventArgs) Handles btnRowGrouping3.Click
        ToggleRowGroupingSetter(borderRowGrouping3, btnRowGrouping3, "RowGrouping3", RowGroupingField3Display)
    End Sub

    ''' <summary>Opens or closes the setter of row grouping 2 or 3 (Field) in its border; Set picks the field, Clear clears it.</summary>
    Private Sub ToggleRowGroupingSetter(ByVal Host As Border, ByVal Button As ToggleButton, ByVal Field As String, ByVal Value As String)
        If Host.Child Is Nothing Then
            Dim setter As New PropertySetterRows
            setter.InitPropertySetter(GetResValue("THEN_GROUP_BY1_WIZARDREPORTLAYOUT", "And then group by..."), Value)
            setter.Tag = Field
            AddHandler setter.CloseClick, Sub() ToggleRowGroupingSetter(Host, Button, Field, Value)
            AddHandler setter.SetClick, Sub(s As Object) OpenSelectionPanel(gridSelect_SelectionTypes.OthersMaybeTheseAreColumns, s)
            AddHandler setter.ClearClick, Sub(s As PropertySetterRows)
                                              s.SetTextboxValue("")
                                              If Field = "RowGrouping2" Then RowGroupingField2 = "" : RowGroupingField2Display = ""
                                              If Field = "RowGrouping3" Then RowGroupingField3 = "" : RowGroupingField3Display = ""
                                          End Sub
            Host.Child = setter
            Host.BeginAnimation(WidthProperty, New DoubleAnimation(setter.Width, TimeSpan.FromSeconds(0.3)))
            Button.IsChecked = True
        Else
            If CStr(borderHeading.Tag) <> "" Then CloseSelectionPanel(gridSelect_SelectionTypes.OthersMaybeTheseAreColumns)
            Host.Child = Nothing
            Host.BeginAnimation(WidthProperty, New DoubleAnimation(0, TimeSpan.FromSeconds(0.3)))
            Button.IsChecked = False
        End If
    End Sub

#End Region

#Region "Formula builder"

    Private Function GetMenuToggle(ByVal sender As Object) As ToggleButton
        Return CType(CType(CType(sender, MenuItem).Parent, ContextMenu).PlacementTarget, ToggleButton)
    End Function

    ''' <summary>
    ''' The formula builder over the designer, for a new calculation (Item Nothing) or the calculation Item of the columns
    ''' or (RowBuilder) of the row set's rows.
    ''' </summary>
    Private Sub OpenFormulaBuilder(ByVal RowBuilder As Boolean, ByVal Item As cReportLayoutItemDataMetro)
        If Item Is Nothing Then Item = New cReportLayoutItemDataMetro("", "", "CalcItem", "", False, False, False)
        Dim builder As New WizardFormulaBuilderMetro(rootParent)
        If RowBuilder Then
            builder.InitBuilder(Item.Name, Item.DisplayName, Item.Calculation, DataSource.GetRowCalcParts(Item.Calculation), DataSource.DataRows, DataSource.CustomRows,
                                builder.Resources("ColumnTBWidth"), builder.Resources("ColumnTBHeight"), True, Item.Percentage, False)
            AddHandler builder.SaveClick, AddressOf RowFormulaBuilderSaveClick
        Else
            builder.InitBuilder(Item.Name, Item.DisplayName, Item.Calculation, DataSource.GetCalcParts(Item.Calculation), DataSource.DataColumns, DataSource.CustomColumns,
                                builder.Resources("ColumnTBWidth"), builder.Resources("ColumnTBHeight"), False, Item.Percentage, Item.Variance)
            AddHandler builder.SaveClick, AddressOf FormulaBuilderSaveClick
        End If
        AddHandler builder.CloseClick, AddressOf CloseFormulaBuilder

        borderFormulaBuilder.Child = builder
        canvasFormulaBuilder.IsHitTestVisible = True
        canvasFormulaBuilder.Opacity = 1
        canvasTopButtons.IsHitTestVisible = False
    End Sub

    Private Sub CloseFormulaBuilder()
        borderFormulaBuilder.Child = Nothing
        canvasFormulaBuilder.IsHitTestVisible = False
        canvasFormulaBuilder.Opacity = 0
        canvasTopButtons.IsHitTestVisible = True
    End Sub

    ''' <summary>A column calculation that parses is saved and the builder closes; one that does not stays open with a message.</summary>
    Private Sub FormulaBuilderSaveClick(ByVal Formula As String, ByVal Id As String, ByVal Name As String, ByVal NewFormula As Boolean, ByVal Percentage As Boolean, ByVal Variance As Boolean)
        Dim strErrors As String = ""
        If DataSource.ParseCalculation(Formula, strErrors) Then
            CloseFormulaBuilder()
            DataSource.SaveCalculation(Formula, Id, Name, NewFormula, Percentage, Variance)
        Else
            ShowMessage(GetResValue("REPORTDESIGNER_NEWFORMULA_INVALID_FORMULA_ENTERED", "The formula appears to be invalid. Please check your formula."), "")
        End If
    End Sub

    Private Sub RowFormulaBuilderSaveClick(ByVal Formula As String, ByVal Id As String, ByVal Name As String, ByVal NewFormula As Boolean, ByVal Percentage As Boolean, ByVal Variance As Boolean)
        Dim strErrors As String = ""
        If DataSource.ParseRowCalculation(Formula, strErrors) Then
            CloseFormulaBuilder()
            DataSource.SaveRowCalculation(Formula, Id, Name, NewFormula, Percentage)
        Else
            ShowMessage(GetResValue("REPORTDESIGNER_NEWFORMULA_INVALID_FORMULA_ENTERED", "The formula appears to be invalid. Please check your formula."), "")
        End If
    End Sub

    Private Sub tbThis_ContextMenu_NewFormula_Click(sender As Object, e As EventArgs)
        OpenFormulaBuilder(False, Nothing)
    End Sub

    Private Sub tbThis_ContextMenu_EditFormula_Click(sender As Object, e As EventArgs)
        OpenFormulaBuilder(False, GetMenuToggle(sender).DataContext)
    End Sub

    Private Sub tbThis_ContextMenu_Delete_Click(sender As Object, e As EventArgs)
        AskQuestion(GetResValue("ZENLALIN_WIZARDREPORTLAYOUT_DELETE_FORMULA", "Delete this Formula?"), "DeleteFormula", GetMenuToggle(sender))
    End Sub

    ''' <summary>Row calculations belong to the row set, so there is none to make before a row set is chosen.</summary>
    Private Sub tbThisRow_ContextMenu_NewFormula_Click(sender As Object, e As EventArgs)
        If String.IsNullOrEmpty(RowGroupingField1) Then Return
        OpenFormulaBuilder(True, Nothing)
    End Sub

    Private Sub tbThisRow_ContextMenu_EditFormula_Click(sender As Object, e As EventArgs)
        OpenFormulaBuilder(True, GetMenuToggle(sender).DataContext)
    End Sub

    Private Sub tbThisRow_ContextMenu_Delete_Click(sender As Object, e As EventArgs)
        AskQuestion(GetResValue("ZENLALIN_WIZARDREPORTLAYOUT_DELETE_FORMULA", "Delete this Formula?"), "DeleteRowFormula", GetMenuToggle(sender))
    End Sub

#End Region

End Class
