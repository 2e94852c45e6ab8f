' A WPF user control that builds a row of year buttons and a row of quarter buttons from the
' toggle buttons inside a host ListBox, and keeps their checked state in step with that list.
' InitGroupingCenter builds both rows once, and RefreshSelections re-reads the list afterwards.
' Clicks are turned into events (GroupSelect, MultiGroupSelect, QuarterSelect, HalfSelect,
' CloseClick), and the host applies the change to the list. A check box switches the year row into
' multi-select mode: picks are flagged on each button, then applied together in one
' ComplexButtonClick pass.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

''' <summary>
''' Interaction logic for GroupingCenterMetro.xaml
''' </summary>
Public Class GroupingCenterMetro

#Region " Events "
    ''' <summary>
    ''' Every selection event carries the target state in its Checked argument. A single year gives
    ''' GroupSelect, while several years handled in one pass give one MultiGroupSelect with all
    ''' their texts.
    ''' </summary>
    Public Event CloseClick()
    Public Event SelectAll()
    Public Event DeselectAll()
    Public Event GroupSelect(ByVal Content As String, ByVal Checked As Boolean)
    Public Event MultiGroupSelect(ByVal Content As List(Of String), ByVal Checked As Boolean)
    Public Event QuarterSelect(ByVal Content As String, ByVal Quarter As String, ByVal Checked As Boolean)
    Public Event HalfSelect(ByVal Content As String, ByVal Half As String, ByVal Checked As Boolean)
#End Region

#Region " Button Click "
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        RaiseEvent CloseClick()
    End Sub
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        RaiseEvent CloseClick()
    End Sub
#End Region

#Region " Main "
    ''' <summary>
    ''' Needs the ListBox containers to exist already, because items whose container has not been
    ''' generated are skipped. Children are not cleared first, so each call with BasicOnly False
    ''' appends another set of buttons. BasicOnly True builds nothing at all.
    ''' </summary>
    Public Sub InitGroupingCenter(ByRef LstControl As ListBox, Optional ByVal BasicOnly As Boolean = False)
        InitYears(LstControl, BasicOnly)
        InitQuarters(LstControl, BasicOnly)
    End Sub
#End Region

#Region " Years "
    Private Sub InitYears(ByRef LstControl As ListBox, Optional ByVal BasicOnly As Boolean = False)
        If BasicOnly = False Then
            For Each lstChild As Object In LstControl.Items
                Dim tb As ToggleButton = GetToggleButton(LstControl, lstChild)
                If Not IsNothing(tb) Then
                    Dim sFirstLine As String = CStr(tb.Content)
                    Dim sSecondLine As String = ToggleButtonExtra.GetContentTwo(tb)

                    ' Second lines of zero or one character are skipped before the IsGroupItem12
                    ' test. One year button is added for each item that passes, with its text
                    ' taken from RemoveNumericAndMonthText of the first line.
                    If sSecondLine.Length > 1 Then
                        If IsGroupItem12(sSecondLine) Then
                            Dim sShortYear As String = RemoveNumericAndMonthText(sFirstLine)
                            Dim gb As GroupingComplexButtonMetro = CreateGroupingComplexButton(sShortYear)
                            wpButtonsYears.Children.Add(gb)
                        End If
                    End If
                End If
            Next
            ' Runs only after the loop, because the counters in SetSelectedYearButtons are indexed
            ' by the position of each child in wpButtonsYears.
            SetSelectedYearButtons(LstControl)
        End If
    End Sub

    Public Sub RefreshSelections(ByRef LstControl As ListBox)
        SetSelectedYearButtons(LstControl)
        SetSelectedQuartersButtons(LstControl)
    End Sub

    Private Sub SetSelectedYearButtons(ByRef LstControl As ListBox)
        ' chkCounter and countTotal run parallel to wpButtonsYears.Children, one slot for each
        ' child index.
        Dim chkCounter As New List(Of Integer)
        Dim countTotal As New List(Of Integer)
        For i As Integer = 0 To wpButtonsYears.Children.Count - 1
            chkCounter.Add(0)
            countTotal.Add(0)
        Next
        For Each lstChild As Object In LstControl.Items
            Dim tb As ToggleButton = GetToggleButton(LstControl, lstChild)
            If Not IsNothing(tb) Then
                Dim sFirstLine As String = CStr(tb.Content)
                Dim sSecondLine As String = ToggleButtonExtra.GetContentTwo(tb)
                For i As Integer = 0 To wpButtonsYears.Children.Count - 1
                    If TypeOf (wpButtonsYears.Children(i)) Is GroupingComplexButtonMetro Then
                        Dim gcb As GroupingComplexButtonMetro = CType(wpButtonsYears.Children(i), GroupingComplexButtonMetro)
                        ' A list item may match several year buttons, and each one it matches
                        ' counts it.
                        If IsGroupItem(gcb.ButtonText, sFirstLine, sSecondLine) Then

                            countTotal(i) += 1

                            If tb.IsChecked Then
                                chkCounter(i) += 1
                            End If
                        End If
                    End If
                Next
            End If
        Next
        For i As Integer = 0 To wpButtonsYears.Children.Count - 1
            If TypeOf (wpButtonsYears.Children(i)) Is GroupingComplexButtonMetro Then
                Dim gcb As GroupingComplexButtonMetro = CType(wpButtonsYears.Children(i), GroupingComplexButtonMetro)
                ' A year shows as checked only if every matching list item is checked. For
                ' example, 12 of 12 checked gives True and 11 of 12 gives False. A button with no
                ' matching items gives 0 = 0, so it shows as checked.
                gcb.IsButtonChecked = (chkCounter(i) = countTotal(i))
            End If
        Next
    End Sub
#End Region

#Region " Quarters "
    Private Sub InitQuarters(ByRef LstControl As ListBox, Optional ByVal BasicOnly As Boolean = False)
        If BasicOnly = False Then
            For Each lstChild As Object In LstControl.Items
                Dim tb As ToggleButton = GetToggleButton(LstControl, lstChild)
                If Not IsNothing(tb) Then
                    Dim sFirstLine As String = CStr(tb.Content)
                    Dim sSecondLine As String = ToggleButtonExtra.GetContentTwo(tb)

                    If sSecondLine.Length > 1 Then
                        If IsGroupItem12(sSecondLine) Then
                            Dim sShortYear As String = RemoveNumericAndMonthText(sFirstLine)
                            Dim gb As GroupingQuartersButtonMetro = CreateGroupingQuartersButton(sShortYear)
                            wpButtonsQuarters.Children.Add(gb)
                        End If
                    End If
                End If
            Next

            SetSelectedQuartersButtons(LstControl)
        End If
    End Sub
    Private Sub SetSelectedQuartersButtons(ByRef LstControl As ListBox)
        For Each gb As Object In wpButtonsQuarters.Children
            If TypeOf (gb) Is GroupingQuartersButtonMetro Then
                Dim GQB As GroupingQuartersButtonMetro = CType(gb, GroupingQuartersButtonMetro)
                Dim GQBText As String = GQB.ButtonText

                ' Each quarter flag starts True and is cleared by any unchecked matching item that
                ' falls in that quarter. With no matching items, all four quarters show as
                ' checked.
                Dim Q1 As Boolean = True
                Dim Q2 As Boolean = True
                Dim Q3 As Boolean = True
                Dim Q4 As Boolean = True

                For Each lstChild As Object In LstControl.Items
                    Dim tb As ToggleButton = GetToggleButton(LstControl, lstChild)
                    If Not IsNothing(tb) Then
                        Dim sFirstLine As String = CStr(tb.Content)
                        Dim sSecondLine As String = ToggleButtonExtra.GetContentTwo(tb)

                        Dim SExtractedSelection As String = ""
                        If IsGroupItem(GQBText, sFirstLine, sSecondLine, SExtractedSelection) Then
                            ' IsGroupItem hands back the period part through SExtractedSelection.
                            ' Items whose period is not numeric cannot affect any quarter.
                            If IsNumeric(SExtractedSelection) Then
                                If IsQuarter(1, CInt(SExtractedSelection)) Then
                                    If Not (tb.IsChecked) Then Q1 = False
                                End If
                                If IsQuarter(2, CInt(SExtractedSelection)) Then
                                    If Not (tb.IsChecked) Then Q2 = False
                                End If
                                If IsQuarter(3, CInt(SExtractedSelection)) Then
                                    If Not (tb.IsChecked) Then Q3 = False
                                End If
                                If IsQuarter(4, CInt(SExtractedSelection)) Then
                                    If Not (tb.IsChecked) Then Q4 = False
                                End If
                            End If
                        End If
                    End If
                Next

                GQB.SetQtr1(Q1)
                GQB.SetQtr2(Q2)
                GQB.SetQtr3(Q3)
                GQB.SetQtr4(Q4)
            End If
        Next
    End Sub
#End Region

#Region " GroupingCenter Button Creation "
    Private Function GetToggleButton(ByRef ListBox As ListBox, ByRef Child As Object) As System.Windows.Controls.Primitives.ToggleButton
        ' ContainerFromItem returns Nothing for an item whose container has not been generated,
        ' and such items give a Nothing toggle button.
        Dim item As ListBoxItem = CType(ListBox.ItemContainerGenerator.ContainerFromItem(Child), ListBoxItem)
        Dim tb As System.Windows.Controls.Primitives.ToggleButton = Nothing
        If Not IsNothing(item) Then
            Dim dt As DataTemplate = item.ContentTemplate
            ' Expects the container's first visual child to be a Border that wraps a
            ' ContentPresenter. The toggle is then found as "tbThis" inside the item's own data
            ' template, in that presenter's name scope.
            Dim myBorder As Border = CType(Media.VisualTreeHelper.GetChild(item, 0), Border)
            Dim myContentPresenter As ContentPresenter = CType(myBorder.Child, ContentPresenter)
            tb = CType(dt.FindName("tbThis", myContentPresenter), System.Windows.Controls.Primitives.ToggleButton)
        End If
        Return tb
    End Function


    Private Function CreateGroupingButton(ByVal Content As String) As Button

        Dim gb As New Button
        gb.Foreground = Me.Resources("DefaultItemForeground")
        gb.Style = CType(Me.Resources("GroupingButton"), Style)
        gb.Width = 84
        gb.Content = Content
        gb.ToolTip = Content
        gb.Height = 30
        gb.Margin = New Thickness(7)

        AddHandler gb.Click, AddressOf GroupButton_Click

        Return gb
    End Function

    Private Function CreateGroupingComplexButton(ByVal Content As String) As GroupingComplexButtonMetro

        Dim gb As New GroupingComplexButtonMetro
        gb.Width = 92
        gb.ButtonText = Content
        gb.ToolTip = Content
        gb.Height = 32
        gb.Margin = New Thickness(7, 5, 7, 5)

        AddHandler gb.Click, AddressOf GroupingComplexButton_Click

        Return gb
    End Function

    Private Sub GroupButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' A plain grouping button always requests selection, never deselection.
        RaiseEvent GroupSelect(CType(sender, Button).Content, True)
    End Sub

    Private Sub GroupingComplexButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim gb As GroupingComplexButtonMetro = CType(sender, GroupingComplexButtonMetro)
        ' In multi-select mode a click only records the button's new checked state in its
        ' check-box flag, and no event is raised. In normal mode only clicks that start on a
        ' ToggleButton inside the complex button are handled, so clicks on its other parts are
        ' ignored.
        If checkBox.IsChecked Then
            gb.IsCheckBoxChecked = gb.IsButtonChecked
        Else
            If TypeOf (e.OriginalSource) Is System.Windows.Controls.Primitives.ToggleButton Then
                ComplexButtonClick(gb)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies the sender's checked state to the sender and to every year button whose check-box
    ''' flag is set, clearing those flags as it goes. With two flagged buttons plus the sender,
    ''' iCountChecked is 3, so one MultiGroupSelect with three texts is raised. With only the
    ''' sender, a GroupSelect is raised.
    ''' </summary>
    Private Sub ComplexButtonClick(ByRef gcSender As GroupingComplexButtonMetro)

        Dim iCountChecked As Integer = 0
        Dim lstContent As New List(Of String)
        ' Tag holds "XX" for the whole pass, while buttons are being checked or unchecked and the
        ' event is raised, and is reset to "" at the end.
        Me.Tag = "XX"

        For Each o As Object In wpButtonsYears.Children
            If TypeOf (o) Is GroupingComplexButtonMetro Then

                Dim gc As GroupingComplexButtonMetro = CType(o, GroupingComplexButtonMetro)
                Dim Sender As Boolean = o.Equals(gcSender)

                ' The sender is always included, even without its flag, so a normal single click
                ' still counts as one.
                If (gc.IsCheckBoxChecked) Or (Sender) Then
                    lstContent.Add(gc.ButtonText)
                    iCountChecked += 1
                    If gcSender.IsButtonChecked Then
                        gc.CheckButton()
                    Else
                        gc.UnCheckButton()
                    End If
                    gc.IsCheckBoxChecked = False
                End If

            End If
        Next

        If iCountChecked > 1 Then
            RaiseEvent MultiGroupSelect(lstContent, gcSender.IsButtonChecked)
        Else
            RaiseEvent GroupSelect(gcSender.ButtonText, gcSender.IsButtonChecked)
        End If
        Me.Tag = ""
    End Sub
    Private Function CreateGroupingQuartersButton(ByVal Content As String) As GroupingQuartersButtonMetro

        Dim gb As New GroupingQuartersButtonMetro
        gb.Foreground = Me.Resources("DefaultItemForeground")
        gb.Width = 200
        gb.ButtonText = Content
        gb.ToolTip = Content
        gb.Height = 80
        gb.Margin = New Thickness(7, 5, 7, 5)

        ' All four quarter events share one handler and both half events share another. The
        ' handler tells them apart by the number argument that each event passes.
        AddHandler gb.Quarter1_Click, AddressOf QuartersButton_Quarter_Click
        AddHandler gb.Quarter2_Click, AddressOf QuartersButton_Quarter_Click
        AddHandler gb.Quarter3_Click, AddressOf QuartersButton_Quarter_Click
        AddHandler gb.Quarter4_Click, AddressOf QuartersButton_Quarter_Click
        AddHandler gb.Half1_Click, AddressOf QuartersButton_Half_Click
        AddHandler gb.Half2_Click, AddressOf QuartersButton_Half_Click

        Return gb
    End Function

    Private Sub QuartersButton_Quarter_Click(ByVal Text As String, ByVal QuarterNumber As Integer, ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The quarter number is passed on as a string, and the toggle's checked state gives the
        ' requested direction.
        RaiseEvent QuarterSelect(Text, CStr(QuarterNumber), CType(sender, ToggleButton).IsChecked)
    End Sub
    Private Sub QuartersButton_Half_Click(ByVal Text As String, ByVal HalfNumber As Integer, ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        RaiseEvent HalfSelect(Text, CStr(HalfNumber), CType(sender, ToggleButton).IsChecked)
    End Sub

#End Region

    Private Sub UserControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Each label is looked up by a resource key, and an English text is passed as the second
        ' argument.
        lblHeader.Content = GetResValue("GROUPINGCENTERMETRO_LABELHEADER", "Select Columns:")
        lblQuarters.Header = GetResValue("GROUPINGCENTERMETRO_LABELQUARTERS", "quarters")
        lblYears.Header = GetResValue("GROUPINGCENTERMETRO_LABELYEARS", "years")
        lblQuarterInfo.Text = GetResValue("GROUPINGCENTERMETRO_LABELQUARTERINFO", "Select items to add a column for each period belonging to the groupings below :")
        btnOK.Content = GetResValue("GROUPINGCENTERMETRO_BUTTONOK", "OK")
        lblYearsInfo.Text = GetResValue("GROUPINGCENTERMETRO_LABELYEARINFO", "Select to add columns for each Period of the fiscal year:")
        checkBox.Content = GetResValue("GROUPINGCENTERMETRO_MULTIPLEPERIODS", "Select multiple items and group items by Period")
        btnApplyMultiSelect.Content = GetResValue("GROUPINGCENTERMETRO_BUTTONAPPLY", "Apply")
    End Sub

    ''' <summary>
    ''' On entering multi-select mode, years that are already checked are disabled, so only
    ''' unchecked years can be flagged.
    ''' </summary>
    Private Sub checkBox_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles checkBox.Checked
        For Each gb As Object In wpButtonsYears.Children
            If TypeOf (gb) Is GroupingComplexButtonMetro Then
                Dim GCB As GroupingComplexButtonMetro = CType(gb, GroupingComplexButtonMetro)
                If GCB.IsButtonChecked = True Then
                    GCB.IsEnabled = False
                End If
            End If
        Next
    End Sub

    Private Sub checkBox_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles checkBox.Unchecked
        For Each gb As Object In wpButtonsYears.Children
            If TypeOf (gb) Is GroupingComplexButtonMetro Then
                Dim GCB As GroupingComplexButtonMetro = CType(gb, GroupingComplexButtonMetro)
                ' Enabled buttons that still carry a pending flag are reset, which drops both the
                ' flag and the checked state that was set in multi-select mode. Buttons disabled
                ' on entry are simply re-enabled.
                If GCB.IsEnabled = True Then
                    If GCB.IsCheckBoxChecked = True Then
                        GCB.IsCheckBoxChecked = False
                        GCB.IsButtonChecked = False
                    End If
                Else
                    GCB.IsEnabled = True
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The first flagged button is used as the sender. ComplexButtonClick then sweeps up every
    ''' other flagged button too, so the loop stops after one call. If nothing is flagged, no event
    ''' is raised.
    ''' </summary>
    Private Sub btnApplyMultiSelect_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnApplyMultiSelect.Click
        For Each gb As Object In wpButtonsYears.Children
            If TypeOf (gb) Is GroupingComplexButtonMetro Then
                Dim gcb As GroupingComplexButtonMetro = CType(gb, GroupingComplexButtonMetro)
                If gcb.IsCheckBoxChecked = True Then
                    ComplexButtonClick(gcb)
                    Exit For
                End If
            End If
        Next
        ' Unchecking fires checkBox_Unchecked, which re-enables the disabled buttons. The flags
        ' were already cleared by ComplexButtonClick, so the applied years keep their checked
        ' state.
        checkBox.IsChecked = False
    End Sub

End Class
