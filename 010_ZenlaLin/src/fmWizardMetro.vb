' Hosts a WPF WizardHomeMetro control inside a Windows Forms window and passes events between the
' two. The constructor subscribes to the child's BringFormToFront, CloseForm and AppendTitle
' events, so the WPF control can raise, close or retitle this window. Load stores the active
' workbook's full name here and on Globals.ThisAddIn, saves the heading as the base for later
' titles, and sets the icon. When Globals.ThisAddIn.ReportLayoutActive is set, closing asks
' whether to save, and the child's SaveReportLayout does the saving. A failed save or a Cancel
' answer keeps the form open.
Imports Sage.BI
Imports System.Windows.Threading
Imports Evdavia.NET.WpfUi.RibbonWpfUI
Imports ALNETDataIntegration = Evdavia.NET.Integration
Imports System.Deployment.Application
Imports Evdavia.NET.Publishing
Imports Evdavia.NET.WpfUi.RibbonWpfUI.RibbonSetup
Imports Evdavia.NET.Integration
Imports Evdavia.NET.WpfUi.Publishing

Public Class fmWizardMetro

    Private gSaveLayout As Boolean
    Private gHeaderText As String
    Private gEditMode As Boolean
    Private gLoadMode As Boolean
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

    Public Property LoadMode() As Boolean
        Get
            LoadMode = gLoadMode
        End Get
        Set(ByVal Value As Boolean)
            gLoadMode = Value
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
        ' Refreshes the hosted WPF control's layout whenever the window is activated.
        WizardHome1.UpdateLayout()
    End Sub

    Private Sub fmWizard_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim dlgResult As MsgBoxResult
        Dim blnProceed As Boolean

        blnProceed = True
        If Globals.ThisAddIn.ReportLayoutActive = True Then
            If MustClose = True Then
                ' When MustClose is set, only Yes and No are offered, so the close cannot be
                ' cancelled here.
                dlgResult = MsgBox(GetResValue("SAVE_LAYOUT_FMWIZARD_FROMCLOSING_1", "Would you like to save your layout changes?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question, GetResValue("SAVE_CHANGES_FMWIZARD_FORMCLOSING_1", "Save Changes"))
            Else
                ' AbortRetryIgnore (2) plus OkCancel (1) gives 3, the YesNoCancel value, so the
                ' user sees Yes, No and Cancel. Cancel keeps the form open through the branch
                ' below.
                dlgResult = MsgBox(GetResValue("SAVE_CHANGES_FMWIZARD_FORMCLOSING_2", "Would you like to save your layout changes?"), MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.OkCancel + MsgBoxStyle.Question, GetResValue("SAVE_CHANGES_FMWIZARD_FORMCLOSING_1", "Save Changes"))
            End If
            ' Yes closes the form only when the save returns True. Any answer other than Yes or No
            ' sets e.Cancel.
            If dlgResult = MsgBoxResult.Yes Then
                blnProceed = SaveReportLayout()
            ElseIf dlgResult <> MsgBoxResult.No Then
                blnProceed = False
            End If
        End If

        If blnProceed = True Then
            ' The WPF child is detached from its host before the form is disposed.
            Me.ElementHost1.Child = Nothing
            Me.ElementHost1 = Nothing
            Me.Dispose()
        Else
            e.Cancel = True
        End If

    End Sub

    Private Function SaveReportLayout() As Boolean
        Dim wpfChild As WizardHomeMetro = Nothing

        ' Stays False when the child cannot be cast, which makes FormClosing cancel the close
        ' after a Yes answer.
        SaveReportLayout = False
        Try
            ' DirectCast throws for a child of another type. The empty Catch turns that into a
            ' Nothing check below.
            wpfChild = DirectCast(ElementHost1.Child, WizardHomeMetro)
        Catch ex As Exception
        End Try

        If wpfChild Is Nothing = False Then
            SaveReportLayout = wpfChild.SaveReportLayout()
        End If

    End Function

    Private Sub fmWizard_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        Dim wpfChild As WizardHomeMetro = Nothing

        Try
            wpfChild = DirectCast(ElementHost1.Child, WizardHomeMetro)
        Catch ex As Exception
        End Try

        If wpfChild Is Nothing = False Then
            wpfChild.ShowHelpFile()
        End If
    End Sub

    Private Sub fmWizard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Needs an open workbook, because FullName is read from ActiveWorkbook without a Nothing
        ' check.
        WorkbookName = (Globals.ThisAddIn.Application.ActiveWorkbook.FullName)
        Globals.ThisAddIn.WorkbookName = (WorkbookName)

        If Globals.ThisAddIn.ThemeLoaded = True Then
            Me.Text = GetThemedHeadingText()
        End If
        ' The heading is saved after theming, so each AppendTitle call starts from the themed
        ' heading.
        Me.gHeaderText = Me.Text
        Me.Icon = My.Resources.new_layout_ico
    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        EditMode = False
        LoadMode = False
        EditFilename = ""
        WorkbookName = ""

        ' These casts rely on InitializeComponent having created the child, so they must follow
        ' it. If the cast fails, the constructor throws.
        AddHandler DirectCast(ElementHost1.Child, WizardHomeMetro).BringFormToFront, AddressOf WPFChild_BringFormToFront
        AddHandler DirectCast(ElementHost1.Child, WizardHomeMetro).CloseForm, AddressOf WPFChild_CloseForm
        AddHandler DirectCast(ElementHost1.Child, WizardHomeMetro).AppendTitle, AddressOf WPFChild_AppendTitle
        ' For example, a designed size of 600 by 400 gives a minimum size of 616 by 436.
        Me.MinimumSize = New System.Drawing.Size(Me.Size.Width + 16, Me.Size.Height + 36)
    End Sub
    Private Sub WPFChild_BringFormToFront()
        ' Brings the form above other windows. Each call starts its own one-second timer, and its
        ' tick turns TopMost off again.
        Me.TopMost = True

        Dim timer As New System.Windows.Forms.Timer()
        timer.Interval = 1000
        AddHandler timer.Tick, AddressOf tTopMost_Tick
        timer.Enabled = True
    End Sub
    Private Sub WPFChild_CloseForm()

        ' Goes through FormClosing, so the save prompt still applies.
        Me.Close()

    End Sub

    Private Sub WPFChild_AppendTitle(ByVal TextToAppend As String)

        ' The title is rebuilt from the saved heading so suffixes never pile up, e.g. "Evdavia
        ' Excel Genie" and "Budget" give "Evdavia Excel Genie - Budget". An empty string restores
        ' the plain heading.
        Me.Text = gHeaderText
        If TextToAppend <> "" Then
            Me.Text = Me.Text + " - " + TextToAppend
        End If

    End Sub
    Private Sub tTopMost_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim timer As System.Windows.Forms.Timer = DirectCast(sender, System.Windows.Forms.Timer)
        ' Disabling the timer on its first tick makes it a one-shot timer.
        timer.Enabled = False
        Me.TopMost = False

        'ensure clean up
        timer = Nothing
        sender = Nothing
    End Sub
End Class
