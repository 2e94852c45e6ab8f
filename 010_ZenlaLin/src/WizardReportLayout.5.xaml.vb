' Drives a pull-down grouping panel hosted in borderGrouping that bulk-toggles items in the list
' box GetListBox returns for an empty tag. Opening builds either a general GroupingCenter or a
' quarter/half GroupingCenterQuarters control, places it in the border, and animates the border's
' height up to the control's height. Closing animates the height to zero, and the completion
' handler removes the child. The border's Tag is the shared open/closed marker: it holds the
' Canvas top while open and Nothing while closed. Each grouping event walks every list item, finds
' its "tbThis" toggle button, sets IsChecked and calls ClickToggleButton so the item's normal
' click handling runs.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports ALXLBIREQNSLib
Imports System.Linq
Imports System.Windows.Media.Animation
Imports ZenlaLin.modCommon
Imports ALXLBISDK
Imports Evdavia.NET.Integration
Imports System.Windows.Controls.Primitives
Imports ZenlaLin.modNotification
Imports ZenlaLin.modReportingTree
Imports ZenlaLin.modPublishing
Imports ZenlaLin.Wizard
Imports System.Timers

Partial Public Class WizardReportLayout
    Inherits System.Windows.Controls.UserControl
    Implements iMenuChild

    ''' <summary>
    ''' Quarter variant of AnimateBorderGrouping, with the same Tag protocol. The Custom argument is
    ''' not read.
    ''' </summary>
    Private Sub AnimateBorderGroupingQ(Open As Boolean, Optional Custom As Boolean = False)
        Dim TimeSeconds As Double = 0.3
        Dim da As DoubleAnimation
        If Open Then
            Dim GroupingControl As GroupingCenterQuarters = CreateGroupingControlQ()
            Dim Top As Double = CDbl(borderGrouping.GetValue(Canvas.TopProperty))
            ' Only a target value is given, so the animation starts from the border's current
            ' animated height; this lets a reopen interrupt a closing animation smoothly.
            da = New DoubleAnimation(GroupingControl.Height, Duration:=TimeSpan.FromSeconds(TimeSeconds))
            ' A non-Nothing Tag tells BorderGroupingAnimated that the panel is open, so the child
            ' must be kept when the animation completes.
            borderGrouping.Tag = Top
        Else
            da = New DoubleAnimation(0, Duration:=TimeSpan.FromSeconds(TimeSeconds))
            ' Clearing Tag before the animation ends is what lets the Completed handler detach the
            ' child once the height reaches zero.
            borderGrouping.Tag = Nothing
        End If

        ' A new DoubleAnimation is created per call, so each call adds its handler to a fresh
        ' object and nothing is added twice.
        AddHandler da.Completed, AddressOf BorderGroupingAnimated
        borderGrouping.BeginAnimation(FrameworkElement.HeightProperty, da)

    End Sub

    Private Sub AnimateBorderGrouping(Open As Boolean, Optional Custom As Boolean = False)
        Dim TimeSeconds As Double = 0.3
        Dim da As DoubleAnimation
        If Open Then
            Dim GroupingControl As GroupingCenter = CreateGroupingControl()
            Dim Top As Double = CDbl(borderGrouping.GetValue(Canvas.TopProperty))
            da = New DoubleAnimation(GroupingControl.Height, Duration:=TimeSpan.FromSeconds(TimeSeconds))
            borderGrouping.Tag = Top
        Else
            da = New DoubleAnimation(0, Duration:=TimeSpan.FromSeconds(TimeSeconds))
            borderGrouping.Tag = Nothing
        End If

        AddHandler da.Completed, AddressOf BorderGroupingAnimated
        borderGrouping.BeginAnimation(FrameworkElement.HeightProperty, da)

    End Sub

    ''' <summary>
    ''' Builds the general grouping control and replaces any current child of borderGrouping. Its
    ''' close, select-all, deselect-all, single-group and multi-group events are routed to the
    ''' handlers below.
    ''' </summary>
    Private Function CreateGroupingControl() As GroupingCenter

        Dim GroupingControl As New GroupingCenter()
        Dim lstBox As ListBox = GetListBox("")
        ' The second argument is True only when the target list box is named lstDataItemsText.
        GroupingControl.InitGroupingCenter(lstBox, lstBox.Name = "lstDataItemsText")
        AddHandler GroupingControl.CloseClick, AddressOf GroupingCloseClick
        AddHandler GroupingControl.SelectAll, AddressOf GroupingSelectAll
        AddHandler GroupingControl.DeselectAll, AddressOf GroupingDeselectAll
        AddHandler GroupingControl.GroupSelect, AddressOf GroupingGroupSelect
        AddHandler GroupingControl.MultiGroupSelect, AddressOf GroupingMultiGroupSelect
        borderGrouping.Child = GroupingControl
        ' Resets any scale left on the border to identity, so the new control appears at full
        ' size.
        borderGrouping.RenderTransform = New ScaleTransform(1, 1)

        Return GroupingControl

    End Function

    ''' <summary>
    ''' Same as CreateGroupingControl, but wires the quarter and half events instead of the
    ''' select-all and group ones.
    ''' </summary>
    Private Function CreateGroupingControlQ() As GroupingCenterQuarters

        Dim GroupingControl As New GroupingCenterQuarters()
        Dim lstBox As ListBox = GetListBox("")
        GroupingControl.InitGroupingCenter(lstBox, lstBox.Name = "lstDataItemsText")
        AddHandler GroupingControl.CloseClick, AddressOf GroupingQCloseClick
        AddHandler GroupingControl.QuarterSelect, AddressOf GroupingQuarterClick
        AddHandler GroupingControl.HalfSelect, AddressOf GroupingHalfClick
        borderGrouping.Child = GroupingControl
        borderGrouping.RenderTransform = New ScaleTransform(1, 1)

        Return GroupingControl

    End Function

    ''' <summary>
    ''' Builds a comma-separated list of the quarter's two-digit months, then checks or unchecks
    ''' every realised item that belongs to group Text and whose month is in that list. For example,
    ''' Quarter "3" gives StartMonth 7, EndMonth 9 and Months "07,08,09". Any other Quarter value
    ''' leaves StartMonth at 0, which gives "00,01,02".
    ''' </summary>
    Private Sub GroupingQuarterClick(Text As String, Quarter As String, Checked As Boolean)

        Mouse.SetCursor(Cursors.Wait)
        Dim StartMonth As Integer = 0
        Dim EndMonth As Integer = 0
        Dim Months As String = ""
        Select Case Quarter
            Case "1"
                StartMonth = 1
            Case "2"
                StartMonth = 4
            Case "3"
                StartMonth = 7
            Case "4"
                StartMonth = 10
        End Select
        EndMonth = StartMonth + 2
        For Month = StartMonth To EndMonth
            ' Zero-padding makes the entries match sValueMonth as two-character strings, such as
            ' "07" rather than "7".
            Months += IIf(Month < 10, "0" & Month.ToString, "" & Month.ToString)
            ' A comma follows every month except the last, so Split in DoesArrayContain yields no
            ' empty entry.
            If Not Month = EndMonth Then Months += ","
        Next

        For Each OBJ_loopVariable In GetListBox("").Items
            Dim ValueItem = OBJ_loopVariable
            ' ContainerFromItem returns Nothing for items whose container has not been generated,
            ' for example items virtualised off-screen, so only realised items are toggled.
            Dim li = DirectCast(GetListBox("").ItemContainerGenerator.ContainerFromItem(ValueItem), ListBoxItem)
            If Not IsNothing(li) Then
                'Get template within the ListBoxItem
                Dim DataTemplate As DataTemplate = li.ContentTemplate
                ' Assumes the ListBoxItem template's root visual is a Border wrapping a
                ' ContentPresenter; any other template makes these DirectCasts throw.
                Dim NonTemplate As Border = DirectCast(VisualTreeHelper.GetChild(li, 0), Border)
                Dim ContentPresenter As ContentPresenter = DirectCast(NonTemplate.Child, ContentPresenter)

                Dim OnOff As ToggleButton = DirectCast(DataTemplate.FindName("tbThis", ContentPresenter), ToggleButton)
                Dim sOnOffText = CStr(OnOff.Content)
                Dim sOnOffTextContentTwo = GetContentTwo(OnOff)
                Dim sValueMonth = ""
                ' sValueMonth starts empty and is read only after IsGroupItem accepts the item for
                ' group Text.
                If IsGroupItem(Text, sOnOffText, sOnOffTextContentTwo, sValueMonth) Then
                    If DoesArrayContain(Months, sValueMonth) Then
                        If Checked Then 'If the On Off button is checked false and we select the item then add to list
                            ' For a Nullable Boolean, Not Nothing is Nothing, which If treats as
                            ' False, so an indeterminate button is not turned on.
                            If Not OnOff.IsChecked Then
                                OnOff.IsChecked = True
                                ' Setting IsChecked alone does not raise Click, so
                                ' ClickToggleButton is called to run the item's click handling; it
                                ' runs only when the state actually changes.
                                ClickToggleButton(OnOff)
                            End If
                        Else 'If the On Off button is checked true and we deselect the check box
                            If OnOff.IsChecked IsNot Nothing AndAlso OnOff.IsChecked.Value Then
                                OnOff.IsChecked = False
                                ClickToggleButton(OnOff)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        Mouse.SetCursor(Cursors.Arrow)

    End Sub

    ''' <summary>
    ''' Matches value exactly against each comma-separated entry. With no match, Return Nothing
    ''' yields False for a Boolean.
    ''' </summary>
    Private Function DoesArrayContain(StringArray As String, value As String) As Boolean
        For Each Str In StringArray.Split(",")
            If Str = value Then Return True
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Half-year counterpart of GroupingQuarterClick. Half "1" gives months "01" to "06", and "2"
    ''' gives "07,08,09,10,11,12" (7 to 12). Any other value gives "00" to "05".
    ''' </summary>
    Private Sub GroupingHalfClick(Text As String, Half As String, Checked As Boolean)

        Mouse.SetCursor(Cursors.Wait)
        Dim StartMonth As Integer = 0
        Dim EndMonth As Integer = 0
        Dim Months As String = ""
        Select Case Half
            Case "1"
                StartMonth = 1
            Case "2"
                StartMonth = 7
        End Select
        EndMonth = StartMonth + 5
        For Month = StartMonth To EndMonth
            Months += IIf(Month < 10, "0" & Month.ToString, "" & Month.ToString)
            If Not Month = EndMonth Then Months += ","
        Next

        For Each OBJ_loopVariable In GetListBox("").Items
            Dim ValueItem = OBJ_loopVariable
            Dim li = DirectCast(GetListBox("").ItemContainerGenerator.ContainerFromItem(ValueItem), ListBoxItem)
            If Not IsNothing(li) Then
                'Get template within the ListBoxItem
                Dim DataTemplate As DataTemplate = li.ContentTemplate
                Dim NonTemplate As Border = DirectCast(VisualTreeHelper.GetChild(li, 0), Border)
                Dim ContentPresenter As ContentPresenter = DirectCast(NonTemplate.Child, ContentPresenter)

                Dim OnOff As ToggleButton = DirectCast(DataTemplate.FindName("tbThis", ContentPresenter), ToggleButton)
                Dim sOnOffText = CStr(OnOff.Content)
                Dim sOnOffTextContentTwo = GetContentTwo(OnOff)
                Dim sValueMonth = ""
                If IsGroupItem(Text, sOnOffText, sOnOffTextContentTwo, sValueMonth) Then
                    If DoesArrayContain(Months, sValueMonth) Then
                        If Checked Then 'If the On Off button is checked false and we select the item then add to list
                            If Not OnOff.IsChecked Then
                                OnOff.IsChecked = True
                                ClickToggleButton(OnOff)
                            End If
                        Else 'If the On Off button is checked true and we deselect the check box
                            If OnOff.IsChecked IsNot Nothing AndAlso OnOff.IsChecked.Value Then
                                OnOff.IsChecked = False
                                ClickToggleButton(OnOff)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        Mouse.SetCursor(Cursors.Arrow)

    End Sub

    ''' <summary>
    ''' Runs when either height animation finishes. A Nothing Tag means the panel was closed, so the
    ''' grouping control is removed. After an open animation, Tag still holds the top, and the child
    ''' stays.
    ''' </summary>
    Private Sub BorderGroupingAnimated(sender As Object, e As EventArgs)
        If IsNothing(borderGrouping.Tag) Then
            borderGrouping.Child = Nothing
        End If
    End Sub

    Private Sub GroupingCloseClick()
        CloseBorderGrouping()
    End Sub

    ''' <summary>
    ''' Same check as BorderGroupingAnimated; the Q animation also attaches BorderGroupingAnimated
    ''' rather than this method.
    ''' </summary>
    Private Sub BorderGroupingAnimatedQ(sender As Object, e As EventArgs)
        If IsNothing(borderGrouping.Tag) Then
            borderGrouping.Child = Nothing
        End If
    End Sub

    Private Sub GroupingQCloseClick()
        CloseBorderGroupingQ()
    End Sub

    ''' <summary>
    ''' Turns on every realised item that is off, firing its click handling once per item changed;
    ''' items that are already on are skipped.
    ''' </summary>
    Private Sub GroupingSelectAll()

        Mouse.SetCursor(Cursors.Wait)
        For Each OBJ_loopVariable In GetListBox("").Items
            Dim ValueItem = OBJ_loopVariable
            Dim li = DirectCast(GetListBox("").ItemContainerGenerator.ContainerFromItem(ValueItem), ListBoxItem)
            If Not IsNothing(li) Then
                'Get template within the ListBoxItem
                Dim DataTemplate As DataTemplate = li.ContentTemplate
                Dim NonTemplate As Border = DirectCast(VisualTreeHelper.GetChild(li, 0), Border)
                Dim ContentPresenter As ContentPresenter = DirectCast(NonTemplate.Child, ContentPresenter)

                Dim OnOff As ToggleButton = DirectCast(DataTemplate.FindName("tbThis", ContentPresenter), ToggleButton)
                If Not OnOff.IsChecked Then
                    OnOff.IsChecked = True
                    ClickToggleButton(OnOff)
                End If
            End If
        Next

        Mouse.SetCursor(Cursors.Arrow)

    End Sub

    ''' <summary>
    ''' Turns off every realised item whose IsChecked is True. Nothing (indeterminate) counts as
    ''' False here, so those items are left alone.
    ''' </summary>
    Private Sub GroupingDeselectAll()
        Mouse.SetCursor(Cursors.Wait)
        For Each OBJ_loopVariable In GetListBox("").Items
            Dim ValueItem = OBJ_loopVariable
            Dim li = DirectCast(GetListBox("").ItemContainerGenerator.ContainerFromItem(ValueItem), ListBoxItem)
            If Not IsNothing(li) Then
                'Get template within the ListBoxItem
                Dim DataTemplate As DataTemplate = li.ContentTemplate
                Dim NonTemplate As Border = DirectCast(VisualTreeHelper.GetChild(li, 0), Border)
                Dim ContentPresenter As ContentPresenter = DirectCast(NonTemplate.Child, ContentPresenter)

                Dim OnOff As ToggleButton = DirectCast(DataTemplate.FindName("tbThis", ContentPresenter), ToggleButton)
                If OnOff.IsChecked Then
                    OnOff.IsChecked = False
                    ClickToggleButton(OnOff)
                End If
            End If
        Next

        Mouse.SetCursor(Cursors.Arrow)
    End Sub

    ''' <summary>
    ''' Toggles every realised item that IsGroupItem places in group Content, with no month filter.
    ''' It then clears the measure columns if only spacers remain.
    ''' </summary>
    Private Sub GroupingGroupSelect(Content As String, Checked As Boolean)
        Mouse.SetCursor(Cursors.Wait)
        For Each OBJ_loopVariable In GetListBox("").Items
            Dim ValueItem = OBJ_loopVariable
            Dim li = DirectCast(GetListBox("").ItemContainerGenerator.ContainerFromItem(ValueItem), ListBoxItem)
            If Not IsNothing(li) Then
                'Get template within the ListBoxItem
                Dim DataTemplate As DataTemplate = li.ContentTemplate
                Dim NonTemplate As Border = DirectCast(VisualTreeHelper.GetChild(li, 0), Border)
                Dim ContentPresenter As ContentPresenter = DirectCast(NonTemplate.Child, ContentPresenter)

                Dim OnOff As ToggleButton = DirectCast(DataTemplate.FindName("tbThis", ContentPresenter), ToggleButton)
                Dim sOnOffText = CStr(OnOff.Content)
                Dim sOnOffTextContentTwo = GetContentTwo(OnOff)
                Dim sValueMonth = ""
                If IsGroupItem(Content, sOnOffText, sOnOffTextContentTwo, sValueMonth) Then
                    If Checked Then 'If the On Off button is checked false and we select the item then add to list
                        If Not OnOff.IsChecked Then
                            OnOff.IsChecked = True
                            ClickToggleButton(OnOff)
                        End If
                    Else 'If the On Off button is checked true and we deselect the check box
                        If OnOff.IsChecked IsNot Nothing AndAlso OnOff.IsChecked.Value Then
                            OnOff.IsChecked = False
                            ClickToggleButton(OnOff)
                        End If
                    End If
                End If
            End If
        Next

        'Check if there are no items added to the panel.
        Dim containsItems As Boolean = False
        ' The For Each casts each child of ddcHost to dragPanel, so ddcHost must contain only
        ' dragPanel children.
        For Each pnl As dragPanel In ddcHost.Children
            If Not pnl.Name.Contains("ddPanelSp___Spacer") Then
                containsItems = True
                Exit For
            End If
        Next
        ' Reached when ddcHost is empty or every panel is a spacer; deselecting a group's last
        ' item therefore also clears the leftover spacers through the clear-all handler.
        If Not containsItems Then
            btnClearAllMeasureColumns_Click(Me, New RoutedEventArgs())
        End If

        Mouse.SetCursor(Cursors.Arrow)
    End Sub

    ''' <summary>
    ''' Processes months 1 to 12 in order, and within each month every group in Content. Toggling in
    ''' this order adds items to ddcHost month by month. When checking, a spacer panel is added
    ''' after each month, so twelve spacers are added whether or not a month matched anything.
    ''' </summary>
    Private Sub GroupingMultiGroupSelect(Content As List(Of String), Checked As Boolean)
        Mouse.SetCursor(Cursors.Wait)

        For month = 1 To 12
            For Each Str In Content
                For Each OBJ_loopVariable In GetListBox("").Items
                    Dim ValueItem = OBJ_loopVariable
                    Dim OnOff As ToggleButton = GetToggleButton(ValueItem)
                    If Not IsNothing(OnOff) Then
                        Dim sOnOffText = CStr(OnOff.Content)
                        Dim sOnOffTextContentTwo = GetContentTwo(OnOff)
                        Dim sValueMonth = ""
                        If IsGroupItem(Str, sOnOffText, sOnOffTextContentTwo, sValueMonth) Then
                            ' CInt requires the month that IsGroupItem reports for a matching item
                            ' to be numeric; a non-numeric value throws here.
                            If CInt(sValueMonth) = month Then
                                If Checked Then 'If the On Off button is checked false and we select the item then add to list
                                    If Not OnOff.IsChecked Then
                                        OnOff.IsChecked = True
                                        ClickToggleButton(OnOff)
                                    Else
                                        ' If the matching item is already on, the scan for this
                                        ' group and month stops without changing it.
                                        Exit For
                                    End If

                                Else 'If the On Off button is checked true and we deselect the check box
                                    If OnOff.IsChecked IsNot Nothing AndAlso OnOff.IsChecked.Value Then
                                        OnOff.IsChecked = False
                                        ClickToggleButton(OnOff)
                                    End If
                                End If

                                ' At most one item is handled for each group and month: once one
                                ' matches, the item scan stops and the next group is tried.
                                Exit For
                            End If

                        End If
                    End If
                Next

            Next
            ' Spacers are added only when checking; unchecking adds none and relies on the empty
            ' check below.
            If Checked Then
                Call AddSpacerPanelNew(ddcHost, "DataColumn", modResource.GetResValue("SPACER_WIZARDREPORTLAYOUT", "Spacer"))
            End If
        Next

        Dim containsItems As Boolean = False
        For Each pnl As dragPanel In ddcHost.Children
            If Not pnl.Name.Contains("ddPanelSp___Spacer") Then
                containsItems = True
                Exit For
            End If
        Next
        If Not containsItems Then
            btnClearAllMeasureColumns_Click(Me, New RoutedEventArgs())
        End If
        Mouse.SetCursor(Cursors.Arrow)
    End Sub

    ''' <summary>
    ''' Returns the "tbThis" toggle button inside the item's generated container, or Nothing if no
    ''' container is realised. Tag selects the list box through GetListBox.
    ''' </summary>
    Private Function GetToggleButton(source As Object, Optional ByVal Tag As String = "") As ToggleButton
        Dim onOff As ToggleButton = Nothing
        Dim li = DirectCast(CType(GetListBox(Tag), ListBox).ItemContainerGenerator.ContainerFromItem(source), ListBoxItem)
        If Not IsNothing(li) Then
            'Get template within the ListBoxItem
            Dim DataTemplate As DataTemplate = li.ContentTemplate
            Dim NonTemplate As Border = DirectCast(VisualTreeHelper.GetChild(li, 0), Border)
            Dim ContentPresenter As ContentPresenter = DirectCast(NonTemplate.Child, ContentPresenter)

            onOff = DirectCast(DataTemplate.FindName("tbThis", ContentPresenter), ToggleButton)
        End If
        Return onOff
    End Function

    ''' <summary>
    ''' Same lookup, but against a given list box; ByRef lets the caller pass its own reference,
    ''' which this method does not reassign.
    ''' </summary>
    Private Function GetToggleButton(source As Object, ByRef ListBox As ListBox) As ToggleButton
        Dim onOff As ToggleButton = Nothing
        Dim li = DirectCast(ListBox.ItemContainerGenerator.ContainerFromItem(source), ListBoxItem)
        If Not IsNothing(li) Then
            'Get template within the ListBoxItem
            Dim DataTemplate As DataTemplate = li.ContentTemplate
            Dim NonTemplate As Border = DirectCast(VisualTreeHelper.GetChild(li, 0), Border)
            Dim ContentPresenter As ContentPresenter = DirectCast(NonTemplate.Child, ContentPresenter)

            onOff = DirectCast(DataTemplate.FindName("tbThis", ContentPresenter), ToggleButton)
        End If
        Return onOff
    End Function

    ''' <summary>
    ''' The Handles clause keeps this bound to btnToggleCollapsed's Click, but the body performs no
    ''' action, as do the two handlers below.
    ''' </summary>
    Private Sub btnToggleCollapsed_Click(sender As Object, e As RoutedEventArgs) Handles btnToggleCollapsed.Click

    End Sub

    Private Sub btnToggleCollapsedText_Click(sender As Object, e As RoutedEventArgs) Handles btnToggleCollapsedText.Click

    End Sub

    Private Sub btnToggleCollapsedRows_Click(sender As Object, e As RoutedEventArgs) Handles btnToggleCollapsedRows.Click

    End Sub

    Private Sub ResetToggles()


    End Sub

End Class
