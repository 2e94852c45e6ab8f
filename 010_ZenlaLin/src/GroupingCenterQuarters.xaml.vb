' Builds a panel of quarter-selection buttons from the toggle buttons shown in a ListBox and
' relays their clicks outward as events. InitGroupingCenter first adds one GroupingQuartersButton
' for each list item that passes IsGroupItem12. It then walks the list again to set each button's
' four quarter states from the checked state of the matching items. Finally it sizes the control
' from the number of panel children. Clicks on a button's quarter and half parts come back through
' shared handlers and are raised as QuarterSelect or HalfSelect, carrying the button text.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls

Partial Public Class GroupingCenterQuarters

#Region "Events"
    Public Event CloseClick()
    ''' <summary>
    ''' Quarter arrives as the quarter number converted to text, so quarter 3 is sent as "3";
    ''' Checked is the clicked part's toggle state.
    ''' </summary>
    Public Event QuarterSelect(ByVal Content As String, ByVal Quarter As String, ByVal Checked As Boolean)
    Public Event HalfSelect(ByVal Content As String, ByVal Half As String, ByVal Checked As Boolean)
#End Region

#Region "Member Variables"

#End Region

#Region "Helper Routines"
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        RaiseEvent CloseClick()
    End Sub
#End Region

#Region "Public Interface"
    ''' <summary>
    ''' Buttons are appended to wpButtons without clearing it first. With BasicOnly set, both list
    ''' passes are skipped, but the height is still recomputed from whatever children the panel
    ''' already holds.
    ''' </summary>
    Public Sub InitGroupingCenter(ByRef LstControl As ListBox, Optional ByVal BasicOnly As Boolean = False)
        Dim listItem As Object
        Dim tbThis As ToggleButton
        Dim sContent As String
        Dim sContentTwo As String
        Dim groupingButton As GroupingQuartersButton
        Dim sButtonContent As String

        'Adjust Height of Control
        Dim intWrapPanelChildren As Integer
        Dim intHeight As Double
        intHeight = 42

        If BasicOnly = False Then
            For Each listItem In LstControl.Items
                'Gets the Togglebutton by calling the GetToggleButton Public function
                tbThis = GetToggleButton(LstControl, listItem)

                ' GetToggleButton returns Nothing for items whose container has not been
                ' generated, so those items add no button and take no part in the check-state pass
                ' below.
                If Not IsNothing(tbThis) Then
                    sContent = tbThis.Content
                    sContentTwo = ToggleButtonExtra.GetContentTwo(tbThis)

                    'Add New Quarter Button To Panel For Each Unique Item in List
                    If sContentTwo.Length > 1 Then

                        If IsGroupItem12(sContentTwo) Then
                            sButtonContent = RemoveNumericAndMonthText(sContent)

                            'Add New Button Toggle For Each Unique Item
                            groupingButton = CreateGroupingQuartersButton(sButtonContent)
                            wpButtons.Children.Add(groupingButton)
                        End If

                    End If
                End If
            Next

            Dim child As Object
            'Iterate through Quarters Buttons to Detect Check State
            For Each child In wpButtons.Children
                ' For each button, every quarter flag starts True and is cleared by any matching
                ' list item in that quarter whose toggle is unchecked, so a quarter with no
                ' matching items stays set. Example: two matching items in quarter 1, one checked
                ' and one not, leave quarter 1 cleared.
                If TypeOf child Is GroupingQuartersButton Then
                    Dim thisGroupingQuartersButton As GroupingQuartersButton = child

                    Dim sUniqueGroupingName As String
                    Dim bIsQuarter1 As Boolean
                    Dim bIsQuarter2 As Boolean
                    Dim bIsQuarter3 As Boolean
                    Dim bIsQuarter4 As Boolean

                    sUniqueGroupingName = thisGroupingQuartersButton.ButtonText
                    bIsQuarter1 = True
                    bIsQuarter2 = True
                    bIsQuarter3 = True
                    bIsQuarter4 = True

                    For Each listItem In LstControl.Items
                        'Gets the Togglebutton by calling the GetToggleButton Public function
                        tbThis = GetToggleButton(LstControl, listItem)

                        If Not IsNothing(tbThis) Then
                            sContent = tbThis.Content
                            sContentTwo = ToggleButtonExtra.GetContentTwo(tbThis)

                            Dim sMatchValue As String

                            ' Reset before each IsGroupItem call so that the numeric test below
                            ' reads only a value produced for the current item.
                            sMatchValue = ""

                            'Check to See if sContent is same as unique name
                            If IsGroupItem(sUniqueGroupingName, sContent, sContentTwo, sMatchValue) = True Then
                                If IsNumeric(sMatchValue) Then
                                    'Check if the Quarter is Not Checked, then Set bIsQuarter1 to False
                                    If IsQuarter(1, sMatchValue) Then
                                        ' IsChecked is nullable and Not True is False, so this
                                        ' test holds only when the toggle is explicitly unchecked;
                                        ' an indeterminate (Nothing) toggle does not clear the
                                        ' flag.
                                        If tbThis.IsChecked = Not True Then
                                            bIsQuarter1 = False
                                        End If
                                    End If
                                    If IsQuarter(2, sMatchValue) Then
                                        If tbThis.IsChecked = Not True Then
                                            bIsQuarter2 = False
                                        End If
                                    End If
                                    If IsQuarter(3, sMatchValue) Then
                                        If tbThis.IsChecked = Not True Then
                                            bIsQuarter3 = False
                                        End If
                                    End If
                                    If IsQuarter(4, sMatchValue) Then
                                        If tbThis.IsChecked = Not True Then
                                            bIsQuarter4 = False
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    Next

                    thisGroupingQuartersButton.SetQtr1(bIsQuarter1)
                    thisGroupingQuartersButton.SetQtr2(bIsQuarter2)
                    thisGroupingQuartersButton.SetQtr3(bIsQuarter3)
                    thisGroupingQuartersButton.SetQtr4(bIsQuarter4)

                End If
            Next
        End If
        ' The height assumes one button per row, each row taking 62 (button height 52 plus 5 top
        ' and 5 bottom margin), with 42 added for the header. Example: 3 buttons give 3 * 62 + 42
        ' = 228 and 4 give 290; more than 4 are capped at 290, the 4-button height.
        intWrapPanelChildren = wpButtons.Children.Count
        intHeight = intWrapPanelChildren * 62
        intHeight = intHeight + 42
        If intWrapPanelChildren > 4 Then
            intHeight = 290
        End If
        Me.Height = intHeight
    End Sub

    Private Function GetToggleButton(ByRef ListBox As ListBox, ByRef Child As Object) As ToggleButton
        Dim container As ListBoxItem
        Dim child2 As ContentPresenter
        Dim border As Border

        Dim tbReturn As ToggleButton = Nothing 'Declare ToggleButton

        ' ContainerFromItem gives Nothing while the item's ListBoxItem has not been generated, for
        ' instance when a virtualized list has it off screen.
        container = CType(ListBox.ItemContainerGenerator.ContainerFromItem(Child), ListBoxItem)

        If Not IsNothing(container) Then
            Dim dt As DataTemplate = container.ContentTemplate
            ' Assumes the container's first visual child is a Border wrapping the
            ' ContentPresenter. The toggle named tbThis is then looked up in the item template
            ' instance hosted by that presenter.
            border = CType(VisualTreeHelper.GetChild(container, 0), Border)
            child2 = CType(border.Child, ContentPresenter)
            tbReturn = CType(dt.FindName("tbThis", child2), ToggleButton)
        End If
        Return tbReturn
    End Function

    Private Function CreateGroupingQuartersButton(ByVal Content As String) As GroupingQuartersButton
        Dim newGroupingQuartersButton As New GroupingQuartersButton
        newGroupingQuartersButton.Foreground = CType(Resources("DefaultItemForeground"), System.Windows.Media.Brush)
        ' These sizes and margins produce the 62-per-button row height that InitGroupingCenter
        ' uses to size the control.
        newGroupingQuartersButton.Width = 198
        newGroupingQuartersButton.ButtonText = Content
        newGroupingQuartersButton.ToolTip = Content
        newGroupingQuartersButton.Height = 52
        newGroupingQuartersButton.Margin = New Thickness(7, 5, 7, 5)

        ' All four quarter parts share one handler and both halves share another, so each handler
        ' learns which part was clicked from its number argument rather than from the event that
        ' fired.
        AddHandler newGroupingQuartersButton.Quarter1_Click, AddressOf QuartersButton_Quarter_Click
        AddHandler newGroupingQuartersButton.Quarter2_Click, AddressOf QuartersButton_Quarter_Click
        AddHandler newGroupingQuartersButton.Quarter3_Click, AddressOf QuartersButton_Quarter_Click
        AddHandler newGroupingQuartersButton.Quarter4_Click, AddressOf QuartersButton_Quarter_Click

        AddHandler newGroupingQuartersButton.Half1_Click, AddressOf QuartersButton_Half_Click
        AddHandler newGroupingQuartersButton.Half2_Click, AddressOf QuartersButton_Half_Click

        Return newGroupingQuartersButton
    End Function

    Private Sub QuartersButton_Quarter_Click(Text As String, QuarterNumber As Integer, sender As Object, e As Windows.RoutedEventArgs)
        ' sender is the clicked part's ToggleButton; its nullable IsChecked becomes the event's
        ' Boolean, and QuarterNumber becomes the Quarter text.
        RaiseEvent QuarterSelect(Text, QuarterNumber, CType(sender, ToggleButton).IsChecked)
    End Sub

    Private Sub QuartersButton_Half_Click(Text As String, HalfNumber As Integer, sender As Object, e As Windows.RoutedEventArgs)
        RaiseEvent HalfSelect(Text, HalfNumber, CType(sender, ToggleButton).IsChecked)
    End Sub

#End Region

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Replaces the label text with a resource lookup by key, passing "Quarter Selection" as
        ' the default argument.
        lblQuarterSelection.Content = GetResValue("QUARTER_SELECTION_GROUPINGCENTERQUARTERS", "Quarter Selection")
    End Sub

End Class
