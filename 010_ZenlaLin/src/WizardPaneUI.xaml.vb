' A WPF user control for an Office task pane that reports layout generation: on load it labels its
' buttons and plays the IntroPane storyboard, raising IntroShown when that finishes.
' StartAnimateLoadingText runs a half-second timer that cycles trailing dots after the status
' text. ShowReportComplete stops that timer, shows the success text and reveals the button grid.
' StopAnimateLoadingText and ShowReportComplete need StartAnimateLoadingText to have run first,
' because the timer field is only created there.
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports System.Windows

Imports Microsoft.Office.Tools
Partial Public Class WizardPaneUI
    Inherits System.Windows.Controls.UserControl

    Dim gDTTextAnimator As DispatcherTimer
    Dim textBlockBaseValue As String = GetResValue("YOUR_LAYOUT_GENERATING_WIZARDPANEUI", "Your Layout is Generating")
    Dim textBlockAnimateInterval As Double = 0.5


    Public Event IntroShown(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        If Globals.ThisAddIn.ThemeLoaded Then
            LoadTheme(Me)
            SetLogoFromNewTheme()
        End If

    End Sub

    Public Sub SetLogoFromNewTheme()
        ' The resource goes through a byte to the Visibility enum, so "Visible" matches only when
        ' the byte is 0; any other value makes the code load a theme image instead.
        Dim myVis As Windows.Visibility = CByte(FindResource("GenerateCompleteEvdaviaLogoVisibility"))

        If myVis.ToString() = "Visible" Then

        Else
            Dim ImageFileName As String = FindResource("GenerateCompleteImageFileName")
            Dim NewLogoFullPath As String = Globals.ThisAddIn.ThemeBasePath & ImageFileName
            ' If the file is missing, the image keeps the source it already had.
            If IO.File.Exists(NewLogoFullPath) Then
                Dim gridImage1UriSource As Uri = New Uri(NewLogoFullPath)
                imageDynamic.Source = New Media.Imaging.BitmapImage(gridImage1UriSource)
                imageDynamic.UpdateLayout()
            End If
        End If
    End Sub

    Sub StartAnimateLoadingText()
        gDTTextAnimator = New DispatcherTimer
        AddHandler gDTTextAnimator.Tick, AddressOf gDTTextAnimator_Tick
        gDTTextAnimator.Interval = TimeSpan.FromSeconds(textBlockAnimateInterval)
        ' Tag holds the current animation step, from 1 to 4.
        gDTTextAnimator.Tag = 1
        gDTTextAnimator.Start()
    End Sub

    Sub StopAnimateLoadingText()
        gDTTextAnimator.Stop()
    End Sub

    Sub ShowReportComplete()
        ' Stopping first keeps a later tick from overwriting the success text.
        StopAnimateLoadingText()
        textBlock.Text = GetResValue("LAYOUT_GENERATED_SUCCESSFULLY_WIZARDPANEUI_SHOWREPORTCOMPLETE", "Layout Generated Successfully.")
        gridButtons.Visibility = System.Windows.Visibility.Visible

    End Sub

    Private Sub gDTTextAnimator_Tick()
        Dim lCounter As Integer
        Dim lDotsToAdd As String

        lDotsToAdd = ""
        lCounter = gDTTextAnimator.Tag


        ' Steps 1, 2, 3 and 4 add zero, one, two and three dots. At 0.5 seconds per tick, one full
        ' cycle takes 2 seconds.
        Select Case CInt(gDTTextAnimator.Tag)
            Case 1
            Case 2
                lDotsToAdd = "."

            Case 3
                lDotsToAdd = ".."

            Case Else
                lDotsToAdd = "..."

        End Select

        textBlock.Text = textBlockBaseValue & lDotsToAdd

        lCounter = lCounter + 1

        ' After step 4 the counter wraps back to 1.
        If lCounter > 4 Then lCounter = 1

        gDTTextAnimator.Tag = lCounter
    End Sub

    Private Sub WizardPaneUI_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        btnEdit.Content = GetResValue("EDIT_LAYOUT_WIZARDPANEUI", "Edit Layout")
        btnWhatIf.Content = GetResValue("WHAT_IF_WIZARDPANEUI", "What If")
        RunIntroPane()
    End Sub

    Private Sub RunIntroPane()
        Dim sb As Storyboard = CType(Resources("IntroPane"), Storyboard)
        AddHandler sb.Completed, AddressOf IntroPane_Completed
        sb.Begin(Me)
    End Sub


    Private Sub IntroPane_Completed()
        RaiseEvent IntroShown(Me, New EventArgs)
    End Sub

    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEdit.Click
        ' The control's Tag is passed on to the edit wizard.
        LaunchWizardForEdit(Me.Tag)
        HideTaskPane()
    End Sub

    Private Sub btnWhatIf_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnWhatIf.Click
        ShowTaskPaneWhatIf(500, 260, False)
    End Sub

    Private Sub HideTaskPane()
        Dim lHeading As String = "Evdavia Excel Genie"
        If Globals.ThisAddIn.ThemeLoaded Then
            lHeading = GetThemedHeadingText()
        End If
        ' Every pane titled with the current heading or with the fixed wizard title is hidden.
        For Each cp As CustomTaskPane In Globals.ThisAddIn.CustomTaskPanes
            If cp.Title = lHeading Or cp.Title = "Pastel Wizard" Then
                cp.Visible = False
            End If
        Next

    End Sub

End Class
