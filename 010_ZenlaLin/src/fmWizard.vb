''' <summary>
''' Hosts a WPF WizardHome control inside a Windows Forms window and passes events between the two.
''' The constructor subscribes to the child's BringFormToFront, CloseForm and AppendTitle events, so
''' the WPF side can raise, close or retitle this window. Load records the active workbook's full
''' name on this form and on Globals.ThisAddIn, and saves the heading that AppendTitle builds on. On
''' closing, if Globals.ThisAddIn.ReportLayoutActive is set, the user is asked whether to save, and
''' the child's SaveReportLayout does the saving. A failed save or a cancel keeps the form open.
''' </summary>
Public Class fmWizard

    Private gSaveLayout As Boolean
    Private gHeaderText As String
    Private gEditMode As Boolean
    Private gEditFilename As String
    Private gWorkbookName As String
    Private gBlnMustClose As Boolean


    Public Property EditMode() As Boolean
        Get
            EditMode = gEditMode
        End Get
        Set(ByVal Value As Boolean)
            gEditMode = Value
        End Set
    End Property

    Public Property EditFilename() As String
        Get
            EditFilename = gEditFilename
        End Get
        Set(ByVal Value As String)
            gEditFilename = Value
        End Set
    End Property

    Public Property WorkbookName() As String
        Get
            WorkbookName = gWorkbookName
        End Get
        Set(ByVal Value As String)
            gWorkbookName = Value
        End Set
    End Property

    Public Property MustClose() As Boolean
        Get
            MustClose = gBlnMustClose
        End Get
        Set(ByVal Value As Boolean)
            gBlnMustClose = Value
        End Set
    End Property

    Private Sub fmWizard_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Refreshes the hosted WPF control's layout each time the window is activated.
        WizardHome1.UpdateLayout()
    End Sub

    Private Sub fmWizard_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim dlgResult As MsgBoxResult
        Dim blnProceed As Boolean

        blnProceed = True
        If Globals.ThisAddIn.ReportLayoutActive = True Then
            If MustClose = True Then
                ' With MustClose set, only Yes and No are offered, so this prompt cannot cancel
                ' the close.
                dlgResult = MsgBox(GetResValue("SAVE_LAYOUT_FMWIZARD_FROMCLOSING_1", "Would you like to save your layout changes?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question, GetResValue("SAVE_CHANGES_FMWIZARD_FORMCLOSING_1_TITLE", "Save Changes"))
            Else
                ' The two style values add up to 3, which is YesNoCancel, so this prompt shows
                ' Yes, No and Cancel. Cancel falls to the branch below and keeps the form open.
                dlgResult = MsgBox(GetResValue("SAVE_CHANGES_FMWIZARD_FORMCLOSING_2", "Would you like to save your layout changes?"), MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.OkCancel + MsgBoxStyle.Question, GetResValue("SAVE_CHANGES_FMWIZARD_FORMCLOSING_2_TITLE", "Save Changes"))
            End If
            ' Yes lets the form close only if the save reports success. Any answer other than Yes
            ' or No cancels the close.
            If dlgResult = MsgBoxResult.Yes Then
                blnProceed = SaveReportLayout()
            ElseIf dlgResult <> MsgBoxResult.No Then
                blnProceed = False
            End If
        End If

        If blnProceed = True Then
            Me.ElementHost1.Child = Nothing
            Me.ElementHost1 = Nothing
            Me.Dispose()
        Else
            e.Cancel = True
        End If

    End Sub

    Private Function SaveReportLayout() As Boolean
        Dim wpfChild As WizardHome = Nothing

        ' Defaults to False, so if the child is missing or of another type, a Yes answer in
        ' FormClosing cancels the close.
        SaveReportLayout = False
        Try
            ' DirectCast throws if the child is not a WizardHome. The empty Catch leaves wpfChild
            ' as Nothing in that case.
            wpfChild = DirectCast(ElementHost1.Child, WizardHome)
        Catch ex As Exception
        End Try

        If wpfChild Is Nothing = False Then
            SaveReportLayout = wpfChild.SaveReportLayout()
        End If

    End Function

    Private Sub fmWizard_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        Dim wpfChild As WizardHome = Nothing

        Try
            wpfChild = DirectCast(ElementHost1.Child, WizardHome)
        Catch ex As Exception
        End Try

        If wpfChild Is Nothing = False Then
            wpfChild.ShowHelpFile()
        End If
    End Sub

    Private Sub fmWizard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Reads Excel's active workbook, so a workbook must be open when the form loads, or
        ' FullName fails on Nothing.
        WorkbookName = (Globals.ThisAddIn.Application.ActiveWorkbook.FullName)
        Globals.ThisAddIn.WorkbookName = (WorkbookName)

        If Globals.ThisAddIn.ThemeLoaded = True Then
            Me.Text = GetThemedHeadingText()
        End If
        ' This is captured after any themed heading has been applied, so WPFChild_AppendTitle
        ' always rebuilds the title from this base.
        Me.gHeaderText = Me.Text
    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        EditMode = False
        EditFilename = ""
        WorkbookName = ""

        ' These casts need the child that InitializeComponent created, so they must come after it.
        ' A child of another type would throw and fail construction.
        AddHandler DirectCast(ElementHost1.Child, WizardHome).BringFormToFront, AddressOf WPFChild_BringFormToFront
        AddHandler DirectCast(ElementHost1.Child, WizardHome).CloseForm, AddressOf WPFChild_CloseForm
        AddHandler DirectCast(ElementHost1.Child, WizardHome).AppendTitle, AddressOf WPFChild_AppendTitle
        ' For example, a form designed at 600 by 400 cannot shrink below 616 by 436.
        Me.MinimumSize = New System.Drawing.Size(Me.Size.Width + 16, Me.Size.Height + 36)
    End Sub
    Private Sub WPFChild_BringFormToFront()
        ' Raises the form above other windows, then a new one-second timer clears TopMost again,
        ' so the window is not left pinned.
        Me.TopMost = True

        Dim timer As New System.Windows.Forms.Timer()
        timer.Interval = 1000
        AddHandler timer.Tick, AddressOf tTopMost_Tick
        timer.Enabled = True
    End Sub
    Private Sub WPFChild_CloseForm()

        Me.Close()

    End Sub

    Private Sub WPFChild_AppendTitle(ByVal TextToAppend As String)

        ' For example, "Evdavia Excel Genie" with "Sales" becomes "Evdavia Excel Genie - Sales".
        ' An empty suffix leaves the bare heading.
        Me.Text = gHeaderText
        If TextToAppend <> "" Then
            Me.Text = Me.Text + " - " + TextToAppend
        End If

    End Sub
    Private Sub tTopMost_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim timer As System.Windows.Forms.Timer = DirectCast(sender, System.Windows.Forms.Timer)
        ' Disabling the timer on its first tick makes it fire only once.
        timer.Enabled = False
        Me.TopMost = False

        'ensure clean up
        timer = Nothing
        sender = Nothing
    End Sub
End Class
