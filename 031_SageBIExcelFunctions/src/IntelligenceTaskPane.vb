''' <summary>
''' A task pane control that offers a company drop-down, two lists of draggable rows for account
''' lists and balance functions, and a hover-styled Manage Account Sets button. It also provides
''' slide-in progress and error panels. The parent fills the drop-down with SetCompaniesDropDown,
''' reads SelectedCompany after CompanyChanged fires, and attaches drag text to rows through the
''' enum-indexed setters. A load is expected to run LoadingProgressStart, then any number of
''' UpdateLoadingProgress calls, and end with LoadingProgressComplete or LoadingProgressError.
''' Repeated DoEvents calls let the pane repaint while that work runs on the UI thread.
''' </summary>
Friend Class IntelligenceTaskPane
    ''' <summary>
    ''' Backing field for SelectedCompany, written both by SetCompaniesDropDown and by a user
    ''' selection in the combo.
    ''' </summary>
    Private mstrSelectedCompany As String
    'define an event to be used from parent to get data from the control
    Public Event CompanyChanged As EventHandler
    ''' <summary>
    ''' The button's starting colours are captured in the constructor so that MouseLeave can undo
    ''' the hard-coded hover colours.
    ''' </summary>
    Private mclrAccSetButtonBackColor As Drawing.Color
    Private mclrAccSetButtonTextColor As Drawing.Color

    ''' <summary>
    ''' Values are row indices, so they must match the order of the AddRow calls in the constructor.
    ''' </summary>
    Public Enum ListsRows
        AccountCategories = 0
        AccountGroups = 1
        AccountTypes = 2
        BudgetCodes = 3
        MainAccounts = 4
        Accounts = 5
    End Enum

    ''' <summary>
    ''' Row indices for metlstFunctions, in AddRow order; ActualMTD is the row captioned "Actual"
    ''' and BudgetMTD is the row captioned "Budget".
    ''' </summary>
    Public Enum FunctionsRows
        OpeningBalance = 0
        ActualMTD = 1
        ActualYTD = 2
        BudgetMTD = 3
        BudgetYTD = 4
    End Enum

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Try
            'set up button styles
            metcboCompanies.HoverColor = Color.FromArgb(0, 190, 27)

            ' The list's colours are taken from its heading label so the list and heading stay
            ' matched if the designer colour changes.
            metlstLists.ScrollBarColor = Me.lblListsHeading.ForeColor

            metlstLists.RowBorderColor = Me.lblListsHeading.ForeColor
            metlstLists.RowTextColor = Me.lblListsHeading.ForeColor
            metlstLists.RowMouseHoverColor = Color.FromArgb(0, 190, 27)
            metlstLists.BorderColor = Me.lblListsHeading.ForeColor
            metlstLists.RowCursor = Cursors.Hand
            metlstLists.NoBorder = True
            ' Each row gets a new GUID as its second argument and empty drag data, which
            ' SetListsRowDragData fills in later.
            metlstLists.AddRow("Account Categories", System.Guid.NewGuid.ToString(), "", False)
            metlstLists.AddRow("Account Groups", System.Guid.NewGuid.ToString(), "", False)
            metlstLists.AddRow("Account Types", System.Guid.NewGuid.ToString(), "", False)
            metlstLists.AddRow("Budget Codes", System.Guid.NewGuid.ToString(), "", False)
            metlstLists.AddRow("Main Accounts", System.Guid.NewGuid.ToString(), "", False)
            metlstLists.AddRow("Accounts", System.Guid.NewGuid.ToString(), "", False)

            metlstFunctions.ScrollBarColor = Me.lblFunctionsHeading.ForeColor
            metlstFunctions.RowBorderColor = Me.lblFunctionsHeading.ForeColor
            metlstFunctions.RowTextColor = Me.lblFunctionsHeading.ForeColor
            metlstFunctions.RowCursor = Cursors.Hand
            metlstFunctions.RowMouseHoverColor = Color.FromArgb(45, 136, 239)
            metlstFunctions.BorderColor = Me.lblFunctionsHeading.ForeColor
            metlstFunctions.NoBorder = True

            metlstFunctions.AddRow("Opening Balance", System.Guid.NewGuid.ToString(), "", False)
            metlstFunctions.AddRow("Actual", System.Guid.NewGuid.ToString(), "", False)
            metlstFunctions.AddRow("Actual YTD", System.Guid.NewGuid.ToString(), "", False)
            metlstFunctions.AddRow("Budget", System.Guid.NewGuid.ToString(), "", False)
            metlstFunctions.AddRow("Budget YTD", System.Guid.NewGuid.ToString(), "", False)

            'end of button styles
        Catch ex As Exception
            ' A styling failure is only reported, and the control is still constructed.
            MsgBox(ex.Message)
        Finally
            ' This runs in Finally so the original button colours are recorded even if list setup
            ' throws part way.
            mclrAccSetButtonBackColor = cmdManageAccountSets.BackColor
            mclrAccSetButtonTextColor = cmdManageAccountSets.ForeColor
        End Try

    End Sub

    Public ReadOnly Property SelectedCompany() As String
        Get
            Return mstrSelectedCompany
        End Get
    End Property

    Public Sub SetCompaniesDropDown(ByVal selectedCompany As String, ByVal companiesList As List(Of String))
        ' The field is assigned from the argument rather than read back from the combo, so
        ' SelectedCompany matches what the caller passed in.
        metcboCompanies.SelectedText = selectedCompany
        mstrSelectedCompany = selectedCompany

        metcboCompanies.Items.Clear()
        Dim strCompaniesItem As String
        For Each strCompaniesItem In companiesList
            metcboCompanies.Items.Add(strCompaniesItem)
        Next

    End Sub

    Private Sub metcboCompanies_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles metcboCompanies.SelectionChanged
        ' The combo's current text is copied before the event is raised, so a handler that reads
        ' SelectedCompany sees the new value.
        mstrSelectedCompany = metcboCompanies.SelectedText
        'raise the company changed event to signal to the parent that the data has to be updates on the tree
        RaiseEvent CompanyChanged(Me, Nothing)
    End Sub

    Public Sub SetListsRowDragData(ByVal rowNumber As ListsRows, ByVal dragData As String)
        ' The enum is used directly as the row index, so a reordered AddRow sequence would attach
        ' data to the wrong row.
        Dim itmRow As MetroStyleListItem = metlstLists.GetRow(rowNumber)
        itmRow.DragData = dragData
    End Sub

    Public Sub SetFunctionsRowDragData(ByVal rowNumber As FunctionsRows, ByVal dragData As String)
        Dim itmRow As MetroStyleListItem = metlstFunctions.GetRow(rowNumber)
        itmRow.DragData = dragData
    End Sub

    Private Sub cmdManageAccountSets_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles cmdManageAccountSets.MouseEnter
        ' These hover colours are fixed values, and the designer colours are restored from the
        ' saved fields on MouseLeave.
        cmdManageAccountSets.BackColor = Color.FromArgb(77, 79, 83)
        cmdManageAccountSets.ForeColor = Color.White
    End Sub

    Private Sub cmdManageAccountSets_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles cmdManageAccountSets.MouseLeave
        cmdManageAccountSets.BackColor = mclrAccSetButtonBackColor
        cmdManageAccountSets.ForeColor = mclrAccSetButtonTextColor
    End Sub

    Friend Sub LoadingProgressStart()
        metpgbProgress.ProgressStyle = Windows.Forms.ProgressBarStyle.Continuous
        ' Hides any error left over from an earlier failed load before progress is shown.
        meterrError.SlideOut(False)
        metpgbProgress.ProgressHeader = "Loading Data..."
        metpgbProgress.ProgressHeaderTextColor = Color.FromArgb(73, 75, 80)
        metpgbProgress.ProgressPercent = 0
        metpgbProgress.ProgressStatus = ""
        metpgbProgress.Visible = True
        metpgbProgress.BringToFront()
        ' Processes pending messages so the reset header, zero percent and visibility are painted
        ' before SlideIn runs.
        Windows.Forms.Application.DoEvents()
        metpgbProgress.SlideIn()
    End Sub

    Friend Sub UpdateLoadingProgress(ByVal percentage As Integer, ByVal status As String)
        ' The percentage is passed through unchanged, with no range check here.
        metpgbProgress.ProgressPercent = percentage
        metpgbProgress.ProgressStatus = status
        Windows.Forms.Application.DoEvents()
    End Sub


    Friend Sub LoadingProgressComplete()
        Dim originalTextColor As Drawing.Color = metpgbProgress.ProgressHeaderTextColor
        metpgbProgress.ProgressHeaderTextColor = Drawing.Color.FromArgb(0, 176, 80)
        metpgbProgress.ProgressHeader = "Loading Data Complete"
        metpgbProgress.ProgressStatus = ""
        Windows.Forms.Application.DoEvents()

        'wait until the next second starts
        Dim tmeStartTime As Date = Date.Now

        ' DateDiff with a Second interval counts second boundaries crossed, so the loop ends at
        ' the next whole second. For example, a start at 10:00:05.9 ends at 10:00:06.0, so the
        ' wait lasts anywhere from almost nothing up to one second. No messages are processed
        ' while it spins.
        Do
        Loop While DateDiff(DateInterval.Second, tmeStartTime, Date.Now) < 1

        metpgbProgress.SlideOut(False)
        ' The header colour is restored after the slide-out, so the green "complete" colour is
        ' never shown on the panel's next use.
        metpgbProgress.ProgressHeaderTextColor = originalTextColor
        Windows.Forms.Application.DoEvents()
    End Sub

    Friend Sub LoadingProgressError(ByVal ex As Exception)
        Dim strErrorText As String = ""
        metpgbProgress.SlideOut(False)
        Windows.Forms.Application.DoEvents()
        ' For COM errors the message, any inner message and each Data entry as "key:value" are
        ' joined on separate CRLF lines.
        If TypeOf ex Is System.Runtime.InteropServices.COMException Then
            Dim comEx As System.Runtime.InteropServices.COMException = DirectCast(ex, System.Runtime.InteropServices.COMException)
            strErrorText = comEx.Message
            If comEx.InnerException IsNot Nothing Then
                strErrorText = strErrorText & Chr(13) & Chr(10) & comEx.InnerException.Message
            End If
            If comEx.Data IsNot Nothing Then
                For i As Integer = 0 To comEx.Data.Count - 1
                    strErrorText = strErrorText & Chr(13) & Chr(10) & comEx.Data.Keys(i).ToString() & ":" & comEx.Data.Values(i).ToString()
                Next
            End If
        ElseIf TypeOf ex Is OutOfMemoryException Then
            ' Out-of-memory errors show a resource text, filled with one empty argument, instead
            ' of the exception message.
            strErrorText = StringResourceTable.GetStringByResourceID("ERR_FUNCTIONERROR_EXCEL_OUTOFMEMORY_MESSAGE", {""})
        Else
            strErrorText = ex.Message
        End If
        ShowError("Problem Loading Data", strErrorText)
    End Sub

    Friend Sub ShowError(ByVal errorHeading As String, ByVal errorText As String)
        meterrError.ErrorHeading = errorHeading
        meterrError.ErrorText = errorText
        meterrError.SlideIn()
    End Sub


    Friend Sub ShowBusy(ByVal busyHeading As String)
        ' Marquee style gives an indeterminate bar, so the percent is reset and unused until
        ' LoadingProgressStart switches back to Continuous.
        metpgbProgress.ProgressStyle = Windows.Forms.ProgressBarStyle.Marquee
        metpgbProgress.ProgressHeader = busyHeading
        metpgbProgress.ProgressStatus = ""
        metpgbProgress.ProgressPercent = 0
        metpgbProgress.SlideIn()
    End Sub

    Friend Sub HideBusy()
        metpgbProgress.SlideOut(False)
    End Sub

    ''' <summary>
    ''' Hides both panels so the pane starts with neither the progress panel nor the error panel
    ''' showing.
    ''' </summary>
    Friend Sub Initialise()
        meterrError.SlideOut(False)
        metpgbProgress.SlideOut(False)
    End Sub

End Class
