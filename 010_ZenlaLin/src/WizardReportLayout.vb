' Implements much of the report layout wizard's interaction logic: confirming queued questions, a
' modal message overlay, the data filter setter and its list of filter values, text search over
' the item list boxes, choosing a reporting tree, and undoing selections when drag panels are
' removed. Tag properties act as shared state flags, where "X" or a non-empty string means open or
' selected and Nothing or "" means closed. qcMain.Tag and border1.Tag carry a pending action and
' its sender until QuestionConfirmed or QuestionDenied consumes them. Search filtering attaches
' FilterItems to the list boxes of the selected tab and then queues LoadMeasureColumnsFilter at
' background priority. That pass re-checks the toggle buttons whose text matches panels already
' placed on the hosts. Panel removal works the other way: it finds the toggle button whose Tag
' holds the removed panel's name and deselects it.
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Controls.Primitives
Imports Evdavia

Partial Public Class WizardReportLayout
    Inherits System.Windows.Controls.UserControl


#Region "File Columns Questions"

    ''' <summary>
    ''' Reads the pending action name and its sender, then clears both before dispatching, so an
    ''' action that queues a new question keeps the new values. An unknown or empty action name is
    ''' simply discarded.
    ''' </summary>
    Private Sub QuestionConfirmed()
        Dim Tags As String = qcMain.Tag
        Dim Sender As Object = border1.Tag

        qcMain.Tag = ""
        border1.Tag = Nothing

        Select Case Tags
            Case "DeleteFormula"
                Dim btnDataColumn As ToggleButton

                ' For this action the stored sender must be a ToggleButton; the implicit
                ' conversion from Object throws InvalidCastException for any other type.
                btnDataColumn = Sender

                ' A selected column is unchecked and put through the normal click path first, so
                ' its layout panel is removed before the calculation it refers to is deleted.
                If btnDataColumn.IsChecked Then
                    btnDataColumn.IsChecked = False
                    ToggleButton_Click(btnDataColumn, New System.Windows.RoutedEventArgs)
                End If

                ' The value ToggleButtonExtra keeps on the button is the identifier passed to
                ' DeleteCalculation.
                DataSource.DeleteCalculation(ToggleButtonExtra.GetContentTwo(btnDataColumn))

            Case "DeleteRowFormula"
                Dim btnToggle As ToggleButton

                btnToggle = Sender

                ' Same order as the column case: deselect through RowToggleButton_Click first,
                ' then delete the row calculation.
                If btnToggle.IsChecked Then
                    btnToggle.IsChecked = False
                    RowToggleButton_Click(btnToggle, New System.Windows.RoutedEventArgs)
                End If

                DataSource.DeleteRowCalculation(ToggleButtonExtra.GetContentTwo(btnToggle))
            ' The row grouping actions get the stored sender unchanged.
            Case "RowGrouping1Set"
                RowGrouping1Set(Sender)

            Case "RowGrouping1Clear"
                RowGrouping1Clear(Sender)
        End Select

    End Sub

    ''' <summary>
    ''' A denied question only drops the pending action and sender, with no other effect.
    ''' </summary>
    Private Sub QuestionDenied()
        qcMain.Tag = ""
        border1.Tag = Nothing
    End Sub

#End Region

    'messagebox
    Private Sub ShowMessage(ByVal Message As String, Optional ByVal Tag As String = "")
        ' The Tag is kept on mcMain so mcMain_OkClick can run a follow-up action after OK. The
        ' blocker rectangle and the disabled toggle and bottom buttons keep the rest of the
        ' control inert while the message shows.
        mcMain.GoToMessageMode(Message)
        mcMain.IsHitTestVisible = True
        mcMain.Tag = Tag
        rectBlockerMessage.Visibility = Windows.Visibility.Visible

        ToggleButtonsEnabled(Nothing, False)
        gridBottomLeftButtons.IsEnabled = False

        ' Without a From value the animation starts at the current opacity, so a message reopened
        ' during a fade-out continues from where it is.
        Dim Animation As New System.Windows.Media.Animation.DoubleAnimation(100, TimeSpan.FromSeconds(1))
        mcMain.BeginAnimation(UserControl.OpacityProperty, Animation)
    End Sub

    Private Sub HideMessage()
        ' Hit testing is switched off at once rather than when the fade ends, so clicks pass
        ' through the overlay while it fades.
        Dim Animation As New System.Windows.Media.Animation.DoubleAnimation(0, TimeSpan.FromSeconds(0.2))
        mcMain.BeginAnimation(UserControl.OpacityProperty, Animation)

        mcMain.IsHitTestVisible = False
        rectBlockerMessage.Visibility = Windows.Visibility.Collapsed
        ToggleButtonsEnabled(Nothing, True)
        gridBottomLeftButtons.IsEnabled = True
    End Sub

    ''' <summary>
    ''' The overlay is hidden before the follow-up runs. For example, ShowMessage(text,
    ''' "OpenFilterSetter") makes OK behave like a click on btnSelectDataFilter.
    ''' </summary>
    Private Sub mcMain_OkClick(ByVal Input As String) Handles mcMain.OkClick
        HideMessage()

        If mcMain.Tag IsNot Nothing AndAlso Not String.IsNullOrEmpty(mcMain.Tag) Then
            Select Case CStr(mcMain.Tag)
                Case "OpenRowGrouping1"
                    btnSelectR1_Click(btnSelectR1, New RoutedEventArgs)
                Case "OpenFilterSetter"
                    btnSelectDataFilter_Click(btnSelectDataFilter, New RoutedEventArgs)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' VB's = on an Object Tag treats Nothing and "" as equal, so either value means no filter is
    ''' selected. The first click opens the selection panel aimed at tbDataFilterDesc and turns the
    ''' button into Clear. The next click resets the description and Filter and turns the button
    ''' back into Select.
    ''' </summary>
    Private Sub btnSelectDataFilter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSelectDataFilter.Click
        If btnSelectDataFilter.Tag = Nothing Then
            tbDataFilterDesc.Tag = "Filter"
            OpenSelectionPanel(False, tbDataFilterDesc, btnSelectDataFilter)
            btnSelectDataFilter.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
            btnSelectDataFilter.Tag = "X"
        Else
            tbDataFilterDesc.Text = GetResValue("NONE1_WIZARDREPORTLAYOUT", "(none)")
            Filter = ""

            btnSelectDataFilter.Content = GetResValue("SELECT_PROPERTYSETTER", "Select")
            btnSelectDataFilter.Tag = Nothing
        End If
    End Sub

    Private Sub OpenBorderFilter()
        ' btnFilter_Click reads this "X" to decide that the next click closes the border.
        btnFilter.Tag = "X"
        ToggleButtonsEnabled(btnFilter, False)
        AnimateBorderFilter(True)
    End Sub

    Private Sub CloseBorderFilter()
        ' An open selection panel, marked by a non-empty borderHeading.Tag, is closed first so it
        ' does not stay open after the filter border collapses.
        If borderHeading.Tag <> "" Then
            CloseSelectionPanel(False, False)
        End If


        AnimateBorderFilter(False)

        ToggleButtonsEnabled(btnFilter, True)
        btnFilter.Tag = ""
    End Sub

    Private Sub btnDataFilterValuesToggle_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnDataFilterValuesToggle.Click
        ' Nothing versus "X" on the button's Tag decides whether this click opens or closes the
        ' values border.
        If btnDataFilterValuesToggle.Tag = Nothing Then
            OpenBorderFilterValues()
            btnDataFilterValuesToggle.Tag = "X"
        Else
            CloseBorderFilterValues()
            btnDataFilterValuesToggle.Tag = Nothing
        End If
    End Sub

    Private Sub OpenBorderFilterValues()
        ' The list is rebuilt from DataSource.FilterValues on each opening, so it always matches
        ' the collection's current contents and order.
        LoadFilterValues(DataSource.FilterValues)
        AnimateBorderFilterValues(True)
    End Sub

    Private Sub CloseBorderFilterValues()
        AnimateBorderFilterValues(False)
    End Sub

    ''' <summary>
    ''' Uses the same borderFilter and Tag as AnimateBorderFilter but fixed heights, 86 open and 0
    ''' closed, with no completion handler, so the border's child is kept after closing.
    ''' </summary>
    Private Sub AnimateBorderFilterValues(ByVal Open As Boolean)
        Dim dblDuration As Double = 0.3
        Dim animFilter As Media.Animation.DoubleAnimation
        If Open Then
            animFilter = New Media.Animation.DoubleAnimation(86, TimeSpan.FromSeconds(dblDuration))
            borderFilter.Tag = "X"
        Else
            animFilter = New Media.Animation.DoubleAnimation(0, TimeSpan.FromSeconds(dblDuration))
            borderFilter.Tag = Nothing
        End If

        borderFilter.BeginAnimation(FrameworkElement.HeightProperty, animFilter)
    End Sub

    Private Sub btnAddValue_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnAddValue.Click
        ' The intro storyboard reveals the value entry box, and focus goes to txtNewValue so
        ' typing can start. Return or btnOk then commits the value through ValueEntered.
        Dim Storyboard As Media.Animation.Storyboard = Me.Resources("IntroValueAsker")
        Storyboard.Begin(Me)

        txtNewValue.Focus()
    End Sub

    Private Sub LoadFilterValues(ByVal FilterValues As Collections.ObjectModel.Collection(Of String))
        ' Items are copied in collection order, so list index i matches FilterValues(i);
        ' btnDeleteValue_Click depends on that alignment.
        lstValues.Items.Clear()

        Dim textLoad As String

        For Each textLoad In FilterValues
            lstValues.Items.Add(textLoad)
        Next
    End Sub

    ''' <summary>
    ''' The outro storyboard always plays and the box is always cleared, even when nothing is added.
    ''' A single character is upper-cased ("a" becomes "A") while longer text is kept as typed ("ab"
    ''' stays "ab"). Each value goes into both the collection and the list to keep their indices
    ''' aligned.
    ''' </summary>
    Private Sub ValueEntered()
        Dim Storyboard As Media.Animation.Storyboard = Me.Resources("OutroValueAsker")
        Storyboard.Begin(Me)

        Dim Text As String = txtNewValue.Text
        If Text.Length > 0 Then
            If Text.Length = 1 Then
                Text = UCase(Text)
            End If
            DataSource.FilterValues.Add(Text)
            lstValues.Items.Add(Text)
        End If

        txtNewValue.Text = ""
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOk.Click
        ValueEntered()
    End Sub

    Private Sub txtNewValue_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtNewValue.PreviewKeyDown
        ' PreviewKeyDown sees Return before the TextBox processes it; the event is not marked
        ' handled.
        If e.Key = Windows.Input.Key.Return Then
            ValueEntered()
        End If
    End Sub

    Private Sub btnDeleteValue_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnDeleteValue.Click
        ' The same SelectedIndex removes the entry from both the collection and the list. Removing
        ' from the collection first leaves the list's selection unchanged for the second call.
        If lstValues.SelectedIndex <> -1 Then
            DataSource.FilterValues.RemoveAt(lstValues.SelectedIndex)
            lstValues.Items.RemoveAt(lstValues.SelectedIndex)
        End If
    End Sub

    ''' <summary>
    ''' Opening builds a new PropertySetter each time and animates up to its Height. Closing
    ''' animates down to 0. Because the Tag is set at once, a reopen that starts during a close
    ''' leaves Tag at "X", and the completion check then keeps the child.
    ''' </summary>
    Private Sub AnimateBorderFilter(ByVal Open As Boolean)
        Dim dblDuration As Double = 0.3
        Dim animFilter As System.Windows.Media.Animation.DoubleAnimation
        If Open Then
            Dim currentPropertySetter As PropertySetter = CreateFilterControl()
            animFilter = New Media.Animation.DoubleAnimation(currentPropertySetter.Height, TimeSpan.FromSeconds(dblDuration))
            borderFilter.Tag = "X"
        Else
            animFilter = New Media.Animation.DoubleAnimation(0, TimeSpan.FromSeconds(dblDuration))
            borderFilter.Tag = Nothing
        End If

        AddHandler animFilter.Completed, AddressOf BorderFilterAnimated

        borderFilter.BeginAnimation(FrameworkElement.HeightProperty, animFilter)
    End Sub

    Private Sub BorderFilterAnimated(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The Tag is checked when the animation finishes rather than when it starts, so the setter
        ' is only detached once the border has actually closed.
        If IsNothing(borderFilter.Tag) Then
            borderFilter.Child = Nothing
        End If
    End Sub

    Private Function CreateFilterControl() As PropertySetter
        ' The setter starts from the current Filter text and the shared FilterValues collection.
        ' Assigning it as the border's child replaces any setter built by an earlier opening.
        Dim ctrlPropertySetter As New PropertySetter
        ctrlPropertySetter.InitPropertySetter(GetResValue("ZENLALIN_REPORTLAYOUT_DATAFILTER", "Data Filter"), Filter, True, DataSource.FilterValues)
        ctrlPropertySetter.Tag = "Filter"

        AddHandler ctrlPropertySetter.CloseClick, AddressOf FilterCloseClick
        AddHandler ctrlPropertySetter.SetClick, AddressOf FilterSetClick
        AddHandler ctrlPropertySetter.ClearClick, AddressOf FilterClearClick
        AddHandler ctrlPropertySetter.ValuesChanged, AddressOf FilterValuesChanged

        borderFilter.Child = ctrlPropertySetter

        ' Resets the border to an identity scale so it renders at full size.
        borderFilter.RenderTransform = New System.Windows.Media.ScaleTransform(1, 1)

        Return ctrlPropertySetter
    End Function

    Private Sub FilterValuesChanged(ByVal NewValues As System.Collections.ObjectModel.Collection(Of String))
        ' DataSource takes the setter's collection reference rather than a copy of its items.
        DataSource.FilterValues = NewValues
    End Sub

    Private Sub FilterCloseClick()
        CloseBorderFilter()
    End Sub

    Private Sub FilterSetClick(ByVal sender As Object)
        ' The border shrinks to 60 while the selection panel is open, and the PropertySetter that
        ' raised the event becomes the panel's target.
        AnimateSetterHeight(True)
        OpenSelectionPanel(False, sender, Nothing)
    End Sub

    ''' <summary>
    ''' Both heights animate borderFilter's Height over 0.4 seconds, replacing any height animation
    ''' already running on it.
    ''' </summary>
    Private Sub AnimateSetterHeight(ByVal Shorter As Boolean)
        Dim newHeightAnimation As System.Windows.Media.Animation.DoubleAnimation
        If Shorter Then
            newHeightAnimation = New Media.Animation.DoubleAnimation(60, TimeSpan.FromSeconds(0.4))
        Else
            newHeightAnimation = New Media.Animation.DoubleAnimation(150, TimeSpan.FromSeconds(0.4))
        End If

        borderFilter.BeginAnimation(FrameworkElement.HeightProperty, newHeightAnimation)
    End Sub

    Private Sub FilterClearClick(ByVal sender As PropertySetter)
        ' Clears both the setter's textbox and the Filter field so they stay consistent.
        sender.SetTextboxValue("")
        Filter = ""
    End Sub

    Private Sub btnFilter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Because = treats Nothing and "" alike, a Tag that was never set also counts as closed.
        If btnFilter.Tag = "" Then
            OpenBorderFilter()
        Else
            'If the filter border is open close it
            CloseBorderFilter()
        End If
    End Sub

#Region "Section Highlight"
    ''' <summary>
    ''' Plays the reverse storyboard for the previous area and the forward one for the new area,
    ''' then records the new area. For example, moving from "Rows" to "Columns" plays
    ''' "HighlightRowsReverse" and then "HighlightColumns". A missing resource leaves Storyboard as
    ''' Nothing and Begin throws, so both names must exist in Resources.
    ''' </summary>
    Private Sub HighlightArea(ByVal Name As String)
        ToggleFocusIndication(gStrCurrentArea, False)
        ToggleFocusIndication(Name, True)

        gStrCurrentArea = Name
    End Sub

    Private Sub ToggleFocusIndication(ByVal Name As String, ByVal Highlight As Boolean)
        Dim ObjectName As String = "Highlight" & Name

        If Highlight = False Then
            ObjectName &= "Reverse"
        End If

        Dim Storyboard As Media.Animation.Storyboard = Me.Resources(ObjectName)
        Storyboard.Begin(Me)
    End Sub

    Private Sub btnLargeButtons_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnLargeButtons.Click
        ' These are resource entries, so any element bound to them through DynamicResource resizes
        ' at once. The small size uses dblMinItemWidth instead of 100.
        Me.Resources("ColumnTBWidth") = 100.0
        Me.Resources("RowTBWidth") = 100.0

    End Sub

    Private Sub btnSmallButtons_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnSmallButtons.Click
        Me.Resources("ColumnTBWidth") = dblMinItemWidth
        Me.Resources("RowTBWidth") = dblMinItemWidth

    End Sub

    Private Sub btnCloseSelection_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        CloseSelectionPanel(False, True)
    End Sub

#End Region
    Private Sub txtFilter_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtFilter.KeyDown
        ' Return in the search box takes the same path as the OK button.
        If e.Key = Windows.Input.Key.Return Then
            btnOkSearch_Click(Me, New RoutedEventArgs)
        End If
    End Sub

    Private Sub btnOkSearch_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOkSearch.Click

        ' The wait cursor only covers the synchronous part; the background refresh that
        ' ExecuteFilter queues runs after the arrow cursor is restored.
        Me.Cursor = Cursors.Wait
        ExecuteFilter()
        Me.Cursor = Cursors.Arrow

    End Sub

    Private Sub btnCancelSearch_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancelSearch.Click

        Me.Cursor = Cursors.Wait
        txtFilter.Text = ""
        ExecuteFilter()
        Me.Cursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Tab index 0 targets the text item list, index 1 the data and custom column lists, and any
    ''' other index the row lists. Non-empty text attaches FilterItems and empty text removes it.
    ''' Both branches set the flag, so a refresh is queued every time.
    ''' </summary>
    Private Sub ExecuteFilter()
        'Filter results
        Dim boolExecuteFilter As Boolean = False

        If txtFilter.Text.Length > 0 Then
            'Filter
            If tcRowColumns.SelectedIndex = 0 Then
                AttachFilter(lstDataItemsText)
            ElseIf tcRowColumns.SelectedIndex = 1 Then
                AttachFilter(lstDataItems)
                AttachFilter(lstCustomItems)
            Else
                AttachFilter(lstRowDataItems)
                AttachFilter(lstRowCustomItems)
            End If

            boolExecuteFilter = True
        Else
            'Remove filter
            If tcRowColumns.SelectedIndex = 0 Then
                RemoveFilter(lstDataItemsText)
            ElseIf tcRowColumns.SelectedIndex = 1 Then
                RemoveFilter(lstDataItems)
                RemoveFilter(lstCustomItems)
            Else
                RemoveFilter(lstRowDataItems)
                RemoveFilter(lstRowCustomItems)
            End If

            boolExecuteFilter = True
        End If

        If boolExecuteFilter Then
            Dim refresh As New TheDelegate(AddressOf LoadMeasureColumnsFilterDispatcher)
            ' Queued at Background priority on ddcHost's dispatcher so the re-check runs after the
            ' filtered lists have had higher-priority work, such as layout, processed.
            ddcHost.Dispatcher.BeginInvoke(refresh, DispatcherPriority.Background)
        End If
    End Sub

    Private Sub RemoveCurrentFilter(ByVal Index As Integer)
        ' The null checks let this run before the named controls exist. Like ExecuteFilter, it
        ' always queues the re-check.
        If txtFilter IsNot Nothing Then
            txtFilter.Text = ""
        End If
        If tcRowColumns.SelectedIndex = 0 Then
            If lstDataItemsText IsNot Nothing Then RemoveFilter(lstDataItemsText)
        ElseIf tcRowColumns.SelectedIndex = 1 Then
            If lstDataItems IsNot Nothing Then RemoveFilter(lstDataItems)
            If lstCustomItems IsNot Nothing Then RemoveFilter(lstCustomItems)
        Else
            If lstRowDataItems IsNot Nothing Then RemoveFilter(lstRowDataItems)
            If lstRowCustomItems IsNot Nothing Then RemoveFilter(lstRowCustomItems)
        End If

        Dim refresh As New TheDelegate(AddressOf LoadMeasureColumnsFilterDispatcher)
        ddcHost.Dispatcher.BeginInvoke(refresh, DispatcherPriority.Background)
    End Sub

    Private Sub AttachFilter(ByVal List As ListBox)
        ' FilterItems reads txtFilter.Text each time it is evaluated, and assigning Filter
        ' re-evaluates the view, so each search re-runs the assignment to apply the new text.
        List.Items.Filter = AddressOf FilterItems
    End Sub

    Private Sub RemoveFilter(ByVal List As ListBox)
        ' Filter is only reset when one is attached, so an unfiltered list is not refreshed for
        ' nothing.
        If List.Items.Filter IsNot Nothing Then
            List.Items.Filter = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The match is a case-insensitive substring test on DisplayName, so "sal" matches "Net Sales".
    ''' Once the text is non-empty, items that are not cReportLayoutItemDataMetro are hidden.
    ''' </summary>
    Private Function FilterItems(ByVal param As Object) As Boolean
        Dim FilterStr As String
        Dim ReportItem As Evdavia.Engines.cReportLayoutItemDataMetro
        Dim boolReturn As Boolean

        FilterStr = txtFilter.Text

        ReportItem = TryCast(param, Evdavia.Engines.cReportLayoutItemDataMetro)

        boolReturn = False

        If String.IsNullOrEmpty(FilterStr) Then
            boolReturn = True
        Else
            ' ToLower on both sides makes the comparison case-insensitive under the current
            ' culture.
            If ReportItem IsNot Nothing AndAlso ReportItem.DisplayName.ToLower.Contains(FilterStr.ToLower) Then
                boolReturn = True
            End If
        End If

        Return boolReturn
    End Function

    ''' <summary>
    ''' This parameterless wrapper is what gets queued through TheDelegate.
    ''' </summary>
    Private Sub LoadMeasureColumnsFilterDispatcher()
        LoadMeasureColumnsFilter()
    End Sub

    Private Sub LoadMeasureColumnsFilter()
        ' UpdateLayout runs first so the lists' item containers exist before UpdateGridButton
        ' looks for their toggle buttons.
        If tcRowColumns.SelectedIndex = 0 Then
            lstDataItemsText.UpdateLayout()
        ElseIf tcRowColumns.SelectedIndex = 1 Then
            lstDataItems.UpdateLayout()
            lstCustomItems.UpdateLayout()
        Else
            lstRowDataItems.UpdateLayout()
            lstRowCustomItems.UpdateLayout()
        End If
        Dim panel As dragPanel
        Dim panelHorizonatl As dragPanelHoriz

        ' Each host is walked as typed panels, so every child must be a dragPanel, or a
        ' dragPanelHoriz for the row host, or the loop throws InvalidCastException. Spacer panels
        ' are skipped, and the panel's Tag selects which list its header is matched in.
        If tcRowColumns.SelectedIndex = 0 Then
            For Each panel In ddcHostLeft.Children
                If Not panel.Name.StartsWith("ddPanelSp___Spacer") AndAlso panel.Tag = "LeftColumn" Then UpdateGridButton(lstDataItemsText, panel.Name, panel.Text)
            Next
        ElseIf tcRowColumns.SelectedIndex = 1 Then
            For Each panel In ddcHost.Children
                If Not panel.Name.StartsWith("ddPanelSp___Spacer") Then
                    If panel.Tag = "DataColumn" Then
                        UpdateGridButton(lstDataItems, panel.Name, panel.Text)
                    ElseIf panel.Tag = "CalcColumn" Then
                        UpdateGridButton(lstCustomItems, panel.Name, panel.Text)
                    End If
                End If

            Next
        Else
            For Each panelHorizonatl In ddcvHostRows.Children
                If Not panelHorizonatl.Name.StartsWith("ddPanelSp___Spacer") Then
                    If panelHorizonatl.Tag = "RowGroup" Then
                        UpdateGridButton(lstRowDataItems, panelHorizonatl.Name, panelHorizonatl.Text)
                    ElseIf panelHorizonatl.Tag = "RowGroupCustom" Then
                        UpdateGridButton(lstRowCustomItems, panelHorizonatl.Name, panelHorizonatl.Text)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Matches the button's Content, which must be a String, against the panel header
    ''' case-insensitively, so "Net Sales" matches "net sales". Every match, not only the first, is
    ''' tagged with the panel name and checked. Items without a toggle button are skipped.
    ''' </summary>
    Private Sub UpdateGridButton(ByRef List As ListBox, ByVal PanelName As String, ByVal PanelHeader As String)
        'set tag and check state for the button whose content matches the panel header
        For Each item In List.Items
            Dim itemName As String
            Dim tbtn = GetToggleButton(item, List)
            If IsNothing(tbtn) Then Continue For
            itemName = CType(tbtn.Content(), String)
            If itemName.ToLower = PanelHeader.ToLower Then
                tbtn.Tag = PanelName
                tbtn.IsChecked = True
            End If
        Next
    End Sub

    Private Sub btnSelectReportingTree_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSelectReportingTree.Click
        ' Tag Nothing means no tree is chosen, so the click opens a modal picker of tree names.
        ' Only an OK result stores the choice and turns the button into Clear; a cancel changes
        ' nothing. Any exception, including one from GetTrees, goes to AppErrorHandler.
        Try
            If btnSelectReportingTree.Tag = Nothing Then
                Using frmSelect As New frmInputSelect(GetTrees(GetReportingTreesPath()), GetResValue("SELECT_A_REPORTING_TREE_WIZARDREPORTLAYOUT_BTNSELECTREPORTINGTREE_CLICK", "Select a Reporting Tree"))
                    frmSelect.ShowDialog()

                    If frmSelect.DialogResult = System.Windows.Forms.DialogResult.OK Then
                        ReportingTreeField = frmSelect.InputValue

                        tbReportingTreeDesc.Text = ReportingTreeField
                        tbReportingTreeDesc.ToolTip = ReportingTreeField

                        btnSelectReportingTree.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
                        btnSelectReportingTree.Tag = "X"
                    End If
                End Using
            Else
                ReportingTreeField = ""

                tbReportingTreeDesc.Text = GetResValue("NONE1_WIZARDREPORTLAYOUT", "(none)")
                tbReportingTreeDesc.ToolTip = GetResValue("NONE2_WIZARDREPORTLAYOUT", "(none)")
                btnSelectReportingTree.Content = GetResValue("SELECT_PROPERTYSETTER", "Select")
                btnSelectReportingTree.Tag = Nothing
            End If

        Catch ex As Exception
            AppErrorHandler(ex.Message, GetResValue("SELECT_REPORTING_TREE_WIZARDREPORTLAYOUT_BTNSELECTREPORTINGTREE_CLICK", "Select Reporting Tree"))
        End Try

    End Sub

    ''' <summary>
    ''' Each entry has every occurrence of treePath removed and is cut at its last ".", so with
    ''' treePath "T\" the entry "T\Sales.xml" becomes "Sales". An entry with no "." makes Substring
    ''' throw, because LastIndexOf returns -1. An empty TreeList produces an empty array, because
    ''' the upper bound is -1.
    ''' </summary>
    Public Function GetTrees(ByVal treePath As String) As String()

        'init trees list
        Dim mgr As New Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeManager(treePath)
        Dim treelistCount = mgr.TreeList.Count()
        Dim treelist(treelistCount - 1) As String
        'get trees names
        For i As Integer = 0 To treelistCount - 1
            Dim result = mgr.TreeList(i).Replace(treePath, "")
            result = result.Substring(0, result.LastIndexOf("."))
            treelist(i) = result
        Next

        Return treelist
    End Function
    Private Sub ddcHost_PanelRemoved(ByRef Panel As dragPanel)
        ' Any open grouping border is closed before the removal is processed.
        If btnGrouping.Tag <> "" Then
            CloseBorderGrouping()
        End If

        If btnQuarters.Tag <> "" Then
            CloseBorderGroupingQ()
        End If

        Dim PanelName As String = Panel.Name
        Dim Row As String = Panel.Tag

        ' A spacer panel has no list item behind it, so it is just taken off the host.
        If PanelName.Contains("ddPanelSp___Spacer") Then
            ddcHost.RemovePanel(PanelName)
        Else
            'find listboxitem with contentString = panel.Name
            For Each item In GetListBox(Row).Items
                Dim tbtn = GetToggleButton(item, Row)
                If Not IsNothing(tbtn) Then
                    If CStr(tbtn.Tag) = PanelName Then
                        tbtn.IsChecked = False
                        ClickToggleButton(tbtn, Row)
                        Exit For
                    End If
                End If
            Next
        End If
        txtInfo.Text = ""
    End Sub
    ''' <summary>
    ''' Deselects every checked button in the data column and custom column lists through the normal
    ''' click path, using the fixed kinds "DataColumn" and "CalcColumn". The row lists and the text
    ''' item list are not touched.
    ''' </summary>
    Private Sub ddcHost_RemoveAllPanels()

        If btnGrouping.Tag <> "" Then
            CloseBorderGrouping()
        End If

        If btnQuarters.Tag <> "" Then
            CloseBorderGroupingQ()
        End If

        For Each item In lstDataItems.Items
            Dim tbtn = GetToggleButton(item, "DataColumn")

            If Not IsNothing(tbtn) Then
                If tbtn.IsChecked Then
                    tbtn.IsChecked = False
                    ClickToggleButton(tbtn, "DataColumn")
                End If
            End If
        Next

        For Each item In lstCustomItems.Items
            Dim tbtn = GetToggleButton(item, "CalcColumn")

            If Not IsNothing(tbtn) Then
                If tbtn.IsChecked Then
                    tbtn.IsChecked = False
                    ClickToggleButton(tbtn, "CalcColumn")
                End If
            End If
        Next

        txtInfo.Text = ""
    End Sub

    ''' <summary>
    ''' Same steps as ddcHost_PanelRemoved, except that spacers are removed from ddcHostLeft.
    ''' </summary>
    Private Sub ddcHostLeft_PanelRemoved(ByRef Panel As dragPanel)
        If btnGrouping.Tag <> "" Then
            CloseBorderGrouping()
        End If

        If btnQuarters.Tag <> "" Then
            CloseBorderGroupingQ()
        End If

        Dim PanelName As String = Panel.Name
        Dim Row As String = Panel.Tag

        If PanelName.Contains("ddPanelSp___Spacer") Then
            ddcHostLeft.RemovePanel(PanelName)
        Else
            'find listboxitem with contentString = panel.Name
            For Each item In GetListBox(Row).Items
                Dim tbtn = GetToggleButton(item, Row)
                If Not IsNothing(tbtn) Then
                    If CStr(tbtn.Tag) = PanelName Then
                        tbtn.IsChecked = False
                        ClickToggleButton(tbtn, Row)
                        Exit For
                    End If
                End If
            Next
        End If
        txtInfo.Text = ""
    End Sub

End Class
