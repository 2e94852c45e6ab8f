' Hosts a layout-management panel for the active workbook and turns its edit, delete, generate,
' duplicate and help actions into ButtonClicked notifications or in-place overlays. Deleting goes
' through the qcMain yes/no overlay, whose Tag records which question was asked so the Yes handler
' knows what to do. Duplicating goes through the mcMain input overlay tagged "CopyLayout"; a
' rejected name shows a message tagged "BackToInput", and its OK reopens the input for another
' try. rectBlockerMessage is made visible whenever either overlay is shown and hidden again when
' it closes.
Imports System.ComponentModel.Composition
Imports System.Windows.Media.Animation
Imports Evdavia.NET.Publishing
Imports Evdavia.NET.PublishingEngine.AdvancedExpressions
Imports ALXLBIRNDR

''' <summary>
''' Interaction logic for WizardLoadMetro.xaml
''' </summary>
Partial Public Class WizardLoadMetro
    Inherits System.Windows.Controls.UserControl
    Implements iMenuChild

    ''' <summary>
    ''' The first argument names the action and the second usually carries the layout name; the host
    ''' decides what each action does.
    ''' </summary>
    Public Event ButtonClicked(ByVal ButtonClicked As String, ByVal ButtonTag As String) Implements iMenuChild.ButtonClicked

    ''' <summary>
    ''' Created once in the constructor; the handlers below read SelectedLayout.Name without
    ''' checking it, so they expect a layout to be selected when the panel raises an event.
    ''' </summary>
    Private manageL As Global.Evdavia.NET.WpfUi.Publishing.ucManageLayouts

#Region " Interface Methods and Properties"

    Private Sub InitMenuChild() Implements iMenuChild.InitMenuChild
    End Sub

#End Region

    Private Sub WizardLoad_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ShowLayoutManager()

    End Sub

    'Manage Layouts UI
    Private Sub ShowLayoutManager()
        ' The panel is bound to whichever workbook is active when this control is constructed.
        manageL = New Global.Evdavia.NET.WpfUi.Publishing.ucManageLayouts(Globals.ThisAddIn.Application.ActiveWorkbook)
        manageL.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
        manageL.VerticalAlignment = System.Windows.VerticalAlignment.Stretch
        gridLayouts.Children.Add(manageL)


        AddHandler manageL.EditClick, AddressOf manageLEdit_Click
        AddHandler manageL.DeleteClick, AddressOf manageLDelete_Click
        AddHandler manageL.GenerateClick, AddressOf manageLGenerate_Click
        AddHandler manageL.DuplicateClick, AddressOf manageLDuplicate_Click
        AddHandler manageL.HelpClick, AddressOf manageLHelp_Click
    End Sub

    ''' <summary>
    ''' The tag comes from the button's parent, so the button must sit directly inside a StackPanel
    ''' or the DirectCast throws.
    ''' </summary>
    Private Sub btnCopyLayout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim btn As System.Windows.Controls.Button = DirectCast(sender, System.Windows.Controls.Button)
        Dim stack As System.Windows.Controls.StackPanel = DirectCast(btn.Parent, System.Windows.Controls.StackPanel)

        RaiseEvent ButtonClicked("CopyReportLayout", stack.Tag)
    End Sub

#Region "Manage Layouts Events"
    Private Sub manageLEdit_Click(ByVal sender As Object, ByVal e As EventArgs)
        'Edit report layout
        RaiseEvent ButtonClicked("ReportLayout", manageL.SelectedLayout.Name)
    End Sub

    ''' <summary>
    ''' Only asks; the deletion itself happens in QuestionConfirmed when the "DeleteLayout" answer
    ''' comes back.
    ''' </summary>
    Private Sub manageLDelete_Click(ByVal sender As Object, ByVal e As EventArgs)
        'Delete report layout
        AskQuestion(String.Format(GetResValue("ZENLALIN_WIZARDLOAD_PERMANENTLY_DELETE_LAYOUT", "Are you sure you want to permanently delete the layout '{0}' ?"), manageL.SelectedLayout.Name), "DeleteLayout")
    End Sub

    Private Sub manageLGenerate_Click(ByVal sender As Object, ByVal e As EventArgs)
        'Generate report layout
        RaiseEvent ButtonClicked("RunReport", manageL.SelectedLayout.Name)
    End Sub

    Private Sub manageLDuplicate_Click(ByVal sender As Object, ByVal e As EventArgs)
        'Duplicate report layout
        BeginCopyLayout()
    End Sub

    Private Sub manageLHelp_Click(ByVal sender As Object, ByVal e As EventArgs)
        'Show Help
        ShowHelpMetro()
    End Sub
#End Region

    ''' <summary>
    ''' AnsweredTag is stored on qcMain so the Yes handler can tell which question was confirmed;
    ''' hit testing is enabled so the buttons respond while the overlay fades in.
    ''' </summary>
    Private Sub AskQuestion(ByVal Question As String, ByVal AnsweredTag As String)
        qcMain.AskQuestion(Question, "", "Yes", "No")
        qcMain.IsHitTestVisible = True
        qcMain.Tag = AnsweredTag

        rectBlockerMessage.Visibility = Windows.Visibility.Visible

        Dim anim As New DoubleAnimation(1, TimeSpan.FromSeconds(1))
        qcMain.BeginAnimation(System.Windows.UIElement.OpacityProperty, anim)
    End Sub

    ''' <summary>
    ''' Hit testing is switched off at once, even though the fade-out takes 0.2 seconds, so a second
    ''' click during the fade does nothing.
    ''' </summary>
    Private Sub HideQuestion()
        Dim anim As New DoubleAnimation(0, TimeSpan.FromSeconds(0.2))
        qcMain.BeginAnimation(System.Windows.UIElement.OpacityProperty, anim)
        qcMain.IsHitTestVisible = False
        rectBlockerMessage.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub qcMain_NoClick() Handles qcMain.NoClick
        HideQuestion()
        QuestionDenied()
    End Sub

    Private Sub qcMain_YesClick() Handles qcMain.YesClick
        HideQuestion()
        QuestionConfirmed()
    End Sub

#Region "Question Answering"
    ''' <summary>
    ''' The tag is cleared before acting so a later Yes cannot repeat the action; unknown tags do
    ''' nothing, and failures go to AppErrorHandler instead of escaping the click handler.
    ''' </summary>
    Private Sub QuestionConfirmed()
        Try
            Dim AnsweredTag As String = qcMain.Tag
            qcMain.Tag = ""

            Select Case AnsweredTag
                Case "DeleteLayout"
                    manageL.DataSource.DeleteLayout(manageL.SelectedLayout.Name)
                    ' Refreshes the ribbon menus after the layout list changes.
                    UpdateRibbonMenus()
            End Select
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub QuestionDenied()
        qcMain.Tag = ""
    End Sub
#End Region

#Region "Report Layout Copy Dialog"
    ''' <summary>
    ''' With no default, the field is pre-filled from the selected layout, e.g. "Sales" becomes
    ''' "Copy of Sales" with the fallback text; a non-empty default carries back the name the user
    ''' typed earlier.
    ''' </summary>
    Private Sub BeginCopyLayout(Optional ByVal DefaultText As String = "")
        If String.IsNullOrEmpty(DefaultText) Then
            ShowMessageInput(GetResValue("ZENLALIN_ENTER_LAYOUTNAME", "Enter New Layout Name:"), System.String.Format(GetResValue("ZENLALIN_ENTER_COPYOFLAYOUTNAME_DEFAULTCOPYNAME", "Copy of {0}"), manageL.SelectedLayout.Name), "CopyLayout")
        Else
            ShowMessageInput(GetResValue("ZENLALIN_ENTER_LAYOUTNAME", "Enter New Layout Name:"), DefaultText, "CopyLayout")
        End If

    End Sub

    ''' <summary>
    ''' The tag decides what mcMain_OkClick does with the entered text.
    ''' </summary>
    Private Sub ShowMessageInput(ByVal Message As String, ByVal DefaultText As String, ByVal Tag As String)
        mcMain.GoToInputMode(Message, DefaultText)
        mcMain.IsHitTestVisible = True
        mcMain.Tag = Tag
        rectBlockerMessage.Visibility = Windows.Visibility.Visible
        Dim anim As New DoubleAnimation(100, TimeSpan.FromSeconds(1))
        mcMain.BeginAnimation(System.Windows.UIElement.OpacityProperty, anim)
    End Sub

    ''' <summary>
    ''' Same overlay as the input dialog, but showing only text; the caller's tag still drives what
    ''' OK does next.
    ''' </summary>
    Private Sub ShowMessage(ByVal Message As String, ByVal Tag As String)
        mcMain.GoToMessageMode(Message)
        mcMain.IsHitTestVisible = True
        mcMain.Tag = Tag
        rectBlockerMessage.Visibility = Windows.Visibility.Visible
        Dim anim As New DoubleAnimation(100, TimeSpan.FromSeconds(1))
        mcMain.BeginAnimation(System.Windows.UIElement.OpacityProperty, anim)
    End Sub

    Private Sub HideMessage()
        Dim anim As New DoubleAnimation(0, TimeSpan.FromSeconds(0.2))
        mcMain.BeginAnimation(System.Windows.UIElement.OpacityProperty, anim)
        mcMain.IsHitTestVisible = False
        rectBlockerMessage.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Input carries the typed text when the overlay was in input mode.
    ''' </summary>
    Private Sub mcMain_OkClick(ByVal Input As String) Handles mcMain.OkClick
        HideMessage()

        ' A Nothing or empty tag, or any tag not listed, just closes the overlay.
        If Not mcMain.Tag Is Nothing AndAlso Not String.IsNullOrEmpty(mcMain.Tag) Then
            Select Case CStr(mcMain.Tag)
                Case "CopyLayout"
                    CopyLayout(Input)
                Case "BackToInput"
                    ' Reopens the input seeded from mcMain.tbInputText; if that is empty,
                    ' BeginCopyLayout falls back to the "Copy of" name.
                    BeginCopyLayout(mcMain.tbInputText)
            End Select
        End If
    End Sub

    Private Sub mcMain_CancelClick() Handles mcMain.CancelClick
        HideMessage()
    End Sub
    ''' <summary>
    ''' Checks run in order: empty name, illegal characters, existing name; the first one that fails
    ''' shows a "BackToInput" message and stops. A valid name is copied from the selected layout,
    ''' the ribbon is refreshed, and "ReportLayout" is raised so the host opens the new copy.
    ''' </summary>
    Private Sub CopyLayout(ByVal Name As String)
        Try
            ' In a single-line If, every colon-separated statement belongs to Then, so Exit Sub
            ' runs only when the check fails.
            If String.IsNullOrEmpty(Name) Then ShowMessage(GetResValue("NO_NAME_SPECIFIED_WIZARDDIALOGNEWNAME_CHECKLAYOUTNAME", "No Name Specified"), "BackToInput") : Exit Sub
            If ContainsIllegalChars(Name, True) Then ShowMessage(GetResValue("NAME_CONTAINS_ILLEGAL_CHAR_WIZARDDIALOGNEWNAME_CHECKLOAYOUTNAME", "Name Contains Illegal Characters"), "BackToInput") : Exit Sub
            If manageL.DataSource.LayoutNameExists(Name) Then ShowMessage(GetResValue("NAME_ALREADY_EXISTS_WIZARDDIALOGNEWNAME_CHECKLAYOUTNAME", "Name Already Exists"), "BackToInput") : Exit Sub

            manageL.DataSource.CopyLayout(manageL.SelectedLayout.Name, Name)
            UpdateRibbonMenus()

            RaiseEvent ButtonClicked("ReportLayout", Name)
        Catch ex As Exception
            AppErrorHandler(ex.Message, "CopyLayout")
        End Try
    End Sub
#End Region
End Class
