' Handles the report layout wizard's filter and selection UI: the data filter and reporting tree
' pickers, an animated filter border that hosts a PropertySetter, an add and delete list of filter
' values, a text search over the row and column item lists, and handlers that uncheck item toggle
' buttons when panels are removed. Control Tag values act as open or closed flags ("X" or "" or
' Nothing), and the open, close and animation methods read and set them. A search attaches or
' removes a ListBox filter on the lists of the current tcRowColumns tab. It then queues
' LoadMeasureColumnsFilterDispatcher at Background priority, which relays out the lists and
' re-checks the toggle buttons that match panels already placed on the hosts.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Partial Public Class WizardReportLayoutMetro
    Inherits UserControl


#Region "Fields"

#End Region

#Region "Event Handlers: Data Filter"
    ''' <summary>
    ''' btnSelectDataFilter.Tag is a two-state flag. Nothing means no filter is chosen, so the click
    ''' opens the DataFilter selection panel and relabels the button Clear. "X" means a filter is
    ''' set, so the click resets the description and Filter and relabels the button Select.
    ''' </summary>
    Private Sub btnSelectDataFilter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSelectDataFilter.Click

        If btnSelectDataFilter.Tag = Nothing Then

            '[019]
            tbDataFilterDesc.Tag = "Filter"
            ' The description block is tagged "Filter" before the panel opens, so the panel
            ' receives a target that is already tagged along with the button.
            OpenSelectionPanel(gridSelect_SelectionTypes.DataFilter, tbDataFilterDesc, btnSelectDataFilter)

            btnSelectDataFilter.Content = modResource.GetResValue("CLEAR_PROPERTYSETTER", "Clear")
            btnSelectDataFilter.Tag = "X"

        Else

            ' Only the Filter string and the description are cleared here; DataSource.FilterValues
            ' is left as it is.
            tbDataFilterDesc.Text = modResource.GetResValue("NONE1_WIZARDREPORTLAYOUT", "(none)")
            Filter = ""

            btnSelectDataFilter.Content = modResource.GetResValue("SELECT_PROPERTYSETTER", "Select")
            btnSelectDataFilter.Tag = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Setting btnFilter.Tag to "X" makes the next btnFilter_Click close the panel. The other
    ''' buttons are disabled before the border grows, and the grow step builds the PropertySetter.
    ''' </summary>
    Private Sub OpenBorderFilter()

        'Opens the Filter Panel

        btnFilter.Tag = "X"
        ToggleButtonsEnabled(btnFilter, False)
        AnimateBorderFilter(True)

    End Sub

    ''' <summary>
    ''' When borderHeading.Tag is non-empty, the selection panel is closed first (with False) so it
    ''' does not stay open over a collapsing border. The buttons are then re-enabled, and Tag is
    ''' reset to "", the value btnFilter_Click treats as closed.
    ''' </summary>
    Private Sub CloseBorderFilter()

        'Closes the Filter Panel

        If borderHeading.Tag <> "" Then
            CloseSelectionPanel(gridSelect_SelectionTypes.OthersMaybeTheseAreColumns, False)
        End If
        AnimateBorderFilter(False)
        ToggleButtonsEnabled(btnFilter, True)
        btnFilter.Tag = ""

    End Sub

    ''' <summary>
    ''' The button's Tag tracks whether the values border is shown: Nothing opens it and sets "X",
    ''' and anything else closes it and sets Nothing.
    ''' </summary>
    Private Sub btnDataFilterValuesToggle_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDataFilterValuesToggle.Click
        'Open/Hide Values Border

        If btnDataFilterValuesToggle.Tag = Nothing Then
            OpenBorderFilterValues()
            btnDataFilterValuesToggle.Tag = "X"
        Else
            CloseBorderFilterValues()
            btnDataFilterValuesToggle.Tag = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The list is reloaded from DataSource.FilterValues on every open, so it mirrors the
    ''' collection even after FilterValuesChanged has replaced it.
    ''' </summary>
    Private Sub OpenBorderFilterValues()

        'Open border
        LoadFilterValues(DataSource.FilterValues)
        AnimateBorderFilterValues(True)

    End Sub

    Private Sub CloseBorderFilterValues()

        'Close border
        AnimateBorderFilterValues(False)

    End Sub

    ''' <summary>
    ''' Grows borderFilter to a fixed 86 or shrinks it to 0 over 0.3 s and records the state in
    ''' borderFilter.Tag. There is no Completed handler here, so the border's child survives the
    ''' close, unlike in AnimateBorderFilter.
    ''' </summary>
    Private Sub AnimateBorderFilterValues(ByVal Open As Boolean)

        'This sub animates the filter border
        Dim vaniAnimation As System.Windows.Media.Animation.DoubleAnimation
        Dim vdblDuration As Double = 0.3

        If Open = True Then
            vaniAnimation = New System.Windows.Media.Animation.DoubleAnimation(86, TimeSpan.FromSeconds(vdblDuration))
            borderFilter.Tag = "X"
        Else
            vaniAnimation = New System.Windows.Media.Animation.DoubleAnimation(0, TimeSpan.FromSeconds(vdblDuration))
            borderFilter.Tag = Nothing
        End If
        ' BeginAnimation replaces any running Height animation and starts from the current
        ' animated value, so a quick reopen reverses smoothly instead of jumping.
        borderFilter.BeginAnimation(HeightProperty, vaniAnimation)

    End Sub

    ''' <summary>
    ''' Plays the IntroValueAsker storyboard and moves focus into txtNewValue so typing can start at
    ''' once. Enter or OK then goes through ValueEntered.
    ''' </summary>
    Private Sub btnAddValue_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddValue.Click
        'Intro Asker

        Dim SB As System.Windows.Media.Animation.Storyboard = Me.Resources("IntroValueAsker")
        SB.Begin(Me)

        txtNewValue.Focus()

    End Sub

    ''' <summary>
    ''' Clearing first keeps repeated opens from piling up duplicates, and copying in collection
    ''' order keeps list indices equal to collection indices.
    ''' </summary>
    Private Sub LoadFilterValues(ByVal FilterValues As System.Collections.ObjectModel.Collection(Of String))

        'Empty ListBox
        lstValues.Items.Clear()
        For Each vstrValue As String In FilterValues
            lstValues.Items.Add(vstrValue)
        Next

    End Sub

    ''' <summary>
    ''' Always plays the outro and empties the text box. Only non-empty text is added, and it goes
    ''' to both DataSource.FilterValues and lstValues at the end, so both stay index-aligned for
    ''' btnDeleteValue_Click.
    ''' </summary>
    Private Sub ValueEntered()

        'Asker Exit Animation
        Dim SB As System.Windows.Media.Animation.Storyboard = Me.Resources("OutroValueAsker")
        SB.Begin(Me)

        'New Value
        Dim vstrValue As String = txtNewValue.Text
        If vstrValue.Length > 0 Then
            ' Only a one-character value is upper-cased: "a" becomes "A", but "ab" is stored
            ' unchanged.
            If vstrValue.Length = 1 Then
                vstrValue = UCase(vstrValue)
            End If
            DataSource.FilterValues.Add(vstrValue)
            lstValues.Items.Add(vstrValue)
        End If

        txtNewValue.Text = ""

    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        'Confirm button was clicked
        ValueEntered()
    End Sub

    ''' <summary>
    ''' PreviewKeyDown tunnels, so Enter is seen before the TextBox handles it. The event is not
    ''' marked handled.
    ''' </summary>
    Private Sub txtNewValue_PreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtNewValue.PreviewKeyDown
        'Enter was pressed.
        If e.Key = Key.Enter Then ValueEntered()
    End Sub

    ''' <summary>
    ''' Relies on lstValues and FilterValues sharing indices. The collection is removed from first
    ''' because removing the ListBox item changes SelectedIndex, which the second call still needs.
    ''' </summary>
    Private Sub btnDeleteValue_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDeleteValue.Click
        'Removes the selected value from the list / FilterValues Collection

        If Not lstValues.SelectedIndex = -1 Then
            DataSource.FilterValues.RemoveAt(lstValues.SelectedIndex)
            lstValues.Items.RemoveAt(lstValues.SelectedIndex)
        End If

    End Sub


    ''' <summary>
    ''' On open, a fresh PropertySetter is built and installed, and the border animates to that
    ''' control's Height. On close, it animates to 0. The Completed handler removes the child once a
    ''' close has finished.
    ''' </summary>
    Private Sub AnimateBorderFilter(ByVal Open As Boolean)

        'This sub animates the filter border
        Dim vaniAnimation As System.Windows.Media.Animation.DoubleAnimation
        Dim vdblDuration As Double = 0.3


        If Open = True Then
            Dim vpnlFilter As PropertySetter = CreateFilterControl()
            vaniAnimation = New System.Windows.Media.Animation.DoubleAnimation(vpnlFilter.Height, TimeSpan.FromSeconds(vdblDuration))
            borderFilter.Tag = "X"
        Else
            vaniAnimation = New System.Windows.Media.Animation.DoubleAnimation(0, TimeSpan.FromSeconds(vdblDuration))
            borderFilter.Tag = Nothing
        End If

        ' A new animation object is created on each call, so exactly one Completed handler is
        ' attached to each animation.
        AddHandler vaniAnimation.Completed, AddressOf BorderFilterAnimated
        borderFilter.BeginAnimation(HeightProperty, vaniAnimation)

    End Sub

    ''' <summary>
    ''' Checks the border's current Tag rather than which animation finished, so the child is
    ''' removed only when the border is still marked closed. A reopen that sets Tag to "X" keeps the
    ''' new child.
    ''' </summary>
    Private Sub BorderFilterAnimated(ByVal sender As Object, ByVal e As EventArgs)

        If IsNothing(borderFilter.Tag) Then
            'Slide in
            borderFilter.Child = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Seeds the setter with the localized title, the current Filter string and
    ''' DataSource.FilterValues, and wires its close, set, clear and values events to the handlers
    ''' below. It becomes borderFilter's child, replacing whatever was there.
    ''' </summary>
    Private Function CreateFilterControl() As PropertySetter

        'This sub creates the property setter control
        Dim vpnlFilter As New PropertySetter()

        vpnlFilter.InitPropertySetter(modResource.GetResValue("ZENLALIN_REPORTLAYOUT_DATAFILTER", "Data Filter"), Filter, True, DataSource.FilterValues)

        vpnlFilter.Tag = "Filter"

        AddHandler vpnlFilter.CloseClick, AddressOf FilterCloseClick
        AddHandler vpnlFilter.SetClick, AddressOf FilterSetClick
        AddHandler vpnlFilter.ClearClick, AddressOf FilterClearClick
        AddHandler vpnlFilter.ValuesChanged, AddressOf FilterValuesChanged

        borderFilter.Child = vpnlFilter
        ' An identity scale resets any transform left on the border, so the new child renders at
        ' full size.
        borderFilter.RenderTransform = New System.Windows.Media.ScaleTransform(1, 1)

        Return vpnlFilter

    End Function

    ''' <summary>
    ''' Replaces the DataSource collection reference rather than copying items, so later
    ''' LoadFilterValues calls read the setter's collection.
    ''' </summary>
    Private Sub FilterValuesChanged(ByVal NewValues As System.Collections.ObjectModel.Collection(Of String))
        DataSource.FilterValues = NewValues
    End Sub

    Private Sub FilterCloseClick()
        CloseBorderFilter()
    End Sub

    ''' <summary>
    ''' Shrinks the border to 60 first, then opens the DataFilter selection panel with the setter as
    ''' target and no button, so no button label is switched here.
    ''' </summary>
    Private Sub FilterSetClick(ByVal sender As Object)
        AnimateSetterHeight(True)
        OpenSelectionPanel(gridSelect_SelectionTypes.DataFilter, sender, Nothing)
    End Sub

    ''' <summary>
    ''' Targets 60 when Shorter is True and 150 otherwise, both over 0.4 s. In this class it is only
    ''' called with True.
    ''' </summary>
    Private Sub AnimateSetterHeight(ByVal Shorter As Boolean)

        'This sub animates the setter height back to it's original state.
        Dim vaniAnimation As System.Windows.Media.Animation.DoubleAnimation
        Dim vduraAnimationTime As Duration

        If Shorter = True Then
            vduraAnimationTime = New Duration(TimeSpan.FromSeconds(0.4))
            vaniAnimation = New System.Windows.Media.Animation.DoubleAnimation(60, vduraAnimationTime)

        Else
            vduraAnimationTime = New Duration(TimeSpan.FromSeconds(0.4))
            vaniAnimation = New System.Windows.Media.Animation.DoubleAnimation(150, vduraAnimationTime)

        End If
        borderFilter.BeginAnimation(HeightProperty, vaniAnimation)

    End Sub

    ''' <summary>
    ''' Clears both the setter's text box and the Filter string; the filter values collection is
    ''' kept.
    ''' </summary>
    Private Sub FilterClearClick(ByVal sender As PropertySetter)

        sender.SetTextboxValue("")
        Filter = ""

    End Sub


#End Region

#Region "Event Handlers: Filter Button"
    ''' <summary>
    ''' Under VB string comparison, a Tag of Nothing equals "", so an untouched button counts as
    ''' closed and the first click opens the panel.
    ''' </summary>
    Private Sub btnFilter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        'Opens or Closes the Filters area

        If btnFilter.Tag = "" Then
            OpenBorderFilter()
        Else
            CloseBorderFilter()
        End If

    End Sub
#End Region

#Region "Event Handlers: Close Selection"

    ''' <summary>
    ''' Recolours both side rectangles from their current colour to the area's colour over 0.3 s.
    ''' rectColorLeft.Tag = "X" blocks a second colour animation until storyBoard_Complete clears
    ''' it. The focus storyboards and gStrCurrentArea are updated on every call, even when the
    ''' colour step is skipped.
    ''' </summary>
    Private Sub HighlightArea(ByVal Name As String)

        If Not rectColorLeft Is Nothing And Not rectColorRight Is Nothing Then

            If rectColorLeft.Tag <> "X" Then

                rectColorLeft.Tag = "X"

                Dim OldBrush As System.Windows.Media.SolidColorBrush
                Dim NewBrush As System.Windows.Media.SolidColorBrush

                Dim vstrBrush As String


                OldBrush = rectColorLeft.Fill
                NewBrush = New System.Windows.Media.SolidColorBrush()

                ' Both rectangles share one new brush, so a single animation recolours them
                ' together.
                rectColorLeft.Fill = NewBrush
                rectColorRight.Fill = NewBrush

                vstrBrush = "BrushNewColor"
                ' UnregisterName throws when the name is not yet registered, as on the first call,
                ' and that is ignored. Registering an existing name would throw, so the name is
                ' freed first and then bound to the newest brush.
                Try
                    UnregisterName(vstrBrush)
                Catch ex As Exception
                End Try
                RegisterName(vstrBrush, NewBrush)

                Dim NewColorAnimation As System.Windows.Media.Animation.ColorAnimation
                NewColorAnimation = New System.Windows.Media.Animation.ColorAnimation()
                NewColorAnimation.Duration = TimeSpan.FromSeconds(0.3)
                NewColorAnimation.AutoReverse = False
                NewColorAnimation.From = OldBrush.Color

                ' For example, "Columns" and "TextColumns" go to the same blue (38,118,234) and
                ' "Rows" goes to green (0,157,24). Any other name, including "NONE", fades to
                ' black.
                Select Case Name
                    Case "Columns"
                        NewColorAnimation.To = Color.FromRgb(38, 118, 234)
                    Case "Rows"
                        NewColorAnimation.To = Color.FromRgb(0, 157, 24)
                    Case "TextColumns"
                        NewColorAnimation.To = Color.FromRgb(38, 118, 234)
                    Case Else
                        'Black
                        NewColorAnimation.To = Colors.Black
                End Select

                Dim Board As System.Windows.Media.Animation.Storyboard = New System.Windows.Media.Animation.Storyboard()
                Board.Children.Add(NewColorAnimation)

                ' The animation targets the brush by its registered name, which Board.Begin(Me)
                ' resolves in this control's namescope.
                Storyboard.SetTargetName(NewColorAnimation, vstrBrush)
                Storyboard.SetTargetProperty(NewColorAnimation, New PropertyPath(System.Windows.Media.SolidColorBrush.ColorProperty))

                AddHandler Board.Completed, AddressOf storyBoard_Complete
                Board.Begin(Me)

            End If

        End If

        'Toggle
        If Not gStrCurrentArea = "NONE" Then ToggleFocusIndication(gStrCurrentArea, False)
        'Reactivate the newly enabled control
        If Not Name = "NONE" Then ToggleFocusIndication(Name, True)
        'Set focused control
        gStrCurrentArea = Name

    End Sub

    ''' <summary>
    ''' Releasing the guard lets the next HighlightArea call start a colour animation.
    ''' </summary>
    Private Sub storyBoard_Complete(ByVal sender As Object, ByVal e As EventArgs)
        rectColorLeft.Tag = Nothing
    End Sub

    ''' <summary>
    ''' Builds the resource key from the area name, for example Name "Rows" with Highlight False
    ''' gives "HighlightRowsReverse". Every area name passed in therefore needs both a forward and a
    ''' Reverse storyboard in Resources.
    ''' </summary>
    Private Sub ToggleFocusIndication(ByVal Name As String, ByVal Highlight As Boolean)

        Dim vstrSBKey As String = "Highlight" + Name
        If Highlight = False Then vstrSBKey = vstrSBKey + "Reverse"

        Dim vSB As System.Windows.Media.Animation.Storyboard
        vSB = CType(Me.Resources(vstrSBKey), System.Windows.Media.Animation.Storyboard)
        vSB.Begin(Me)

    End Sub

    Private Sub btnCloseSelection_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Passes True here, while CloseBorderFilter passes False for the same panel type.
        CloseSelectionPanel(gridSelect_SelectionTypes.OthersMaybeTheseAreColumns, True)
    End Sub

#End Region

#Region "Event Handlers: Filter Content"
    ''' <summary>
    ''' Enter runs exactly the same path as clicking the OK search button.
    ''' </summary>
    Private Sub txtFilter_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtFilter.KeyDown
        'Search on Enter
        If e.Key = Key.Enter Then
            btnOkSearch_Click(Me, New RoutedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Shows a wait cursor around the filter. spGroupItems.Tag is set to "NOEVENT" before the first
    ''' radio button is checked, so code reading that Tag during the change can tell it came from
    ''' here.
    ''' </summary>
    Private Sub btnOkSearch_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOkSearch.Click
        Cursor = Cursors.Wait
        If spGroupItems.Children.Count > 0 Then
            If TypeOf spGroupItems.Children(0) Is RadioButton Then
                spGroupItems.Tag = "NOEVENT"
                CType(spGroupItems.Children(0), RadioButton).IsChecked = True
            End If
        End If
        ExecuteFilter()
        Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Same as the OK search, except the text is emptied first so ExecuteFilter takes its remove
    ''' branch.
    ''' </summary>
    Private Sub btnCancelSearch_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancelSearch.Click
        Cursor = Cursors.Wait
        If spGroupItems.Children.Count > 0 Then
            If TypeOf spGroupItems.Children(0) Is RadioButton Then
                spGroupItems.Tag = "NOEVENT"
                CType(spGroupItems.Children(0), RadioButton).IsChecked = True
            End If
        End If
        txtFilter.Text = ""
        ExecuteFilter()
        Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' tcRowColumns.SelectedIndex chooses the lists: 1 is the text column list, 2 is the data and
    ''' calc lists, and any other index is the row lists. Non-empty text attaches FilterItems; empty
    ''' text removes the filters. A refresh is queued in both cases.
    ''' </summary>
    Private Sub ExecuteFilter()
        Dim blnRefreshNeeded As Boolean = False

        If txtFilter.Text.Length > 0 Then
            'Yes
            If tcRowColumns.SelectedIndex = 1 Then
                'Text Columns
                AttachFilter(lstDataItemsText)
                ' txtFilter.Tag records the filtered tab with the same 1/2/3 numbering that
                ' RemoveCurrentFilter takes as Index.
                txtFilter.Tag = 1
            ElseIf tcRowColumns.SelectedIndex = 2 Then
                'Data + Calc Columns
                AttachFilter(lstDataItems)
                AttachFilter(lstCustomItems)
                txtFilter.Tag = 2
            Else
                'Rows
                AttachFilter(lstRowDataItems)
                AttachFilter(lstRowCustomItems)
                txtFilter.Tag = 3
            End If
            blnRefreshNeeded = True
        Else
            'No filter needed, remove.
            If tcRowColumns.SelectedIndex = 1 Then
                'Text Columns
                RemoveFilter(lstDataItemsText)
            ElseIf tcRowColumns.SelectedIndex = 2 Then
                'Data + Calc Columns
                RemoveFilter(lstDataItems)
                RemoveFilter(lstCustomItems)
            Else
                'Rows
                RemoveFilter(lstRowDataItems)
                RemoveFilter(lstRowCustomItems)
            End If
            blnRefreshNeeded = True
        End If

        If blnRefreshNeeded Then
            ' Background priority defers the reload until pending higher-priority dispatcher work
            ' has run, so the filtered lists can lay out first.
            Dim vdlgFilterRefresh As New TheDelegate(AddressOf LoadMeasureColumnsFilterDispatcher)
            ddcHost.Dispatcher.BeginInvoke(vdlgFilterRefresh, System.Windows.Threading.DispatcherPriority.Background, New Object() {})
        End If
    End Sub
    ''' <summary>
    ''' Empties the search text and drops the filters of the given tab, skipping any list that is
    ''' Nothing, then queues the same refresh. The refresh picks its lists from
    ''' tcRowColumns.SelectedIndex, not from Index.
    ''' </summary>
    Private Sub RemoveCurrentFilter(ByVal Index As Integer)

        If Not txtFilter Is Nothing Then
            txtFilter.Text = ""
        End If

        If Index = 1 Then
            'Text Columns
            If Not lstDataItemsText Is Nothing Then RemoveFilter(lstDataItemsText)
        ElseIf Index = 2 Then
            'Data + Calc Columns
            If Not lstDataItems Is Nothing Then RemoveFilter(lstDataItems)
            If Not lstCustomItems Is Nothing Then RemoveFilter(lstCustomItems)
        Else
            'Rows
            If Not lstRowDataItems Is Nothing Then RemoveFilter(lstRowDataItems)
            If Not lstRowCustomItems Is Nothing Then RemoveFilter(lstRowCustomItems)
        End If

        Dim vdlgFilterRefresh As New TheDelegate(AddressOf LoadMeasureColumnsFilterDispatcher)
        ddcHost.Dispatcher.BeginInvoke(vdlgFilterRefresh, System.Windows.Threading.DispatcherPriority.Background, New Object() {})

    End Sub

    Private Sub AttachFilter(ByVal List As ListBox)

        ' Assigning the predicate makes the items view re-evaluate every item. Because FilterItems
        ' reads txtFilter.Text at call time, reassigning it is what applies new search text.
        List.Items.Filter = AddressOf FilterItems

    End Sub
    Private Sub RemoveFilter(ByVal List As ListBox)
        ' Only assigns when a filter exists, so an unfiltered list is not refreshed for nothing.
        If Not List.Items.Filter Is Nothing Then
            List.Items.Filter = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A case-insensitive substring test on DisplayName: with text "sal", "Sales" is kept and
    ''' "Cost" is hidden. With empty text every item is shown, and with non-empty text any item of
    ''' another type is hidden.
    ''' </summary>
    Private Function FilterItems(ByVal param As Object) As Boolean

        Dim vstrFilter As String = txtFilter.Text
        Dim oItemData As Evdavia.Engines.cReportLayoutItemDataMetro = TryCast(param, Evdavia.Engines.cReportLayoutItemDataMetro)
        Dim blnReturn As Boolean = False

        If String.IsNullOrEmpty(vstrFilter) Then	'Return everything
            blnReturn = True
        ElseIf oItemData IsNot Nothing Then
            If oItemData.DisplayName.ToLower().Contains(vstrFilter.ToLower()) Then blnReturn = True
        End If

        Return blnReturn

    End Function

    ''' <summary>
    ''' gBlnRemovingFilter stays True while the lists are rebuilt. Finally resets it even on
    ''' failure, and errors go to AppErrorHandler instead of escaping the dispatcher callback.
    ''' </summary>
    Private Sub LoadMeasureColumnsFilterDispatcher()

        Try

            gBlnRemovingFilter = True
            LoadMeasureColumnsFilter()
            gBlnRemovingFilter = False

        Catch ex As Exception
            modCommon.AppErrorHandler(ex.Message)
        Finally
            gBlnRemovingFilter = False
        End Try

    End Sub

    ''' <summary>
    ''' Forces the current tab's lists to lay out, then walks the matching host's panels and
    ''' re-checks each toggle button whose caption matches a placed panel.
    ''' </summary>
    Private Sub LoadMeasureColumnsFilter()

        'Measure Column Settings
        Dim vintCurrentTab As Integer

        If tcRowColumns.SelectedIndex = 1 Then
            '01: Text Columns (1x Listbox)
            lstDataItemsText.UpdateLayout()
        ElseIf tcRowColumns.SelectedIndex = 2 Then
            '02: Data + Calc Columns (2x Listbox)
            'Redraw current tab
            vintCurrentTab = tcColumns.SelectedIndex
            'View other tab to make the listbox update
            tcColumns.SelectedIndex = 1
            ' Selecting tab 1 and then tab 0, with a layout pass after each, makes both inner
            ' tabs' lists lay out before the user's tab is restored.
            tcColumns.UpdateLayout()
            tcColumns.SelectedIndex = 0
            tcColumns.UpdateLayout()
            tcColumns.SelectedIndex = vintCurrentTab
            'Update
            lstDataItems.UpdateLayout()
            lstCustomItems.UpdateLayout()
        Else
            '03: Rows (2x Listbox)
            'Redraw current tab
            vintCurrentTab = tcRows.SelectedIndex
            'View other tab to make the listbox update
            tcRows.SelectedIndex = 1
            tcRows.UpdateLayout()
            tcRows.SelectedIndex = 0
            tcRows.UpdateLayout()
            tcRows.SelectedIndex = vintCurrentTab
            'Update
            lstRowDataItems.UpdateLayout()
            lstRowCustomItems.UpdateLayout()
        End If

        ' - Restore button appearance -
        'Loop throught he panels

        '01: Text Columns (1x Listbox)
        '02: Data + Calc Columns (2x Listbox)
        '03: Rows (2x Listbox)

        If tcRowColumns.SelectedIndex = 1 Then

            'Loop through panels
            For Each vpnlPanel As dragPanel In ddcHostLeft.Children

                ' Spacer panels carry no item, so they are skipped.
                If vpnlPanel.Name.StartsWith("ddPanelSp___Spacer") = False Then
                    If vpnlPanel.Tag = "LeftColumn" Then  ' Text Columns
                        UpdateGridButton(lstDataItemsText, vpnlPanel.Name, vpnlPanel.Text)
                    End If
                End If

            Next

        ElseIf tcRowColumns.SelectedIndex = 2 Then
            'Loop through panels

            For Each vpnlPanel As dragPanel In ddcHost.Children
                If vpnlPanel.Name.StartsWith("ddPanelSp___Spacer") = False Then
                    If vpnlPanel.Tag = "DataColumn" Then  ' Columns, DataItem
                        UpdateGridButton(lstDataItems, vpnlPanel.Name, vpnlPanel.Text)
                    ElseIf vpnlPanel.Tag = "CalcColumn" Then  ' Columns, CalcItem
                        UpdateGridButton(lstCustomItems, vpnlPanel.Name, vpnlPanel.Text)
                    End If
                End If
            Next

        Else

            'Loop through panels
            For Each vpnlPanel As dragPanelHoriz In ddcvHostRows.Children

                If vpnlPanel.Name.StartsWith("ddPanelSp___Spacer") = False Then
                    If vpnlPanel.Tag = "RowGroup" Then  ' Rows, DataItem
                        UpdateGridButton(lstRowDataItems, vpnlPanel.Name, vpnlPanel.Text)
                    ElseIf vpnlPanel.Tag = "RowGroupCustom" Then  ' Rows, CalcItem
                        UpdateGridButton(lstRowCustomItems, vpnlPanel.Name, vpnlPanel.Text)
                    End If
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Every button whose caption equals the panel text, ignoring case, gets the panel name as Tag
    ''' and is checked, not just the first match. Items that yield no ToggleButton are skipped.
    ''' </summary>
    Private Sub UpdateGridButton(ByRef List As ListBox, ByVal PanelName As String, ByVal PanelHeader As String)

        'Used to restore PanelName to buttons after clearing them when filtering / changing Rows/Cols tabs
        For Each vobjItem In List.Items
            Dim vtbnButton As ToggleButton = GetToggleButton(vobjItem, List)
            If IsNothing(vtbnButton) Then Continue For
            Dim strHeader As String = vtbnButton.Content
            If strHeader.ToLower() = PanelHeader.ToLower() Then
                vtbnButton.Tag = PanelName
                vtbnButton.IsChecked = True
            End If
        Next

    End Sub


#End Region

#Region "Event Handlers: Reporting Tree"
    ''' <summary>
    ''' With Tag Nothing, a modal picker lists the tree names, and only an OK result stores the
    ''' choice, shows it and relabels the button Clear. Otherwise the selection is cleared. Any
    ''' exception is reported with a localized title.
    ''' </summary>
    Private Sub btnSelectReportingTree_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSelectReportingTree.Click

        Dim vfrmSelect As frmInputSelect
        'Select Reporting Tree

        Try

            If btnSelectReportingTree.Tag = Nothing Then

                'Select
                vfrmSelect = New frmInputSelect(modReportingTrees.GetTreeNamesList(), modResource.GetResValue("SELECT_A_REPORTING_TREE_WIZARDREPORTLAYOUT_BTNSELECTREPORTINGTREE_CLICK", "Select a Reporting Tree"))
                vfrmSelect.ShowDialog()
                ' DialogResult is the Windows Forms enum, so frmInputSelect is a Windows Forms
                ' dialog shown from this WPF control.
                If vfrmSelect.DialogResult = System.Windows.Forms.DialogResult.OK Then
                    ReportingTreeField = vfrmSelect.InputValue
                    tbReportingTreeDesc.Text = ReportingTreeField
                    tbReportingTreeDesc.ToolTip = Me.ReportingTreeField
                    btnSelectReportingTree.Content = modResource.GetResValue("CLEAR_PROPERTYSETTER", "Clear")
                    btnSelectReportingTree.Tag = "X"
                End If
                ' A Windows Forms form shown with ShowDialog is not disposed on close, so it is
                ' disposed here whatever the result.
                vfrmSelect.Dispose()

            Else

                'Clear
                ReportingTreeField = ""
                tbReportingTreeDesc.Text = modResource.GetResValue("NONE1_WIZARDREPORTLAYOUT", "(none)")
                tbReportingTreeDesc.ToolTip = modResource.GetResValue("NONE2_WIZARDREPORTLAYOUT", "(none)")
                btnSelectReportingTree.Content = modResource.GetResValue("SELECT_PROPERTYSETTER", "Select")
                btnSelectReportingTree.Tag = Nothing

            End If

        Catch ex As Exception
            modCommon.AppErrorHandler(ex.Message, modResource.GetResValue("SELECT_REPORTING_TREE_WIZARDREPORTLAYOUT_BTNSELECTREPORTINGTREE_CLICK", "Select Reporting Tree"))
        End Try

    End Sub
#End Region

#Region "Event Handlers: Panels & Toggles"

    ''' <summary>
    ''' Open grouping borders are closed first. A spacer panel is simply removed from the host.
    ''' Otherwise the list named by the panel's group Tag is searched for the button whose second
    ''' content equals the panel's RawData, and that button is unchecked through ClickToggleButton.
    ''' The search stops at the first match.
    ''' </summary>
    Private Sub ddcHost_PanelRemoved(ByRef Panel As dragPanel) Handles ddcHost.PanelRemoved

        'Button must untoggle, using the reset() call

        'Close Grouping
        If btnGrouping.Tag <> "" Then
            CloseBorderGrouping()
        End If
        If btnQuarters.Tag <> "" Then
            CloseBorderGroupingQ()
        End If

        Dim vstrPanelName As String = Panel.Name
        Dim vstrItem As String = Panel.RawData

        Dim vstrGroupName As String = Panel.Tag

        'DataItem Column
        If vstrPanelName.Contains("ddPanelSp___Spacer") Then
            'Remove array record
            ddcHost.RemovePanel(vstrPanelName)
        Else

            'READ: Group can be "DataColumn" / "CalcColumn" / "RowGroup" / "RowGroupCustom" OR "LeftColumn"
            For Each vourDataItem In GetListBox(vstrGroupName).Items

                Dim vtbnChild As ToggleButton = GetToggleButton(vourDataItem, vstrGroupName)
                Dim vstrCheck As String = ToggleButtonExtra.GetContentTwo(vtbnChild)

                If Not IsNothing(vtbnChild) Then
                    Dim vstrRefID As String = vtbnChild.Tag
                    If vstrItem = vstrCheck Then
                        'Found
                        vtbnChild.IsChecked = False
                        ' IsChecked is set to False before ClickToggleButton, so the shared click
                        ' logic sees the button as deselected.
                        ClickToggleButton(vtbnChild, vstrGroupName)
                        Exit For
                    End If
                End If

            Next

        End If

        txtInfo.Text = ""

    End Sub

    ''' <summary>
    ''' Every checked button in the data and calc lists is unchecked through ClickToggleButton, so
    ''' each gets the same side effects as a manual uncheck. Then the info text is cleared.
    ''' </summary>
    Private Sub ddcHost_RemoveAllPanels() Handles ddcHost.RemoveAllPanels

        ' This "for" is needed to uncheck elements that are disabled and grayed-out but still 'selected' due to unavailability.

        For Each item In lstDataItems.Items
            Dim vtb As ToggleButton = GetToggleButton(item, "DataColumn")
            If Not IsNothing(vtb) AndAlso vtb.IsChecked = True Then
                vtb.IsChecked = False
                ClickToggleButton(vtb, "DataColumn")
            End If
        Next

        For Each item In lstCustomItems.Items
            Dim vtb As ToggleButton = GetToggleButton(item, "CalcColumn")
            If Not IsNothing(vtb) AndAlso vtb.IsChecked = True Then
                vtb.IsChecked = False
                ClickToggleButton(vtb, "CalcColumn")
            End If
        Next

        'Clear info
        txtInfo.Text = ""

        'Update Grouping (if in use)
        If Not borderGrouping.Child Is Nothing AndAlso TypeOf borderGrouping.Child Is GroupingCenterMetro Then
            ' The grouping control, when it is the border's child, is refreshed from lstDataItems
            ' only.
            CType(borderGrouping.Child, GroupingCenterMetro).RefreshSelections(lstDataItems)
        End If


    End Sub

#End Region

End Class
