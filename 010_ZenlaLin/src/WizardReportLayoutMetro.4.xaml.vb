' Validates and saves the report layout that the user builds on the wizard's drag-and-drop hosts,
' and drives a slide-open grouping panel for picking date groups by quarter or half year.
' DoSaveLayout first runs the required-field checks. It then copies the panel order of the column,
' left-column and row hosts into DataSource as ReportColumnSimple entries, and calls
' DataSource.SaveLayout only if an Excel application can be acquired for the add-in's workbook.
' Four toggle buttons share one borderGrouping host; each button's Tag is "X" while its panel is
' open and "" while closed, and opening one closes any other that is open. Opening builds a new
' grouping control and animates the border's height to fit it, while closing animates the height
' to zero; the completion handler removes the child only after a close. Quarter and half
' selections walk the generated list items and check or uncheck matching toggle buttons through
' ClickToggleButton.
Imports System.Windows.Markup
Imports Evdavia.NET.Integration.Interfaces
Imports Microsoft.Win32
Imports System.ComponentModel
Imports Evdavia.XLBI
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports ZenlaLin.Evdavia.Engines

Partial Public Class WizardReportLayoutMetro
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Returns False if any check fails, if an exception is caught, if no Excel object is acquired,
    ''' or if DataSource.SaveLayout reports failure. Every check runs even after an earlier one
    ''' fails, so each failed check calls ShowMessage in turn. Silent is only passed on to
    ''' SaveLayout.
    ''' </summary>
    Private Function DoSaveLayout(ByVal Silent As Boolean) As Boolean
        Dim bRetVal As Boolean = True
        Try
            ' The wait cursor is reset to Arrow on each failure path, and on the normal path only
            ' after the save attempt below.
            Cursor = Cursors.Wait
            'New validations (Defect 2142)
            If gBlnNewReport AndAlso String.IsNullOrEmpty(RowGroupingField1) Then
                ShowMessage(GetResValue("ROW_GROUPING_FIELD_NOT_SET_WIZARDREPORTLAYOUT_DOSAVELAYOUT", "The primary Row Grouping Field has not been Set."), "OpenRowGrouping1")
                Cursor = Cursors.Arrow
                bRetVal = False
            End If
            ' Exit For means only the first mandatory layout option without a selected value is
            ' reported.
            For Each lo As cReportOptionItemDataMetro In DataSource.LayoutOptions
                If lo.IsMandatory AndAlso String.IsNullOrEmpty(lo.DisplaySelectedValues) Then
                    Dim sMessage As String = GetResValue("ZENLALIN_SPECIFYVALUELAYOUTOPTION", "You must specify a value for the layout option " & lo.DisplayName & ".")
                    ShowMessage(String.Format(sMessage, lo.DisplayName), "LayoutOptions")
                    Cursor = Cursors.Arrow
                    bRetVal = False
                    Exit For
                End If
            Next
            ' ddcHost holds the measure columns and ddcvHostRows holds the rows; spacer panels
            ' count as children here.
            If ddcHost.Children.Count = 0 Then
                ShowMessage(GetResValue("SELECT_COLUMN_FIELD_WIZARDREPORTLAYOUT_DOSAVELAYOUT", "You must select at least one Column field."), "ColumnsZero")
                Cursor = Cursors.Arrow
                bRetVal = False
            End If
            If ddcvHostRows.Children.Count = 0 Then
                ShowMessage(GetResValue("SELECT_ROW_FIELD_WIZARDREPORTLAYOUT_DOSAVELAYOUT", "You must select at least one Row field."), "RowsZero")
                Cursor = Cursors.Arrow
                bRetVal = False
            End If
            If HasGroupByHorizontalAndUsedViaParameterAndNoValuesSelected() Then
                ShowMessage(String.Format(GetResValue("SELECT_GROUPBY_VALUES_WIZARDREPORTLAYOUT_DOSAVELAYOUT", "You must select at least one value for {0} from Layout Options because you have selected {1} for Group By"), SegmentFieldDisplay, SegmentFieldDisplay), "NoGroupByValuesSelected")
                Cursor = Cursors.Arrow
                bRetVal = False
            End If
            ' The three lists are cleared and rebuilt in the hosts' child order, so the on-screen
            ' panel order becomes the saved order. Spacer panels are recognised by name and saved
            ' with their Text; all other panels are saved with their RawData.
            If bRetVal Then
                DataSource.MeasureColumns.Clear()
                ' For Each casts every child to dragPanel, so a child of any other type throws,
                ' and the Catch below turns that into a failed save.
                For Each p As dragPanel In ddcHost.Children
                    If p.Name.Contains("ddPanelSp___Spacer") Then
                        DataSource.MeasureColumns.Add(GetSimpleRC(p.Text, ReportColumn.ReportColumnType.Spacer))
                    Else
                        DataSource.MeasureColumns.Add(GetSimpleRC(p.RawData, ReportColumn.ReportColumnType.Normal))
                    End If
                Next

                DataSource.LeftColumns.Clear()
                For Each p As dragPanel In ddcHostLeft.Children
                    If p.Name.Contains("ddPanelSp___Spacer") Then
                        DataSource.LeftColumns.Add(GetSimpleRC(p.Text, ReportColumn.ReportColumnType.Spacer))
                    Else
                        DataSource.LeftColumns.Add(GetSimpleRC(p.RawData, ReportColumn.ReportColumnType.Normal))
                    End If
                Next

                DataSource.Rows.Clear()
                ' The row host holds dragPanelHoriz panels rather than dragPanel.
                For Each p As dragPanelHoriz In ddcvHostRows.Children
                    If p.Name.Contains("ddPanelSp___Spacer") Then
                        DataSource.Rows.Add(GetSimpleRC(p.Text, ReportColumn.ReportColumnType.Spacer))
                    Else
                        DataSource.Rows.Add(GetSimpleRC(p.RawData, ReportColumn.ReportColumnType.Normal))
                    End If
                Next

                ' These selections are copied as they stand, including empty ones, once validation
                ' has passed.
                DataSource.PageField = PageField
                DataSource.SegmentField = SegmentField
                DataSource.FilterField = Filter
                DataSource.RowGroupingField2 = RowGroupingField2
                DataSource.RowGroupingField3 = RowGroupingField3
                DataSource.PageFieldDisplay = PageFieldDisplay
                DataSource.SegmentFieldDisplay = SegmentFieldDisplay
                DataSource.RowGroupingField2Display = RowGroupingField2Display
                DataSource.RowGroupingField3Display = RowGroupingField3Display
                DataSource.ReportingTreeField = ReportingTreeField

                ' The global report filename is only used when DataSource has no definition
                ' filename yet, so an existing one is kept.
                If String.IsNullOrEmpty(DataSource.GetReportDefinitionFilename) AndAlso Not String.IsNullOrEmpty(gStrReportFilename) Then
                    DataSource.SetReportDefinitionFilename(gStrReportFilename)
                End If
            End If
        Catch ex As Exception
            bRetVal = False
            Cursor = Cursors.Arrow
            AppErrorHandler(ex.Message, "DoSaveLayout1")
        End Try
        ' If GetExcelApplication throws, the error is shown by MsgBox and obj stays Nothing, so
        ' the result is False and SaveLayout is never called.
        If bRetVal Then
            Dim obj As Object = Nothing
            Try
                Try 'Workbook Specified
                    obj = GetExcelApplication(Globals.ThisAddIn.WorkbookName)
                Catch excepErr As Exception
                    MsgBox(excepErr.Message, MsgBoxStyle.Critical, GetResValue("ERROR_ACQUIRING_EXCEL1_MODCOMMON_EXECUTEREPORT", "Error Acquiring Excel"))
                End Try
                If Not (obj Is Nothing) Then
                    If Not DataSource.SaveLayout(Silent) Then bRetVal = False
                    obj = Nothing
                Else
                    bRetVal = False
                End If
                Cursor = Cursors.Arrow
            Catch ex As Exception
                bRetVal = False
                Cursor = Cursors.Arrow
                AppErrorHandler(ex.Message, "DoSaveLayout2")
            Finally
                ' Clearing the reference and then forcing a full collection and waiting for
                ' finalizers is the usual way to let COM wrappers, such as the Excel object, be
                ' released promptly.
                obj = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.WaitForFullGCComplete()
            End Try
        End If
        Return bRetVal
    End Function

    ''' <summary>
    ''' IIf returns Object, which is converted back to the enum. Normal maps to Normal, and every
    ''' other column type maps to Spacer.
    ''' </summary>
    Private Function GetSimpleRC(ByVal Name As String, ByVal Type As ReportColumn.ReportColumnType) As ReportColumnSimple
        Return New ReportColumnSimple(Name, IIf(Type = ReportColumn.ReportColumnType.Normal, ReportColumnSimple.eReportColumnSimpleType.Normal, ReportColumnSimple.eReportColumnSimpleType.Spacer))
    End Function

    ''' <summary>
    ''' Calls the three loaders in the order measure columns, left columns, rows.
    ''' </summary>
    Private Sub btnLoad_Click(sender As System.Object, e As RoutedEventArgs)
        LoadMeasureColumns()
        LoadLeftColumns()
        LoadRows()
    End Sub

    ''' <summary>
    ''' The menu item's Parent is its ContextMenu, whose PlacementTarget is the toggle button that
    ''' was right-clicked. Underscores in the button caption become spaces before the group-set sign
    ''' is toggled; for example, "Net_Sales" is passed as "Net Sales".
    ''' </summary>
    Private Sub tbThis_ContextMenu_SwitchSign_Click(sender As Object, e As RoutedEventArgs)
        Dim m As MenuItem = sender
        Dim cm As ContextMenu = m.Parent
        Dim tb As ToggleButton = cm.PlacementTarget
        Dim NewText As String = CStr(tb.Content)
        NewText = NewText.Replace("_", " ")
        DataSource.ToggleGroupSetSign(NewText)
    End Sub

    ''' <summary>
    ''' Only an unchecked button is acted on. It gets checked and a panel is added to the
    ''' left-column host, so a repeat click on an already checked item adds nothing.
    ''' </summary>
    Private Sub tbThis_ContextMenu_AddTextColumn_Click(sender As Object, e As RoutedEventArgs)
        Dim m As MenuItem = sender
        Dim cm As ContextMenu = m.Parent
        Dim tb As ToggleButton = cm.PlacementTarget
        Dim Value As Boolean = Not CBool(tb.IsChecked)
        If Value Then
            tb.IsChecked = True
            AddPanelNew(ddcHostLeft, "LeftColumn", tb)
        End If

    End Sub

    ''' <summary>
    ''' Marking the tunneling preview event handled stops the right-button press from routing on to
    ''' the list and its items.
    ''' </summary>
    Private Sub lstDataItems_PreviewMouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lstDataItems.PreviewMouseRightButtonDown
        'Need this handler. Do Not Remove
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Has no Handles clause, so it only runs where it is attached elsewhere, such as in markup.
    ''' </summary>
    Private Sub lstCustomItems_PreviewMouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        'Need this handler. Do Not Remove
        e.Handled = True
    End Sub

    Private Sub lstRowDataItems_PreviewMouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        'Need this handler. Do Not Remove
        e.Handled = True
    End Sub

    Private Sub lstRowCustomItems_PreviewMouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        'Need this handler. Do Not Remove
        e.Handled = True
    End Sub

    ''' <summary>
    ''' An empty Tag means this panel is closed. CloseBorderGroupingQ clears both quarter buttons,
    ''' so calling it once for either open quarter button is enough.
    ''' </summary>
    Private Sub btnGrouping_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnGrouping.Click

        If btnGrouping.Tag = "" Then
            If btnGroupingCustom.Tag <> "" Then CloseBorderGrouping()
            If btnQuarters.Tag <> "" Then CloseBorderGroupingQ()
            If btnQuartersCustom.Tag <> "" Then CloseBorderGroupingQ()
            OpenBorderGrouping(False)
        Else
            CloseBorderGrouping()
        End If

    End Sub

    Private Sub btnGroupingCustom_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnGroupingCustom.Click

        ' Mirrors btnGrouping_Click, but opens the shared grouping panel in custom mode.
        If btnGroupingCustom.Tag = "" Then
            If btnGrouping.Tag <> "" Then CloseBorderGrouping()
            If btnQuarters.Tag <> "" Then CloseBorderGroupingQ()
            If btnQuartersCustom.Tag <> "" Then CloseBorderGroupingQ()
            OpenBorderGrouping(True)
        Else
            CloseBorderGrouping()
        End If

    End Sub

    Private Sub btnQuarters_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnQuarters.Click

        ' Before opening the quarters panel, any open grouping panel is closed, because both
        ' panels use the same borderGrouping host.
        If btnQuarters.Tag = "" Then
            If btnGrouping.Tag <> "" Then CloseBorderGrouping()
            If btnGroupingCustom.Tag <> "" Then CloseBorderGrouping()
            If btnQuartersCustom.Tag <> "" Then CloseBorderGroupingQ()
            OpenBorderGroupingQ(False)
        Else
            CloseBorderGroupingQ()
        End If

    End Sub

    Private Sub btnQuartersCustom_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnQuartersCustom.Click

        If btnQuartersCustom.Tag = "" Then
            If btnGrouping.Tag <> "" Then CloseBorderGrouping()
            If btnGroupingCustom.Tag <> "" Then CloseBorderGrouping()
            If btnQuarters.Tag <> "" Then CloseBorderGroupingQ()
            OpenBorderGroupingQ(True)
        Else
            CloseBorderGroupingQ()
        End If

    End Sub

    ''' <summary>
    ''' The Tag records which of the two grouping buttons owns the shared panel. rectBlockerMessage
    ''' is shown only for this panel and not for the quarters panel.
    ''' </summary>
    Private Sub OpenBorderGrouping(ByVal Custom As Boolean)

        If Custom Then
            btnGroupingCustom.Tag = "X"
        Else
            btnGrouping.Tag = "X"
        End If
        rectBlockerMessage.Visibility = Windows.Visibility.Visible
        AnimateBorderGrouping(True, Custom)

    End Sub

    Private Sub CloseBorderGrouping()

        ' Both buttons' checked state and Tag are cleared because either one may have opened the
        ' panel.
        rectBlockerMessage.Visibility = Windows.Visibility.Collapsed
        AnimateBorderGrouping(False)
        btnGrouping.IsChecked = False
        btnGrouping.Tag = ""
        btnGroupingCustom.IsChecked = False
        btnGroupingCustom.Tag = ""

    End Sub

    ''' <summary>
    ''' Sets the owning button's Tag but does not show the blocker rectangle.
    ''' </summary>
    Private Sub OpenBorderGroupingQ(ByVal Custom As Boolean)

        If Custom Then
            btnQuartersCustom.Tag = "X"
        Else
            btnQuarters.Tag = "X"
        End If
        AnimateBorderGroupingQ(True, Custom)

    End Sub

    Private Sub CloseBorderGroupingQ()

        AnimateBorderGroupingQ(False)
        btnQuarters.IsChecked = False
        btnQuarters.Tag = ""
        btnQuartersCustom.IsChecked = False
        btnQuartersCustom.Tag = ""

    End Sub

    ''' <summary>
    ''' On open, a new control replaces the border's child at once, and Height animates from its
    ''' current value to the control's Height over 0.3 seconds. The border's Tag keeps its
    ''' Canvas.Top while open and becomes Nothing on close, which is how BorderGroupingAnimated
    ''' tells the two apart when the animation completes.
    ''' </summary>
    Private Sub AnimateBorderGroupingQ(ByVal Open As Boolean, Optional ByVal Custom As Boolean = False)

        Dim Duration As Double = 0.3
        Dim dblOriginalPower As Double
        Dim ani As DoubleAnimation
        If Open Then
            Dim G As GroupingCenterQuarters = CreateGroupingControlQ()
            dblOriginalPower = borderGrouping.GetValue(Canvas.TopProperty)
            ani = New DoubleAnimation(G.Height, TimeSpan.FromSeconds(Duration))
            borderGrouping.Tag = dblOriginalPower
        Else
            ' On close the child stays in place until the animation ends, so the panel visibly
            ' shrinks with its content.
            ani = New DoubleAnimation(0.0, TimeSpan.FromSeconds(Duration))
            borderGrouping.Tag = Nothing
        End If
        AddHandler ani.Completed, AddressOf BorderGroupingAnimated
        borderGrouping.BeginAnimation(HeightProperty, ani)

    End Sub

    ''' <summary>
    ''' Same as AnimateBorderGroupingQ, except that it hosts a GroupingCenterMetro with its full set
    ''' of selection events.
    ''' </summary>
    Private Sub AnimateBorderGrouping(ByVal Open As Boolean, Optional ByVal Custom As Boolean = False)

        Dim Duration As Double = 0.3
        Dim dblOriginalPower As Double
        Dim ani As DoubleAnimation
        If Open Then
            Dim G As GroupingCenterMetro = CreateGroupingControl()
            dblOriginalPower = borderGrouping.GetValue(Canvas.TopProperty)
            ani = New DoubleAnimation(G.Height, TimeSpan.FromSeconds(Duration))
            borderGrouping.Tag = dblOriginalPower
        Else
            ani = New DoubleAnimation(0.0, TimeSpan.FromSeconds(Duration))
            borderGrouping.Tag = Nothing
        End If
        AddHandler ani.Completed, AddressOf BorderGroupingAnimated
        borderGrouping.BeginAnimation(HeightProperty, ani)

    End Sub

    ''' <summary>
    ''' The list comes from GetListBox(""). The second argument is True only when that list is named
    ''' lstDataItemsText. Every event raised by the control is routed back to handlers in this form.
    ''' </summary>
    Private Function CreateGroupingControl() As GroupingCenterMetro

        Dim ctrl As New GroupingCenterMetro()
        Dim lb As ListBox = GetListBox("")
        ctrl.InitGroupingCenter(lb, lb.Name = "lstDataItemsText")
        AddHandler ctrl.CloseClick, AddressOf GroupingCloseClick
        AddHandler ctrl.SelectAll, AddressOf GroupingSelectAll
        AddHandler ctrl.DeselectAll, AddressOf GroupingDeselectAll
        AddHandler ctrl.GroupSelect, AddressOf GroupingGroupSelect
        AddHandler ctrl.MultiGroupSelect, AddressOf GroupingMultiGroupSelect
        AddHandler ctrl.QuarterSelect, AddressOf GroupingQuarterClick
        AddHandler ctrl.HalfSelect, AddressOf GroupingHalfClick

        borderGrouping.Child = ctrl
        borderGrouping.RenderTransform = New ScaleTransform(1.0, 1.0)
        Return ctrl

    End Function

    ''' <summary>
    ''' The quarters control raises only close, quarter and half events, and its close event routes
    ''' to CloseBorderGroupingQ.
    ''' </summary>
    Private Function CreateGroupingControlQ() As GroupingCenterQuarters

        Dim ctrl As New GroupingCenterQuarters()
        Dim lb As ListBox = GetListBox("")
        ctrl.InitGroupingCenter(lb, lb.Name = "lstDataItemsText")
        AddHandler ctrl.CloseClick, AddressOf GroupingQCloseClick
        AddHandler ctrl.QuarterSelect, AddressOf GroupingQuarterClick
        AddHandler ctrl.HalfSelect, AddressOf GroupingHalfClick

        borderGrouping.Child = ctrl
        borderGrouping.RenderTransform = New ScaleTransform(1.0, 1.0)
        Return ctrl

    End Function

    ''' <summary>
    ''' Quarter "1" to "4" sets the first month to 1, 4, 7 or 10. The three months are built as
    ''' two-digit strings; for example, Quarter "2" gives "04,05,06". Any other Quarter leaves the
    ''' start at 0, which gives "00,01,02".
    ''' </summary>
    Private Sub GroupingQuarterClick(ByVal Text As String, ByVal Quarter As String, ByVal Checked As Boolean)
        'Checked is true if the selected quarter got checked

        Mouse.SetCursor(Cursors.Wait)
        Dim dblStart As Integer = 0
        Dim dblEnd As Integer = 0
        Dim strItems As String = ""

        Select Case Quarter
            Case "1"
                dblStart = 1
            Case "2"
                dblStart = 4
            Case "3"
                dblStart = 7
            Case "4"
                dblStart = 10
        End Select

        dblEnd = dblStart + 2
        For i As Integer = dblStart To dblEnd
            strItems += IIf(i < 10, "0" & i, "" & i)
            If i <> dblEnd Then
                strItems += ","
            End If
        Next

        Dim objTmp As Object
        Dim itemctrl As ListBoxItem
        ' ContainerFromItem returns Nothing for items whose containers have not been generated,
        ' such as virtualised items that are off screen, so only realised items are processed.
        For Each objTmp In GetListBox("").Items
            itemctrl = GetListBox("").ItemContainerGenerator.ContainerFromItem(objTmp)

            If Not IsNothing(itemctrl) Then

                Dim tmpST As DataTemplate = itemctrl.ContentTemplate
                ' Reaching the toggle button relies on the container's first visual child being a
                ' Border whose Child is the ContentPresenter, and on the data template naming the
                ' button tbThis.
                Dim brd As Border = VisualTreeHelper.GetChild(itemctrl, 0)
                Dim cp As ContentPresenter = brd.Child
                Dim tb As ToggleButton = tmpST.FindName("tbThis", cp)
                Dim ItemText As String = tb.Content
                Dim ItemValue As String = ToggleButtonExtra.GetContentTwo(tb)
                Dim OutItem As String = ""
                '//*** STEP 1 : Pass to CM.IsGroupItem(this) "1997..Q1" ***//
                '//*** STEP 2 : Property will return 19971 ***//
                If IsGroupItem(Text, ItemText, ItemValue, OutItem) Then
                    If DoesArrayContain(strItems, OutItem) Then
                        If Checked Then
                            '* !!! AND THATS WHY YOUR GROUPSSELECTED GOT 19971 AND NOT Just 1997 ***
                            '* 1997 is in the lstDataItems (WPF) must be changed for the ToggleButtons
                            If Not tb.IsChecked Then
                                tb.IsChecked = True
                                ClickToggleButton(tb, "")
                            End If
                        Else
                            'Deselect
                            If tb.IsChecked Then
                                tb.IsChecked = False
                                ClickToggleButton(tb, "")
                            End If
                        End If
                    End If
                End If

            End If

        Next

        ' Only a GroupingCenterMetro child has its selections refreshed; when the quarters control
        ' is hosted, nothing is refreshed.
        If Not (borderGrouping.Child Is Nothing) AndAlso (TypeOf borderGrouping.Child Is GroupingCenterMetro) Then
            CType(borderGrouping.Child, GroupingCenterMetro).RefreshSelections(lstDataItems)
        End If

        Mouse.SetCursor(Cursors.Arrow)

    End Sub

    ''' <summary>
    ''' Entries must match exactly, so "04,05,06" contains "05" but not "5".
    ''' </summary>
    Private Function DoesArrayContain(ByVal StringArray As String, ByVal value As String) As Boolean
        For Each s As String In StringArray.Split(",")
            If s = value Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Half "1" covers months "01" through "06" and Half "2" covers "07" through "12"; any other
    ''' value starts at 0 and gives "00" through "05".
    ''' </summary>
    Private Sub GroupingHalfClick(ByVal Text As String, ByVal Half As String, ByVal Checked As Boolean)
        'Checked is true if the selected quarter got checked
        Mouse.SetCursor(Cursors.Wait)
        Dim dblStart As Integer = 0
        Dim dblEnd As Integer = 0
        Dim strItems As String = ""

        Select Case Half
            Case "1"
                dblStart = 1
            Case "2"
                dblStart = 7
        End Select

        dblEnd = dblStart + 5
        For i As Integer = dblStart To dblEnd
            strItems += IIf(i < 10, "0" & i, "" & i)
            If i <> dblEnd Then
                strItems += ","
            End If
        Next

        Dim objTmp As Object
        Dim itemctrl As ListBoxItem
        For Each objTmp In GetListBox("").Items
            itemctrl = GetListBox("").ItemContainerGenerator.ContainerFromItem(objTmp)
            If Not IsNothing(itemctrl) Then

                Dim tmpST As DataTemplate = itemctrl.ContentTemplate
                Dim brd As Border = VisualTreeHelper.GetChild(itemctrl, 0)
                Dim cp As ContentPresenter = brd.Child
                Dim tb As ToggleButton = tmpST.FindName("tbThis", cp)
                Dim ItemText As String = tb.Content
                Dim ItemValue As String = ToggleButtonExtra.GetContentTwo(tb)
                Dim OutItem As String = ""
                '//*** STEP 1 : Pass to CM.IsGroupItem(this) "1997..Q1" ***//
                '//*** STEP 2 : Property will return 19971 ***//
                If IsGroupItem(Text, ItemText, ItemValue, OutItem) Then
                    If DoesArrayContain(strItems, OutItem) Then
                        If Checked Then
                            '* !!! AND THATS WHY YOUR GROUPSSELECTED GOT 19971 AND NOT Just 1997 ***
                            '* 1997 is in the lstDataItems (WPF) must be changed for the ToggleButtons
                            If Not tb.IsChecked Then
                                tb.IsChecked = True
                                ClickToggleButton(tb, "")
                            End If
                        Else
                            'Deselect
                            If tb.IsChecked Then
                                tb.IsChecked = False
                                ClickToggleButton(tb, "")
                            End If
                        End If
                    End If
                End If

            End If

        Next

        If Not (borderGrouping.Child Is Nothing) AndAlso (TypeOf borderGrouping.Child Is GroupingCenterMetro) Then
            CType(borderGrouping.Child, GroupingCenterMetro).RefreshSelections(lstDataItems)
        End If
        Mouse.SetCursor(Cursors.Arrow)

    End Sub

    ''' <summary>
    ''' Completed fires for both open and close animations. Tag is Nothing only after a close, so
    ''' only a close removes the hosted control.
    ''' </summary>
    Private Sub BorderGroupingAnimated(ByVal sender As Object, ByVal e As EventArgs)

        If IsNothing(borderGrouping.Tag) Then
            borderGrouping.Child = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Raised by GroupingCenterMetro's close event.
    ''' </summary>
    Private Sub GroupingCloseClick()

        CloseBorderGrouping()

    End Sub

    Private Sub BorderGroupingAnimatedQ(ByVal sender As Object, ByVal e As EventArgs)

        If IsNothing(borderGrouping.Tag) Then
            borderGrouping.Child = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Raised by GroupingCenterQuarters' close event.
    ''' </summary>
    Private Sub GroupingQCloseClick()

        CloseBorderGroupingQ()

    End Sub

End Class
