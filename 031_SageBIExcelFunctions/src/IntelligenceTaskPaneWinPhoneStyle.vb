''' <summary>
''' Hosts the add-in's task pane. It has a row of header tabs that switch between the layouts,
''' lists, formulas, reporting trees and tools views, plus a company picker, a missing-accounts
''' query picker, and slide-in progress, error and notification panels. Tab order lives in the
''' linked list _ll; each Show method rotates it so the chosen tab leads, then lays the tabs out
''' left to right, and tabs that overflow the pane width are covered by an ellipsis tab and offered
''' again in an owner-drawn list box. Selecting a tree in the trees view lays a classic tree view
''' control over the pane, and _activeview decides which child SetHeightNeededForGoodViewing
''' measures. SetExcelInstance must come before any call that reads the active workbook, and
''' Initialise must run before InitMissingAccountsDropDown so the option texts exist.
''' </summary>
Friend Class IntelligenceTaskPaneWinPhoneStyle

    ''' <summary>
    ''' Company name last set by SetCompaniesDropDown or by the picker's own selection; exposed
    ''' through SelectedCompany.
    ''' </summary>
    Private mstrSelectedCompany As String
    ''' <summary>
    ''' Localised option texts loaded by Initialise; they both fill the missing-accounts picker and
    ''' identify which option was chosen, so the two uses must see the same strings.
    ''' </summary>
    Private mstrCurrentSheetText As String
    Private mstrAllSheetsText As String
    ''' <summary>
    ''' Fore colours for the active tab and the rest; each Show method paints exactly one tab with
    ''' the active colour, while ShowEllipsis paints every tab inactive.
    ''' </summary>
    Private _tabactivecolor As System.Drawing.Color = Color.Black
    Private _tabinactivecolor As System.Drawing.Color = Color.FromArgb(200, 200, 200)

    'Dev18688: Creating Trees in workbook will not work
    '++ Tree Config - Save Tree Files Path
    Private mobjXL As Object
    ''' <summary>
    ''' Folder for tree files; when set it takes priority over the active workbook in
    ''' GetReportingTreeManager and is handed to the tree manager controller.
    ''' </summary>
    Private mstrReportingTreeFilesPath As String
    'Dev18788: tree files path not set for Publishing Directives
    'Dev19800: Copying and Linking Trees and Publishing Directives for a Saved Workbook
    Private mstrPublishingDirectiveFilesPath As String

    ''' <summary>
    ''' Designer position of the first tab; RefreshHeaderTabs always starts placing tabs here,
    ''' whichever tab currently leads.
    ''' </summary>
    Private mintFirstTabLeft As Integer

    Private _tabstack As New Stack(Of Label)
    ''' <summary>
    ''' Header tabs in display order; ShiftTabsLeft rotates it and leaves the ellipsis tab last,
    ''' which HandleEllipsisBehaviour relies on when it treats the second-to-last entry as the
    ''' rightmost real tab.
    ''' </summary>
    Private _ll As New LinkedList(Of Label)
    ''' <summary>
    ''' Tabs covered by the ellipsis tab, rebuilt by HandleEllipsisBehaviour and listed by
    ''' ShowEllipsis.
    ''' </summary>
    Private _llRemoved As New LinkedList(Of Label)

    ''' <summary>
    ''' Controllers created by cmdManageTrees_Click, held so their TreesChanged subscription stays
    ''' attached to this pane.
    ''' </summary>
    Private _reporttreecontrollers As New List(Of Object)
    ''' <summary>
    ''' Designer width of the trees tab, restored when trees are re-enabled after being hidden with
    ''' zero width.
    ''' </summary>
    Private _treetabcvisiblewidth As Integer

    ''' <summary>
    ''' Which child area is showing; TreeView means a classic tree view control sits on top of the
    ''' trees list and is what gets measured for height.
    ''' </summary>
    Private Enum ActiveViews As Integer
        Lists = 1
        Functions = 2
        Trees = 3
        TreeView = 4
        Tools = 5
        Layouts = 6
    End Enum
    ''' <summary>
    ''' Both take the constructor's starting height; OrigHeight exposes the first.
    ''' </summary>
    Private _origheight As Integer
    Private _minheight As Integer
    Private _activeview As ActiveViews
    ''' <summary>
    ''' Last size passed to HandleContainerSize; content fitting never makes the pane shorter than
    ''' this height.
    ''' </summary>
    Private _containersize As Drawing.Size

    ''' <summary>
    ''' Re-entry guard for the missing-accounts picker, held for the duration of one query run.
    ''' </summary>
    Private mblnMissingAccountsBusy As Boolean = False

    ''' <summary>
    ''' Raised after the user picks another company, with the pane as sender and Nothing as args.
    ''' </summary>
    Public Event CompanyChanged As EventHandler

    Public Event ReportTreesChanged()
    Public Event ViewChanged()
    Public Event BeforeSetHeightNeededForGoodViewing()
    Public Event AfterSetHeightNeededForGoodViewing()
    Public Event ErrorOccurred(ex As Exception)

    ''' <summary>
    ''' Builds the initial tab order Layouts, Lists, Functions, ReportingTrees, Tools, with the
    ''' ellipsis tab last. It records the trees tab width and the first tab position before any
    ''' layout moves them, then opens the layouts view.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        InitializeComponent()

        _tabstack.Push(lblLayoutsTab)

        _ll.AddFirst(New LinkedListNode(Of Label)(lblLayoutsTab))
        _ll.AddAfter(_ll.Last, New LinkedListNode(Of Label)(lblListsTab))
        _ll.AddAfter(_ll.Last, New LinkedListNode(Of Label)(lblFunctionsTab))
        _ll.AddAfter(_ll.Last, New LinkedListNode(Of Label)(lblReportingTreesTab))
        _ll.AddAfter(_ll.Last, New LinkedListNode(Of Label)(lblToolsTab))
        _ll.AddAfter(_ll.Last, New LinkedListNode(Of Label)(lblEllipsisTab))

        ' Captured here, before SetReportingTreesEnabled can set the width to zero.
        _treetabcvisiblewidth = lblReportingTreesTab.Width


        mintFirstTabLeft = lblLayoutsTab.Left

        ' Fixed starting height; HandleContainerSize replaces it once the host reports its real
        ' size.
        Me.Height = 500
        _origheight = Me.Height
        _minheight = Me.Height

        ' Sets the view, colours and tab layout; the ViewChanged raised inside reaches no handler
        ' because none can be attached during construction.
        ShowLayouts()

        metcboCompanies.HoverColor = Color.FromArgb(0, 190, 27)


        'Dev18586: No reporting tree selection button. 2/6/2015
        AddHandler Me.ReportingTrees.ReportTreeSelected, AddressOf ReportingTrees_ReportTreeSelected

    End Sub


    ''' <summary>
    ''' Starting height fixed at 500 in the constructor.
    ''' </summary>
    Friend ReadOnly Property OrigHeight As Integer
        Get
            Return _origheight
        End Get
    End Property

    ''' <summary>
    ''' Called when the hosting container resizes. It closes the overflow list, recomputes which
    ''' tabs overflow, matches the pane height to the container and re-anchors the three slide
    ''' panels to the new bottom edge.
    ''' </summary>
    Friend Sub HandleContainerSize(size As Drawing.Size)

        lbEllipsisListBox.Visible = False
        HandleEllipsisBehaviour()

        _containersize = size

        Me.Height = size.Height

        ' Brings the top heading back into view after the height change.
        Me.ScrollControlIntoView(lblFinancialsHeading)

        ' A slid-in panel sits flush with the bottom edge and a slid-out one is parked just below
        ' it. Example: height 600 and panel height 80 give Top 520 when shown and 600 when hidden.
        If metpgbProgress.GetSlideState = MetroStyleProgressPanel.SlideStates.SlidedIn Then
            metpgbProgress.Top = size.Height - metpgbProgress.Height
        Else
            metpgbProgress.Top = size.Height
        End If

        If meterrError.GetSlideState = MetroStyleErrorPanel.SlideStates.SlidedIn Then
            meterrError.Top = size.Height - meterrError.Height
        Else
            meterrError.Top = size.Height
        End If

        If metnotMissingAccounts.GetSlideState = MetroStyleNotificationPanel.SlideStates.SlidedIn Then
            metnotMissingAccounts.Top = size.Height - metnotMissingAccounts.Height
        Else
            metnotMissingAccounts.Top = size.Height
        End If


        metcboCompanies.RefreshForResize()
        ' Runs last, so the content check compares against the container size stored above.
        SetHeightNeededForGoodViewing()


    End Sub

    ''' <summary>
    ''' Decides whether the tabs overflow the pane. If they do, it shows the ellipsis tab over the
    ''' right end and lists the tabs it covers. The ellipsis appears when the total width of the
    ''' real tabs, less half the width of the rightmost one, reaches the pane width minus 50.
    ''' </summary>
    Private Sub HandleEllipsisBehaviour()

        Dim linewidth As Integer = Me.Width - lblEllipsisTab.Width

        Dim accumulative, topdowncount As Integer

        accumulative = 0

        Dim currentlabel As Label
        Dim ellipsisVisible As Boolean = False

        lblEllipsisTab.Visible = False
        ' Sums every real tab, including the leading active one; a tab hidden with zero width adds
        ' nothing.
        For Each currentlabel In _ll
            If currentlabel IsNot lblEllipsisTab Then
                accumulative = accumulative + currentlabel.Width
            End If
        Next

        topdowncount = _ll.Count

        ' Example: five tabs 100 wide give 500, and subtracting half the rightmost (50) gives 450.
        ' In a pane 400 wide, 450 >= 350, so the ellipsis is shown. Index count-2 is the rightmost
        ' real tab because ShiftTabsLeft keeps the ellipsis last.
        If accumulative - ((_ll(topdowncount - 2).Width * 5) / 10) >= Me.Width - 50 Then
            lblEllipsisTab.BringToFront()
            lblEllipsisTab.Visible = True

            ' An oversized label placed 50 pixels from the right edge and brought to the front
            ' covers whatever tabs lie under it; this method does not move or hide the tabs
            ' themselves.
            lblEllipsisTab.Size = New Size(10000, 40)
            lblEllipsisTab.Location = New Point(Me.Width - 50, 20)

            _llRemoved.Clear()

            Dim pointer As Integer
            ' Walks from the rightmost real tab leftwards and lists a tab whenever dropping its
            ' width still leaves the total at or above the limit. Continuing the example: 500 -
            ' 100 = 400 >= 350 lists the rightmost tab and leaves 400. The next test, 300 >= 350,
            ' fails, as do the rest, so one tab is listed.
            For pointer = topdowncount - 2 To 0 Step -1
                If accumulative - _ll(pointer).Width >= Me.Width - 50 Then
                    If Not _llRemoved.Contains(_ll(pointer)) Then
                        _llRemoved.AddLast(_ll(pointer))
                    End If
                    accumulative = accumulative - _ll(pointer).Width
                End If
            Next

        Else
            lblEllipsisTab.Visible = False

        End If

    End Sub

    ''' <summary>
    ''' Places tabs left to right in _ll order from mintFirstTabLeft, each overlapping the previous
    ''' one by 7 pixels, then re-evaluates overflow. Example: a first tab at 10 with width 80 puts
    ''' the next at 83, and a zero-width tab puts the following one 7 pixels left of its own
    ''' position.
    ''' </summary>
    Private Sub RefreshHeaderTabs()

        '####################################
        '
        ' This method refreshes the tabs with
        ' the correct data directly related
        '
        '####################################

        Dim CurrentLeft As Integer = mintFirstTabLeft

        Dim tb As LinkedListNode(Of Label) = _ll.First
        Do While tb IsNot Nothing

            tb.Value.Left = CurrentLeft
            CurrentLeft = CurrentLeft + (tb.Value.Width - 7)

            tb = tb.Next
        Loop

        HandleEllipsisBehaviour()

    End Sub

    ''' <summary>
    ''' Rotates _ll so the given tab leads, keeping the others in relative order, then moves the
    ''' ellipsis tab back to the end. Example: Layouts, Lists, Functions, Trees, Tools, ellipsis
    ''' shifted to Functions rotates to Functions, Trees, Tools, ellipsis, Layouts, Lists. Moving
    ''' the ellipsis then gives Functions, Trees, Tools, Layouts, Lists, ellipsis.
    ''' </summary>
    Private Sub ShiftTabsLeft(until As Label)

        ' The membership check keeps the rotation loop from spinning forever on a label that is
        ' not in the list.
        If _ll.First.Value IsNot until AndAlso _ll.Contains(until) Then
            While _ll.First.Value IsNot until
                Dim thefirst = _ll.First
                _ll.RemoveFirst()
                _ll.AddLast(thefirst)
            End While
        End If

        ' Removing and re-adding puts the ellipsis last even when the rotation carried it into the
        ' middle.
        _ll.Remove(lblEllipsisTab)
        _ll.AddLast(lblEllipsisTab)

        HandleEllipsisBehaviour()
    End Sub

    ''' <summary>
    ''' Each Show method follows one order: record the view, repaint the tab colours, show only its
    ''' own child area and buttons, and rotate its tab to the front. It then re-lays the tabs, grows
    ''' the pane if the content needs it, and raises ViewChanged. ShiftTabsLeft must come before
    ''' RefreshHeaderTabs so the positions follow the new order.
    ''' </summary>
    Private Sub ShowLayouts()

        _activeview = ActiveViews.Layouts

        lblLayoutsTab.ForeColor = _tabactivecolor
        lblListsTab.ForeColor = _tabinactivecolor
        lblFunctionsTab.ForeColor = _tabinactivecolor
        lblReportingTreesTab.ForeColor = _tabinactivecolor
        lblToolsTab.ForeColor = _tabinactivecolor
        lblEllipsisTab.ForeColor = _tabinactivecolor

        'Dev18586: No reporting tree selection button. 2/6/2015
        Lists.Visible = False
        Functions.Visible = False
        ReportingTrees.Visible = False
        Layouts.Visible = True

        ' The layouts view alone shows the manage-layouts button.
        cmdManageLayouts.Visible = True
        cmdManageTrees.Visible = False
        metcboCompanies.Visible = False
        lbEllipsisListBox.Visible = False
        lblMissingAccountsHeading.Visible = False
        metddlMissingAccountsQueryType.Visible = False
        cmdManageLayouts.Visible = True
        cmdAllSheets.Visible = False
        cmdCurrentSheet.Visible = False

        ShiftTabsLeft(lblLayoutsTab)
        RefreshHeaderTabs()
        SetHeightNeededForGoodViewing()
        HandleEllipsisBehaviour()

        RaiseEvent ViewChanged()

    End Sub

    ''' <summary>
    ''' The lists view is the only one that shows the company picker.
    ''' </summary>
    Private Sub ShowLists()

        _activeview = ActiveViews.Lists

        lblListsTab.ForeColor = _tabactivecolor
        lblFunctionsTab.ForeColor = _tabinactivecolor
        lblReportingTreesTab.ForeColor = _tabinactivecolor
        lblToolsTab.ForeColor = _tabinactivecolor
        lblLayoutsTab.ForeColor = _tabinactivecolor
        lblEllipsisTab.ForeColor = _tabinactivecolor

        'Dev18586: No reporting tree selection button. 2/6/2015
        Lists.Visible = True
        Functions.Visible = False
        ReportingTrees.Visible = False
        Layouts.Visible = False


        cmdManageLayouts.Visible = False
        cmdManageTrees.Visible = False
        metcboCompanies.Visible = True
        lbEllipsisListBox.Visible = False
        lblMissingAccountsHeading.Visible = False
        metddlMissingAccountsQueryType.Visible = False
        cmdAllSheets.Visible = False
        cmdCurrentSheet.Visible = False

        ShiftTabsLeft(lblListsTab)
        RefreshHeaderTabs()
        SetHeightNeededForGoodViewing()
        HandleEllipsisBehaviour()

        RaiseEvent ViewChanged()

    End Sub

    ''' <summary>
    ''' Shows the functions list alone, with no command buttons or pickers.
    ''' </summary>
    Private Sub ShowFunctions()

        _activeview = ActiveViews.Functions

        lblListsTab.ForeColor = _tabinactivecolor
        lblLayoutsTab.ForeColor = _tabinactivecolor
        lblFunctionsTab.ForeColor = _tabactivecolor
        lblReportingTreesTab.ForeColor = _tabinactivecolor
        lblToolsTab.ForeColor = _tabinactivecolor
        lblEllipsisTab.ForeColor = _tabinactivecolor

        'Dev18586: No reporting tree selection button. 2/6/2015
        Lists.Visible = False
        Functions.Visible = True
        ReportingTrees.Visible = False
        Layouts.Visible = False


        cmdManageLayouts.Visible = False
        cmdManageTrees.Visible = False
        metcboCompanies.Visible = False
        lbEllipsisListBox.Visible = False
        lblMissingAccountsHeading.Visible = False
        metddlMissingAccountsQueryType.Visible = False
        cmdAllSheets.Visible = False
        cmdCurrentSheet.Visible = False

        ShiftTabsLeft(lblFunctionsTab)
        RefreshHeaderTabs()
        SetHeightNeededForGoodViewing()
        HandleEllipsisBehaviour()

        RaiseEvent ViewChanged()

    End Sub

    ''' <summary>
    ''' Shows the trees list with the manage-trees button; opening a tree from it later switches
    ''' _activeview to TreeView.
    ''' </summary>
    Private Sub ShowReportingTrees()

        _activeview = ActiveViews.Trees

        lblListsTab.ForeColor = _tabinactivecolor
        lblLayoutsTab.ForeColor = _tabinactivecolor
        lblFunctionsTab.ForeColor = _tabinactivecolor
        lblReportingTreesTab.ForeColor = _tabactivecolor
        lblToolsTab.ForeColor = _tabinactivecolor
        lblEllipsisTab.ForeColor = _tabinactivecolor

        'Dev18586: No reporting tree selection button. 2/6/2015
        Lists.Visible = False
        Functions.Visible = False
        ReportingTrees.Visible = True
        Layouts.Visible = False


        cmdManageLayouts.Visible = False
        cmdManageTrees.Visible = True
        metcboCompanies.Visible = False
        lbEllipsisListBox.Visible = False
        lblMissingAccountsHeading.Visible = False
        metddlMissingAccountsQueryType.Visible = False
        cmdAllSheets.Visible = False
        cmdCurrentSheet.Visible = False

        ShiftTabsLeft(lblReportingTreesTab)
        RefreshHeaderTabs()
        SetHeightNeededForGoodViewing()
        HandleEllipsisBehaviour()

        RaiseEvent ViewChanged()

    End Sub

    ''' <summary>
    ''' The tools view hides all four lists and shows the missing-accounts heading, picker and both
    ''' sheet buttons. Because SetHeightNeededForGoodViewing sets no required height for this view,
    ''' the pane keeps its current height.
    ''' </summary>
    Private Sub ShowTools()

        _activeview = ActiveViews.Tools

        lblListsTab.ForeColor = _tabinactivecolor
        lblFunctionsTab.ForeColor = _tabinactivecolor
        lblReportingTreesTab.ForeColor = _tabinactivecolor
        lblLayoutsTab.ForeColor = _tabinactivecolor
        lblToolsTab.ForeColor = _tabactivecolor
        lblEllipsisTab.ForeColor = _tabinactivecolor

        'Dev18586: No reporting tree selection button. 2/6/2015
        Lists.Visible = False
        Functions.Visible = False
        ReportingTrees.Visible = False
        Layouts.Visible = False


        cmdManageLayouts.Visible = False
        cmdManageTrees.Visible = False
        metcboCompanies.Visible = False
        lbEllipsisListBox.Visible = False
        lblMissingAccountsHeading.Visible = True
        metddlMissingAccountsQueryType.Visible = True
        cmdAllSheets.Visible = True
        cmdCurrentSheet.Visible = True

        ShiftTabsLeft(lblToolsTab)
        RefreshHeaderTabs()
        SetHeightNeededForGoodViewing()
        HandleEllipsisBehaviour()

        RaiseEvent ViewChanged()

    End Sub

    ''' <summary>
    ''' Opens the overflow list without changing _activeview, so the current child area stays
    ''' underneath, and every tab is painted inactive. The list is 20 pixels per covered tab plus
    ''' 10; two covered tabs give a height of 50.
    ''' </summary>
    Private Sub ShowEllipsis()

        lblListsTab.ForeColor = _tabinactivecolor
        lblFunctionsTab.ForeColor = _tabinactivecolor
        lblReportingTreesTab.ForeColor = _tabinactivecolor
        lblToolsTab.ForeColor = _tabinactivecolor
        lblLayoutsTab.ForeColor = _tabinactivecolor
        lblEllipsisTab.ForeColor = _tabinactivecolor

        lbEllipsisListBox.Visible = True
        lbEllipsisListBox.Items.Clear()

        ' Placed near the right edge, below the ellipsis tab.
        lbEllipsisListBox.Location = New Point(Me.Width - 80, 60)
        lbEllipsisListBox.Size = New Size(120, (_llRemoved.Count * 20) + 10)

        Dim lbl As Label
        For Each lbl In _llRemoved
            lbEllipsisListBox.Items.Add(lbl.Text)
        Next

        lbEllipsisListBox.BringToFront()

        RaiseEvent ViewChanged()

    End Sub

    ''' <summary>
    ''' Owner-draws overflow entries in gray text. A selected entry is redrawn as unselected on a
    ''' light gray background, so the system highlight is not used. Any failure is reported through
    ''' ErrorOccurred.
    ''' </summary>
    Private Sub lbEllipsisDrawItem(sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles lbEllipsisListBox.DrawItem

        Try

            If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
                ' A new args object is built because the state and back colour cannot be changed
                ' on the existing one; Xor clears only the Selected flag.
                e = New DrawItemEventArgs(e.Graphics, e.Font, e.Bounds, e.Index, e.State Xor DrawItemState.Selected, e.ForeColor, Color.LightGray)
            End If

            e.DrawBackground()
            e.Graphics.DrawString(lbEllipsisListBox.Items(e.Index), e.Font, Brushes.Gray, e.Bounds, StringFormat.GenericDefault)

            e.DrawFocusRectangle()

            'Dev18697: Company Changes Update the tool pane as on 10/22/2014
            metcboCompanies.HandleMaybeClickAway()
            metddlMissingAccountsQueryType.HandleMaybeClickAway()

        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Adds extra height to each overflow entry: 14 pixels when its text splits into more than two
    ''' parts on dots, otherwise 7. Example: "A.B.C" splits into three parts and gets 14, while
    ''' "A.B" gets 7.
    ''' </summary>
    Private Sub lbEllipsisListBox_MeasureItem(sender As Object, e As System.Windows.Forms.MeasureItemEventArgs) Handles lbEllipsisListBox.MeasureItem

        Dim listBox As ListBox = CType(sender, ListBox)
        Dim strText As String = listBox.Items(e.Index)
        Dim arrText() As String = strText.Split(".")
        If arrText.Length > 2 Then
            e.ItemHeight += 7 * 2
        Else
            e.ItemHeight += 7
        End If

    End Sub

    ''' <summary>
    ''' Maps the chosen overflow entry back to its tab by comparing it with the tab captions, so
    ''' captions must differ for the right view to open. A value that matches no caption reopens the
    ''' overflow list.
    ''' </summary>
    Private Sub lbEllipsisListBox_SelectedValueChanged(sender As Object, e As EventArgs) Handles lbEllipsisListBox.SelectedValueChanged

        Try

            'Dev18586: No reporting tree selection button. 2/6/2015
            Dim selectedtext As Object = lbEllipsisListBox.SelectedItem

            ' selectedtext is an Object, so this equality is resolved at run time as a comparison
            ' with the caption string.
            If selectedtext = lblLayoutsTab.Text Then
                ShowLayouts()
            ElseIf selectedtext = lblFunctionsTab.Text Then
                ShowFunctions()
            ElseIf selectedtext = lblListsTab.Text Then
                ShowLists()
            ElseIf selectedtext = lblReportingTreesTab.Text Then
                ShowReportingTrees()
            ElseIf selectedtext = lblToolsTab.Text Then
                ShowTools()
            Else
                ShowEllipsis()
            End If

            'Dev18697: Company Changes Update the tool pane as on 10/22/2014
            metcboCompanies.HandleMaybeClickAway()
            metddlMissingAccountsQueryType.HandleMaybeClickAway()
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Tab click handlers switch the view, then let the pickers react to a click outside them; the
    ''' tools and ellipsis handlers skip the company picker.
    ''' </summary>
    Private Sub lblLayoutsTab_Click(sender As Object, e As EventArgs) Handles lblLayoutsTab.Click
        Try
            ShowLayouts()
            metcboCompanies.HandleMaybeClickAway()
            metddlMissingAccountsQueryType.HandleMaybeClickAway()
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try
    End Sub

    Private Sub lblListsTab_Click(sender As Object, e As EventArgs) Handles lblListsTab.Click
        Try
            ShowLists()
            metcboCompanies.HandleMaybeClickAway()
            metddlMissingAccountsQueryType.HandleMaybeClickAway()
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try
    End Sub

    Private Sub lblFunctionsTab_Click(sender As Object, e As EventArgs) Handles lblFunctionsTab.Click
        Try
            ShowFunctions()
            metcboCompanies.HandleMaybeClickAway()
            metddlMissingAccountsQueryType.HandleMaybeClickAway()
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try
    End Sub

    Private Sub lblToolsTab_Click(sender As Object, e As EventArgs) Handles lblToolsTab.Click
        Try
            ShowTools()
            metddlMissingAccountsQueryType.HandleMaybeClickAway()
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try
    End Sub

    Private Sub lblReportingTreesTab_Click(sender As Object, e As EventArgs) Handles lblReportingTreesTab.Click
        Try
            ShowReportingTrees()
            metcboCompanies.HandleMaybeClickAway()
            metddlMissingAccountsQueryType.HandleMaybeClickAway()
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try
    End Sub

    Private Sub lblEllipsisTab_Click(sender As Object, e As EventArgs) Handles lblEllipsisTab.Click
        Try
            ShowEllipsis()
            metddlMissingAccountsQueryType.HandleMaybeClickAway()
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try
    End Sub


    'Dev19504: HOTFIX 7.3.1: Refresh Financial's report tree again based on selected company and preserve report settings(if GL) - 6/12/2016
    Public ReadOnly Property SelectedCompany As String
        Get
            Return mstrSelectedCompany
        End Get
    End Property


    ''' <summary>
    ''' Fills the missing-accounts picker with the current-sheet and all-sheets options; run it
    ''' after Initialise, which loads both texts.
    ''' </summary>
    Public Sub InitMissingAccountsDropDown()
        metddlMissingAccountsQueryType.Items.Clear()
        metddlMissingAccountsQueryType.Items.Add(mstrCurrentSheetText)
        metddlMissingAccountsQueryType.Items.Add(mstrAllSheetsText)
    End Sub

    ''' <summary>
    ''' Stores the company directly rather than through the picker's selection handler, then
    ''' rebuilds the item list and refreshes the picker.
    ''' </summary>
    Public Sub SetCompaniesDropDown(selectedCompany As String, companiesList As List(Of String))
        metcboCompanies.SelectedText = selectedCompany
        mstrSelectedCompany = selectedCompany

        metcboCompanies.Items.Clear()
        For Each company In companiesList
            metcboCompanies.Items.Add(company)
        Next

        metcboCompanies.RefreshForItems()
    End Sub

    ''' <summary>
    ''' Reads the company back from the picker text. The event carries no data, so listeners must
    ''' read SelectedCompany.
    ''' </summary>
    Private Sub metcboCompanies_SelectionChanged(sender As Object, e As EventArgs) Handles metcboCompanies.SelectionChanged
        Try
            mstrSelectedCompany = metcboCompanies.SelectedText

            RaiseEvent CompanyChanged(Me, Nothing)
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the query matching the chosen option, then resets the picker to its heading. The busy
    ''' flag makes any SelectionChanged raised during a run return at once, including one raised by
    ''' resetting the text; Finally clears the flag even when a query fails.
    ''' </summary>
    Private Sub metddlMissingAccountsQueryType_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles metddlMissingAccountsQueryType.SelectionChanged
        ' was there a collection order already running, ignore it.
        If mblnMissingAccountsBusy Then
            Exit Sub
        End If
        Try
            mblnMissingAccountsBusy = True
            ' get the selection text before clearing the drop down picker (for the Busy message)
            Dim selection As String = metddlMissingAccountsQueryType.SelectedText
            ' The heading matches neither option text, so a nested selection event started by this
            ' assignment would run no query.
            metddlMissingAccountsQueryType.SelectedText = StringResourceTable.GetStringByResourceID("LABEL_TASKPANE_MISSING_ACCOUNTS_DROPDOWNHEADING")
            If selection = mstrCurrentSheetText Then
                ThisAddIn.DetermineAccountsUsedInFormulasInCurrentWorksheet()
            ElseIf selection = mstrAllSheetsText Then
                ThisAddIn.DetermineAccountsUsedInFormulasInWorkBook()
            End If
        Catch ex As System.Exception
            RaiseEvent ErrorOccurred(ex)
        Finally
            mblnMissingAccountsBusy = False
        End Try
    End Sub

    Public Sub ClearLayoutsList()
        'Dev18586: No reporting tree selection button. 2/6/2015
        Layouts.ClearList()
    End Sub

    Public Sub ClearListsList()
        'Dev18586: No reporting tree selection button. 2/6/2015
        Lists.ClearList()
    End Sub

    Public Sub ClearFunctionsList()
        'Dev18586: No reporting tree selection button. 2/6/2015
        Functions.ClearList()
    End Sub

    ''' <summary>
    ''' Thin pass-throughs to the child list controls; row numbering follows those controls.
    ''' </summary>
    Public Sub AddLayoutsListItem(listItemText As String)
        Layouts.AddRow(listItemText)
    End Sub

    Public Sub AddListsListItem(listItemText As String)
        Lists.AddRow(listItemText)
    End Sub

    Public Sub AddFunctionsListItem(listItemText As String)
        Functions.AddRow(listItemText)
    End Sub

    Public Sub SetLayoutsRowDragData(rowNumber As Integer, dragData As String)
        Layouts.SetLayoutsRowDragData(rowNumber, dragData)
    End Sub

    ''' <summary>
    ''' Missing-accounts drag data goes to the lists control.
    ''' </summary>
    Public Sub SetMissingAccountsRowDragData(rowNumber As Integer, dragData As String)
        Lists.SetMissingAccountsRowDragData(rowNumber, dragData)
    End Sub

    Public Sub SetListsRowDragData(rowNumber As Integer, dragData As String)
        Lists.SetListsRowDragData(rowNumber, dragData)
    End Sub

    Public Sub SetFunctionsRowDragData(rowNumber As Integer, dragData As String)
        Functions.SetFunctionsRowDragData(rowNumber, dragData)
    End Sub

    ''' <summary>
    ''' Stores the trees folder and reloads the trees list from it and the active workbook; mobjXL
    ''' is dereferenced here, so SetExcelInstance must already have been called.
    ''' </summary>
    Public Sub SetReportingTreesPath(treesPath As String)
        'Dev18688: Creating Trees in workbook will not work
        ' store the tree files path for use later
        mstrReportingTreeFilesPath = treesPath

        'Dev18586: No reporting tree selection button. 2/6/2015
        ReportingTrees.LoadTrees(mstrReportingTreeFilesPath, mobjXL.ActiveWorkbook)
    End Sub

    Public Sub SetReportingTreesConfigInstance(treeConfigInstance As IReportingTreeConfiguration)
        'Dev18586: No reporting tree selection button. 2/6/2015
        ReportingTrees.SetReportingTreeConfigInstance(treeConfigInstance)
    End Sub

    ''' <summary>
    ''' Grows the pane so the active child area fits. The required height is the child's Top plus
    ''' its full-view height, raised to at least the container height. The pane only ever grows; -1
    ''' means no measured view, as for Tools, and leaves the height alone.
    ''' </summary>
    Friend Sub SetHeightNeededForGoodViewing()

        Dim heightrequired As Integer = -1

        If _activeview = ActiveViews.Trees Then
            heightrequired = ReportingTrees.Top + ReportingTrees.GetHeightRequiredForFullView

        ElseIf _activeview = ActiveViews.Functions Then
            heightrequired = Functions.Top + Functions.GetHeightRequiredForFullView

        ElseIf _activeview = ActiveViews.Lists Then
            heightrequired = Lists.Top + Lists.GetHeightRequiredForFullView

        ElseIf _activeview = ActiveViews.Layouts Then
            heightrequired = Layouts.Top + Layouts.GetHeightRequiredForFullView

        ElseIf _activeview = ActiveViews.TreeView Then

            ' In the tree view case it measures the tree view controls found directly on the pane,
            ' using their own height without adding Top. If both kinds are present, the classic
            ' one wins because it is checked second.
            Dim reporttreeviewmetrostylecontrols As New List(Of IntelligenceReportingTreeView)
            Dim reporttreeviewclassiccontrols As New List(Of IntelligenceReportingTreeViewClassic)

            For Each cntrl In Me.Controls
                If TypeOf cntrl Is IntelligenceReportingTreeView Then reporttreeviewmetrostylecontrols.Add(cntrl)
            Next

            For Each cntrl In Me.Controls
                If TypeOf cntrl Is IntelligenceReportingTreeViewClassic Then reporttreeviewclassiccontrols.Add(cntrl)
            Next

            If reporttreeviewmetrostylecontrols.Count > 0 Then
                Dim metrostylereporttree As IntelligenceReportingTreeView
                metrostylereporttree = reporttreeviewmetrostylecontrols.Last
                heightrequired = metrostylereporttree.GetHeightRequiredForFullView
            End If

            If reporttreeviewclassiccontrols.Count > 0 Then
                Dim classicreporttree As IntelligenceReportingTreeViewClassic
                classicreporttree = reporttreeviewclassiccontrols.Last
                heightrequired = classicreporttree.GetHeightRequiredForFullView
            End If

        End If

        ' Example: container 500, a list at Top 60 and content 300 give 360, which is raised to
        ' 500. Content 900 gives 960, so a 500-high pane grows to 960, while a taller pane is
        ' never shrunk.
        If heightrequired <> -1 Then

            If heightrequired < _containersize.Height Then heightrequired = _containersize.Height

            If Me.Height < heightrequired Then
                Me.Height = heightrequired
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only stores the folder; it is read when the tree manager controller is created.
    ''' </summary>
    Public Sub SetPublishingDirectivesPath(publishingDirectivesPath As String)
        ' Dev18808: throw error on save of workbook with tree reference
        ' dont delete or move trees during save. 
        mstrPublishingDirectiveFilesPath = publishingDirectivesPath
    End Sub

    ''' <summary>
    ''' Needed before SetReportingTreesPath, before tree selection without a stored folder, and
    ''' before the trees-changed reload, since each reads ActiveWorkbook from this late-bound
    ''' object.
    ''' </summary>
    Public Sub SetExcelInstance(excelApplication As Object)
        mobjXL = excelApplication
    End Sub


    ''' <summary>
    ''' Disabling hides the trees tab by giving it zero width while keeping it in _ll, and closes
    ''' any open classic tree view. Enabling restores the width captured at construction. The tabs
    ''' are re-laid in both cases.
    ''' </summary>
    Public Sub SetReportingTreesEnabled(enabled As Boolean)
        If enabled = True Then
            lblReportingTreesTab.Width = _treetabcvisiblewidth
        Else
            lblReportingTreesTab.Width = 0
            'Dev19338: File Open -  Desktop crash if the file extension of intelligence was changed from .xls to .txt. 
            RemoveReportTreeViewClassic()
        End If
        RefreshHeaderTabs()

    End Sub

    ''' <summary>
    ''' Resets the progress panel to a continuous bar at 0 percent with the start header, and slides
    ''' any error panel away first.
    ''' </summary>
    Friend Sub LoadingProgressStart()
        metpgbProgress.ProgressStyle = ProgressBarStyle.Continuous
        meterrError.SlideOut(False)
        metpgbProgress.ProgressHeader = StringResourceTable.GetStringByResourceID("LABEL_DATALOAD_START")
        metpgbProgress.ProgressHeaderTextColor = Color.FromArgb(73, 75, 80)
        metpgbProgress.ProgressPercent = 0
        metpgbProgress.ProgressStatus = ""
        metpgbProgress.Visible = True
        metpgbProgress.BringToFront()
        ' Processes pending messages so the panel paints before the slide-in starts.
        Application.DoEvents()
        metpgbProgress.SlideIn()
    End Sub

    ''' <summary>
    ''' DoEvents lets the new percentage and status paint between the caller's load steps.
    ''' </summary>
    Friend Sub UpdateLoadingProgress(percentage As Integer, status As String)
        metpgbProgress.ProgressPercent = percentage
        metpgbProgress.ProgressStatus = status
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Shows the completion header in green and holds it for about a second. It then slides the
    ''' panel out and restores the header colour saved on entry, so the next load starts with its
    ''' usual colour.
    ''' </summary>
    Friend Sub LoadingProgressComplete()
        Dim originalcolor As Color = metpgbProgress.ProgressHeaderTextColor
        metpgbProgress.ProgressHeaderTextColor = Color.FromArgb(0, 176, 80)
        metpgbProgress.ProgressHeader = StringResourceTable.GetStringByResourceID("LABEL_DATALOAD_COMPLETE")
        metpgbProgress.ProgressStatus = ""
        Application.DoEvents()

        ' loading complete, leave it for a second before hiding
        Dim timeStart = DateTime.Now()
        ' Spins without processing messages, so the pane neither repaints nor responds until
        ' DateDiff reports one second.
        While DateDiff(DateInterval.Second, timeStart, DateTime.Now) < 1
            ' busy wait
        End While

        metpgbProgress.SlideOut(False)
        metpgbProgress.ProgressHeaderTextColor = originalcolor
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Hides the progress panel and shows a load error. A COM exception contributes its message,
    ''' its inner message and each Data entry on separate lines; out-of-memory uses a resource text;
    ''' anything else uses its own message.
    ''' </summary>
    Friend Sub LoadingProgressError(ex As Exception)

        Dim errormessage As String = ""
        metpgbProgress.SlideOut(False)
        Application.DoEvents()

        If TypeOf ex Is System.Runtime.InteropServices.COMException Then
            ' for COM exceptions, tease out as much extra information as we can
            Dim comEx As System.Runtime.InteropServices.COMException = DirectCast(ex, System.Runtime.InteropServices.COMException)
            errormessage &= comEx.Message
            If comEx.InnerException IsNot Nothing Then errormessage &= vbNewLine & comEx.InnerException.Message
            If comEx.Data IsNot Nothing Then
                ' Each Data entry appears as key:value on a line of its own.
                For i As Integer = 0 To comEx.Data.Count - 1
                    ' DO NOT enforce Windows new lines here, spaces causes the TLA 
                    errormessage &= vbNewLine & comEx.Data.Keys(i).ToString & ":" & comEx.Data.Values(i).ToString
                Next
            End If
        ElseIf TypeOf ex Is System.OutOfMemoryException Then
            ' for OutOfMemoryException, tease out as much extra information as we can
            errormessage = StringResourceTable.GetStringByResourceID("ERR_FUNCTIONERROR_EXCEL_OUTOFMEMORY_MESSAGE", "")
        Else
            errormessage = ex.Message
        End If

        ShowError(StringResourceTable.GetStringByResourceID("LABEL_DATALOAD_ERROR_TITLE"), errormessage)

    End Sub

    ''' <summary>
    ''' Error and notification panels take their texts before sliding in, so they appear already
    ''' filled.
    ''' </summary>
    Friend Sub ShowError(errorHeading As String, errorText As String)
        meterrError.ErrorHeading = errorHeading
        meterrError.ErrorText = errorText
        meterrError.SlideIn()
    End Sub

    Friend Sub ShowMissingAccountsNotification(errorHeading As String, errorText As String)
        metnotMissingAccounts.ErrorHeading = errorHeading
        metnotMissingAccounts.ErrorText = errorText
        metnotMissingAccounts.SlideIn()
    End Sub

    ''' <summary>
    ''' Reuses the progress panel as an indeterminate marquee showing only a heading; HideBusy
    ''' slides it out.
    ''' </summary>
    Friend Sub ShowBusy(busyHeading As String)
        metpgbProgress.ProgressStyle = ProgressBarStyle.Marquee
        metpgbProgress.ProgressHeader = busyHeading
        metpgbProgress.ProgressStatus = ""
        metpgbProgress.ProgressPercent = 0
        metpgbProgress.SlideIn()
    End Sub

    Friend Sub HideBusy()
        metpgbProgress.SlideOut(False)
    End Sub

    ''' <summary>
    ''' Slides all three panels out and loads every localised caption and both option texts. It then
    ''' re-lays the tabs with their new captions.
    ''' </summary>
    Friend Sub Initialise()
        meterrError.SlideOut(True)
        metnotMissingAccounts.SlideOut(True)
        metpgbProgress.SlideOut(True)
        lblLayoutsTab.Text = StringResourceTable.GetStringByResourceID("LABEL_TASKPANE_TAB_LAYOUTS")
        lblListsTab.Text = StringResourceTable.GetStringByResourceID("LABEL_TASKPANE_TAB_LISTS")
        lblFunctionsTab.Text = StringResourceTable.GetStringByResourceID("LABEL_TASKPANE_TAB_FORMULAS")
        lblReportingTreesTab.Text = StringResourceTable.GetStringByResourceID("LABEL_TASKPANE_TAB_TREES")
        lblToolsTab.Text = StringResourceTable.GetStringByResourceID("LABEL_TASKPANE_TAB_TOOLS")
        cmdManageLayouts.Text = StringResourceTable.GetStringByResourceID("LABEL_TASKPANE_BUTTON_MANAGELAYOUTS")
        cmdManageTrees.Text = StringResourceTable.GetStringByResourceID("LABEL_TASKPANE_BUTTON_MANAGETREES")
        lblFinancialsHeading.Text = StringResourceTable.GetStringByResourceID("LABEL_TASKPANE_HEADING")
        ' The ellipsis caption is fixed, not looked up.
        lblEllipsisTab.Text = "..."
        metcboCompanies.ListHeaderText = StringResourceTable.GetStringByResourceID("LABEL_TASKPANE_COMPANY_SELECTOR_DROPDOWNHEADING")
        lblMissingAccountsHeading.Text = StringResourceTable.GetStringByResourceID("LABEL_TASKPANE_MISSING_ACCOUNTS_HEADING")
        ' The picker starts on its heading, the same text it returns to after each query.
        metddlMissingAccountsQueryType.SelectedText = StringResourceTable.GetStringByResourceID("LABEL_TASKPANE_MISSING_ACCOUNTS_DROPDOWNHEADING")
        mstrCurrentSheetText = StringResourceTable.GetStringByResourceID("LABEL_TASKPANE_MISSING_ACCOUNTS_DROPDOWN_CURRENT_SHEET")
        mstrAllSheetsText = StringResourceTable.GetStringByResourceID("LABEL_TASKPANE_MISSING_ACCOUNTS_DROPDOWN_ALL_SHEETS")
        RefreshHeaderTabs()
    End Sub

    ''' <summary>
    ''' Ensures a trailing backslash; null or empty input is returned as given. Example: C:\Trees
    ''' becomes C:\Trees\, and C:\Trees\ is unchanged.
    ''' </summary>
    Private Shared Function WrapPath(path As String) As String
        ' no string, no path
        If String.IsNullOrEmpty(path) Then
            Return path
        End If
        ' already got a backslash on the end? return the string passed in unchanged
        Dim wrappedpath As String = path
        If Not wrappedpath.EndsWith("\") Then
            ' if no backslash, make sure we add one
            wrappedpath &= "\"
        End If
        Return wrappedpath
    End Function

    ''' <summary>
    ''' Appends .tre unless the name already ends with it in any letter case; null or empty yields
    ''' an empty string. Example: Sales gives Sales.tre, and Sales.TRE is returned as is.
    ''' </summary>
    Private Shared Function GetReportTreeFileName(reportTreeName As String) As String
        ' no string, no name
        If String.IsNullOrEmpty(reportTreeName) Then
            Return ""
        End If
        ' already got file extension
        If reportTreeName.EndsWith(".tre", StringComparison.OrdinalIgnoreCase) Then
            Return reportTreeName
        End If
        ' add it, otherwise
        Return (reportTreeName & ".tre")
    End Function

    ''' <summary>
    ''' Builds a tree manager on the stored trees folder when one is set, otherwise on the active
    ''' workbook, which needs mobjXL.
    ''' </summary>
    Private Function GetReportingTreeManager() As Evdavia.NET.ReportTreeInterfaces.ReportTreeManager
        ' make sure we can locate the reporttree based on the saved (once!) tree location
        ' and there may be no workbook at start-up so just use the path to the trees if you need to
        If Not String.IsNullOrEmpty(mstrReportingTreeFilesPath) Then
            Return New Evdavia.NET.ReportTreeInterfaces.ReportTreeManager(mstrReportingTreeFilesPath)
        End If
        Return New Evdavia.NET.ReportTreeInterfaces.ReportTreeManager(mobjXL.ActiveWorkbook)
    End Function

    ''' <summary>
    ''' Opens the selected tree in a classic tree view laid over the whole pane. Any earlier classic
    ''' view is removed first, so at most one exists. A tree name the manager does not know raises a
    ''' localised error, which is reported through ErrorOccurred.
    ''' </summary>
    Private Sub ReportingTrees_ReportTreeSelected(treeName As String)
        Try
            RemoveReportTreeViewClassic()

            Dim reporttreemanager As Evdavia.NET.ReportTreeInterfaces.ReportTreeManager = GetReportingTreeManager()


            If reporttreemanager.DoesTreeExist(treeName) = False Then
                Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_VIEWREPORTTREE_TREE_DOESNT_EXIST", treeName))
            End If

            Dim rpttree As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity = reporttreemanager.GetExistingReportingTree(treeName)

            Dim reptview As New IntelligenceReportingTreeViewClassic

            reptview.SetTree(treeName, rpttree)
            reptview.Width = Me.Width
            reptview.Height = Me.Height
            AddHandler reptview.NavigateAwayFromReportingTreeView, AddressOf reptvw_NavigateAwayFromReportingTreeView
            AddHandler reptview.TreeViewActivity, AddressOf reptvw_TreeViewActivity
            Me.Controls.Add(reptview)
            ' Anchored on every side so it follows later pane resizes.
            reptview.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
            reptview.BringToFront()
            ' With TreeView active, SetHeightNeededForGoodViewing measures this control; the pane
            ' is re-fitted when the control reports activity.
            _activeview = ActiveViews.TreeView

            RaiseEvent ViewChanged()
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Activity in the tree view can change its full-view height, so the pane is fitted again.
    ''' </summary>
    Private Sub reptvw_TreeViewActivity()
        SetHeightNeededForGoodViewing()
    End Sub

    ''' <summary>
    ''' Leaving the tree view returns to the trees list and fits the pane to that list.
    ''' </summary>
    Private Sub reptvw_NavigateAwayFromReportingTreeView()
        RemoveReportTreeViewClassic()
        _activeview = ActiveViews.Trees
        SetHeightNeededForGoodViewing()
    End Sub

    ''' <summary>
    ''' Collects the classic tree views first and removes them afterwards, because removing from
    ''' Controls while enumerating it would change the collection mid-loop. Each removed view is
    ''' disposed. The view returns to Trees and ViewChanged is raised even when nothing was found.
    ''' </summary>
    Private Sub RemoveReportTreeViewClassic()

        Dim treeviews As New List(Of IntelligenceReportingTreeViewClassic)
        For Each cntrl In Me.Controls
            If TypeOf cntrl Is IntelligenceReportingTreeViewClassic Then treeviews.Add(cntrl)
        Next

        For Each treeview As IntelligenceReportingTreeViewClassic In treeviews
            Me.Controls.Remove(treeview)
            treeview.Dispose()
        Next

        _activeview = ActiveViews.Trees
        RaiseEvent ViewChanged()
    End Sub

    ''' <summary>
    ''' Same collect-then-remove pattern for the metro-style tree views.
    ''' </summary>
    Private Sub RemoveReportTreeViewMetroStyle()

        Dim treeviews As New List(Of IntelligenceReportingTreeView)
        For Each cntrl In Me.Controls
            If TypeOf cntrl Is IntelligenceReportingTreeView Then treeviews.Add(cntrl)
        Next

        For Each treeview As IntelligenceReportingTreeView In treeviews
            Me.Controls.Remove(treeview)
        Next

        _activeview = ActiveViews.Trees
        RaiseEvent ViewChanged()
    End Sub

    ''' <summary>
    ''' Asks the bridge client to open layout management. The client reports failure through its
    ''' Error property, so a timeout becomes the add-in's bridge timeout error and any other error
    ''' is rethrown, then reported through ErrorOccurred.
    ''' </summary>
    Private Sub cmdManageLayouts_Click(sender As Object, e As EventArgs) Handles cmdManageLayouts.Click
        Try
            'Dev19000: Remove Classic mode from Excel Functions add-in. -2/16/2016
            Dim rdipcclient As New RDAtoRDBridge.RDIPCClient
            rdipcclient.OpenManageLayouts()
            If rdipcclient.Error IsNot Nothing Then
                If TypeOf rdipcclient.Error Is TimeoutException Then
                    Throw ThisAddIn.GetRDBridgeTimeOutError()
                Else
                    Throw rdipcclient.Error
                End If
            End If

        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Creates the tree manager controller by type name from the UI assembly in this add-in's
    ''' folder, passing the constructor arguments in the order noted above; every call on it is
    ''' late-bound.
    ''' </summary>
    Private Sub cmdManageTrees_Click(sender As Object, e As EventArgs) Handles cmdManageTrees.Click
        Try

            'REFACTORED: 06/22/2015
            ' The UI assembly (Sage.BI.ExcelFunctions.UI) builds on this one, so its controller is made by name from beside it:
            ' (excelApplication, treesFolder, publishingDirectivesFolder, companies, groupsTree, treeConfigInstance, rptDB).
            Dim reporttreectrl As Object = Nothing
            reporttreectrl = Activator.CreateInstance(Reflection.Assembly.LoadFrom(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ThisAddIn).Assembly.Location), "SageBIExcelFunctionsUI.dll")).GetType("Sage.BI.ExcelFunctions.UI.ReportingTreeUIController", True),
                  mobjXL,
                  mstrReportingTreeFilesPath, mstrPublishingDirectiveFilesPath,
                  ThisAddIn.CurrentWBMemStore.Companies, (ThisAddIn.CurrentWBMemStore.Config.ReportingTrees.Type = ReportingTreeConfig.ReportingTreeType.dimensional),
                  ThisAddIn.CurrentWorkbookRDAReportingTreeConfigType,
                  ThisAddIn.CurrentWBMemStore.ReportDB)

            reporttreectrl.SetAccounts(ThisAddIn.CurrentWBMemStore.Accounts)
            reporttreectrl.ShowManagerUI()

            ' Subscribes ReportTreesChangedHandler by name through reflection, so renaming that
            ' method fails only at run time; the subscription is made after ShowManagerUI returns.
            Dim evtTreesChanged As Reflection.EventInfo = reporttreectrl.GetType().GetEvent("TreesChanged")
            evtTreesChanged.AddEventHandler(reporttreectrl, [Delegate].CreateDelegate(evtTreesChanged.EventHandlerType, Me, "ReportTreesChangedHandler"))
            ' Each click adds another controller to the list.
            _reporttreecontrollers.Add(reporttreectrl)

        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same queries as the missing-accounts picker options, started from the tools buttons.
    ''' </summary>
    Private Sub cmdCurrentSheet_Click(sender As Object, e As EventArgs) Handles cmdCurrentSheet.Click
        Try
            ThisAddIn.DetermineAccountsUsedInFormulasInCurrentWorksheet()
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try
    End Sub

    Private Sub cmdAllSheets_Click(sender As Object, e As EventArgs) Handles cmdAllSheets.Click
        Try
            ThisAddIn.DetermineAccountsUsedInFormulasInWorkBook()
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the trees list from the stored folder and the active workbook, then passes the
    ''' change on to the pane's own listeners.
    ''' </summary>
    Private Sub ReportTreesChangedHandler()
        Try
            ReportingTrees.LoadTrees(mstrReportingTreeFilesPath, mobjXL.ActiveWorkbook)
            RaiseEvent ReportTreesChanged()
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hover feedback: white text while the pointer is over a command button, black once it leaves.
    ''' </summary>
    Private Sub cmdManageLayouts_MouseEnter(sender As Object, e As EventArgs) Handles cmdManageLayouts.MouseEnter
        cmdManageLayouts.ForeColor = Color.White
    End Sub

    Private Sub cmdManageLayouts_MouseLeave(sender As Object, e As EventArgs) Handles cmdManageLayouts.MouseLeave
        cmdManageLayouts.ForeColor = Color.Black
    End Sub

    Private Sub cmdManageTrees_MouseEnter(sender As Object, e As EventArgs) Handles cmdManageTrees.MouseEnter
        cmdManageTrees.ForeColor = Color.White
    End Sub

    Private Sub cmdManageTrees_MouseLeave(sender As Object, e As EventArgs) Handles cmdManageTrees.MouseLeave
        cmdManageTrees.ForeColor = Color.Black
    End Sub

    Private Sub cmdAllSheets_MouseEnter(sender As Object, e As EventArgs) Handles cmdAllSheets.MouseEnter
        cmdAllSheets.ForeColor = Color.White
    End Sub

    Private Sub cmdAllSheets_MouseLeave(sender As Object, e As EventArgs) Handles cmdAllSheets.MouseLeave
        cmdAllSheets.ForeColor = Color.Black
    End Sub

    Private Sub cmdCurrentSheet_MouseEnter(sender As Object, e As EventArgs) Handles cmdCurrentSheet.MouseEnter
        cmdCurrentSheet.ForeColor = Color.White
    End Sub

    Private Sub cmdCurrentSheet_MouseLeave(sender As Object, e As EventArgs) Handles cmdCurrentSheet.MouseLeave
        cmdCurrentSheet.ForeColor = Color.Black
    End Sub


    ''' <summary>
    ''' Clicks on the pane background, lists, layouts or heading let both pickers react to a click
    ''' outside them.
    ''' </summary>
    Private Sub IntelligenceTaskPaneWinPhoneStyle_Click(sender As Object, e As EventArgs) Handles Me.Click

        Try
            'Dev18697: Company Changes Update the tool pane as on 10/22/2014
            metcboCompanies.HandleMaybeClickAway()
            metddlMissingAccountsQueryType.HandleMaybeClickAway()
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try

    End Sub

    Private Sub Lists_Click(sender As Object, e As EventArgs) Handles Lists.Click

        Try
            'Dev18697: Company Changes Update the tool pane as on 10/22/2014
            metcboCompanies.HandleMaybeClickAway()
            metddlMissingAccountsQueryType.HandleMaybeClickAway()
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try

    End Sub

    Private Sub Layouts_Click(sender As Object, e As EventArgs) Handles Layouts.Click

        Try
            'Dev18697: Company Changes Update the tool pane as on 10/22/2014
            metcboCompanies.HandleMaybeClickAway()
            metddlMissingAccountsQueryType.HandleMaybeClickAway()
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try

    End Sub

    Private Sub lblFinancialsHeading_Click(sender As Object, e As EventArgs) Handles lblFinancialsHeading.Click

        Try
            'Dev18697: Company Changes Update the tool pane as on 10/22/2014
            metcboCompanies.HandleMaybeClickAway()
            metddlMissingAccountsQueryType.HandleMaybeClickAway()
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex)
        End Try

    End Sub

    Private Sub IntelligenceTaskPaneWinPhoneStyle_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

    Private Sub IntelligenceTaskPaneWinPhoneStyle_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp

    End Sub


    ''' <summary>
    ''' Only the missing-accounts picker is notified here.
    ''' </summary>
    Private Sub lblMissingAccountsHeading_Click(sender As Object, e As EventArgs) Handles lblMissingAccountsHeading.Click
        metddlMissingAccountsQueryType.HandleMaybeClickAway()
    End Sub

End Class
