Imports System.Windows.Automation.Peers
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class GroupingCenter
    Public Event CloseClick()
    Public Event SelectAll()
    Public Event DeselectAll()
    Public Event GroupSelect(ByVal Content As String, ByVal Checked As Boolean)
    Public Event MultiGroupSelect(ByVal Content As List(Of String), ByVal Checked As Boolean)

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        RaiseEvent CloseClick()
    End Sub
    ''' <summary>
    ''' Builds a GroupingComplexButton for each grouped item in the list, sets each one's checked
    ''' state, and then sizes the panel. With BasicOnly set, no buttons are built and only the
    ''' height is recalculated.
    ''' </summary>
    Public Sub InitGroupingCenter(ByRef LstControl As System.Windows.Controls.ListBox, Optional ByVal BasicOnly As Boolean = False)
        'Here we activate certain buttons based on whether this type has more than one of these #'s in it
        'ex Expense is one set of Money12s, where Expense 2 would be another set

        Dim Rows As Double
        Dim NumButtons As Integer, RealButtons As Integer

        Dim tgl As System.Windows.Controls.Primitives.ToggleButton, ThisContent As String, SecondContent As String, GrpCB As GroupingComplexButton
        Dim RemovedMonth As String

        If Not BasicOnly Then
            For Each item In LstControl.Items
                tgl = GetToggleButton(LstControl, item)
                If Not IsNothing(tgl) Then
                    ThisContent = tgl.Content
                    SecondContent = ToggleButtonExtra.GetContentTwo(tgl)
                    ' Only items whose second content is longer than one character can start a
                    ' group.
                    If SecondContent.Length > 1 Then
                        If IsGroupItem12(SecondContent) Then
                            RemovedMonth = RemoveNumericAndMonthText(ThisContent)
                            GrpCB = CreateGroupingComplexButton(RemovedMonth)
                            wpButtons.Children.Add(GrpCB)
                        End If
                    End If
                End If
            Next

            'Here we set all the On values proper
            Dim Ons As New List(Of Integer), Possibles As New List(Of Integer)
            ' Ons and Possibles share their indexes with wpButtons.Children, so they must be
            ' filled to the full child count before any counting starts.
            For i As Integer = 0 To wpButtons.Children.Count - 1
                Ons.Add(0)
                Possibles.Add(0)
            Next

            Dim Pos As Integer, Found As Integer, Ref As String
            For Each CArr As Object In LstControl.Items
                tgl = GetToggleButton(LstControl, CArr)
                If Not IsNothing(tgl) Then
                    ThisContent = tgl.Content
                    SecondContent = ToggleButtonExtra.GetContentTwo(tgl)
                    For Pos = 0 To wpButtons.Children.Count - 1
                        If TypeOf wpButtons.Children(Pos) Is GroupingComplexButton Then
                            GrpCB = CType(wpButtons.Children(Pos), GroupingComplexButton)
                            'we compare the button text to see if it is part of the Money12
                            Ref = ""
                            ' Ref is cleared before each comparison so a value from the previous
                            ' item cannot carry over.
                            If IsGroupItem(GrpCB.ButtonText, ThisContent, SecondContent, Ref) Then
                                'it is
                                Possibles(Pos) += 1
                                'Are we ON, I can't just look at this.Checked because it is not always true
                                If tgl.IsChecked Then Ons(Pos) += 1
                            End If
                        End If
                    Next
                End If
            Next

            'Here we compare Ons to Possibles, if the ons = possibles then the parent checkbox should be checked
            For Pos = 0 To wpButtons.Children.Count - 1
                If TypeOf wpButtons.Children(Pos) Is GroupingComplexButton Then
                    GrpCB = CType(wpButtons.Children(Pos), GroupingComplexButton)
                    ' A group is on when every item that matched it is checked. A group that
                    ' matched no items has 0 = 0, so it also comes out checked.
                    GrpCB.IsButtonChecked = Ons(Pos) = Possibles(Pos)
                End If
            Next
        End If

        ''Number of buttons
        NumButtons = wpButtons.Children.Count

        ''Round up to an even number
        If NumButtons Mod 2 <> 0 Then
            ' An odd count gets one more slot, so the last button still gets its own row. For
            ' example, 5 buttons become 6, which is 3 rows, plus 1 for the header, giving 4 * 44 =
            ' 176 in height.
            NumButtons = NumButtons + 1
        End If

        ''2 buttons in a row
        Rows = NumButtons / 2

        ''Number of rows to number of real buttons
        RealButtons = CInt(Rows) + 1

        ''Size is number of real buttons * size of button
        Me.Height = RealButtons * 44
    End Sub

    Private Function GetToggleButton(ByRef ListBox As System.Windows.Controls.ListBox, ByRef Child As Object) As System.Windows.Controls.Primitives.ToggleButton
        Dim tgl As System.Windows.Controls.Primitives.ToggleButton = Nothing, CP As ContentPresenter, Bord As Border, lbi As ListBoxItem, DT As DataTemplate
        ' ContainerFromItem returns Nothing for items whose containers have not been generated.
        ' Those items are skipped and count toward no group.
        lbi = ListBox.ItemContainerGenerator.ContainerFromItem(Child)
        If Not IsNothing(lbi) Then
            DT = lbi.ContentTemplate
            ' This expects the first visual child to be a Border whose Child is the
            ' ContentPresenter holding "tbThis".
            Bord = VisualTreeHelper.GetChild(lbi, 0)
            CP = Bord.Child
            tgl = DT.FindName("tbThis", CP)
        End If
        Return tgl
    End Function

    Private Function CreateGroupingButton(ByVal Content As String) As Button
        Dim btn As New Button
        btn.Foreground = Me.Resources.Item("DefaultItemForeground")
        btn.Style = Me.Resources.Item("GroupingButton")
        btn.Width = 84
        btn.Content = Content
        btn.ToolTip = Content
        btn.Height = 30

        btn.Margin = New Thickness(7)
        AddHandler btn.Click, AddressOf GroupButton_Click

        Return btn
    End Function

    Private Function CreateGroupingComplexButton(ByVal Content As String) As GroupingComplexButton
        Dim btn As New GroupingComplexButton

        btn.Width = 92
        btn.ButtonText = Content
        btn.ToolTip = Content
        btn.Height = 32

        btn.Margin = New Thickness(7, 5, 7, 5)
        AddHandler btn.Click, AddressOf GroupingComplexButton_Click

        Return btn
    End Function

    Private Sub GroupButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        RaiseEvent GroupSelect(DirectCast(sender, Button).Content, True)
    End Sub

    Private Sub GroupingComplexButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim ThisOneOn As Boolean, ThisGrpBtn As GroupingComplexButton, Cnt As Integer = 0, Lst As New List(Of String)

        ' The exact type name is compared, so clicks from a CheckBox, which derives from
        ' ToggleButton, are ignored here.
        If e.OriginalSource.GetType().ToString <> "System.Windows.Controls.Primitives.ToggleButton" Then Exit Sub
        'even if the button is off, just check it, this avoids any mouseover activities
        Me.Tag = "XX"
        ThisGrpBtn = CType(sender, GroupingComplexButton)
        ' Every button with its inner check box ticked, plus the clicked one, takes the clicked
        ' button's state and has its check box cleared.
        For Each Item In wpButtons.Children
            If TypeOf Item Is GroupingComplexButton Then
                ThisGrpBtn = CType(Item, GroupingComplexButton)
                'so either the check box is checked, or we pressed on the button itself
                ThisOneOn = Item.Equals(sender)
                If ThisGrpBtn.IsCheckBoxChecked Or ThisOneOn Then
                    Lst.Add(ThisGrpBtn.ButtonText)
                    Cnt = Cnt + 1
                    If CType(sender, GroupingComplexButton).IsButtonChecked Then
                        ThisGrpBtn.CheckButton()
                    Else
                        ThisGrpBtn.UnCheckButton()
                    End If
                    ThisGrpBtn.UnCheckInnerCheckBox()
                End If
            End If
        Next
        ' When only the clicked button is affected, Cnt is 1 and a single GroupSelect is raised.
        If Cnt > 1 Then
            RaiseEvent MultiGroupSelect(Lst, CType(sender, GroupingComplexButton).IsButtonChecked)
        Else
            RaiseEvent GroupSelect(CType(sender, GroupingComplexButton).ButtonText, CType(sender, GroupingComplexButton).IsButtonChecked)
        End If

        ' Tag is cleared only after the events are raised, so handlers still see "XX".
        Me.Tag = ""

    End Sub

    Private Sub UserControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        lblAutos.Content = GetResValue("ZENLALIN_GROUPINGCENTER_AUTOS", "Autos")
    End Sub


End Class
