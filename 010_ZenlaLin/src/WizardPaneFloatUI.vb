' Floating pane shown while a layout is generated. On load it plays the IntroPane storyboard and
' raises IntroShown when that ends. A caller can then start a half-second timer that cycles
' trailing dots after a base message, and ShowReportComplete stops the timer and shows a success
' message. OK hides the matching custom task pane, and a loaded theme is applied in the
' constructor, possibly replacing the logo image.
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading


Public Class WizardPaneFloatUI

    Private textBlockBaseValue As String = GetResValue("LAYOUT_GENERATING_WIZARDPANEFLOATUI", "Your Layout is Generating")
    Private textBlockAnimateInterval As Double = 0.5

    Private gDTTextAnimator As DispatcherTimer

    Public Event IntroShown(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Sub New()
        InitializeComponent()
        If (Globals.ThisAddIn.ThemeLoaded) Then
            LoadTheme(Me)
            SetLogoFromNewTheme()
        End If

    End Sub

    Public Sub SetLogoFromNewTheme()
        ' The theme image is used only when this resource's text is anything other than Visible.
        Dim logoVisibility As Visibility = CType(FindResource("GenerateCompleteEvdaviaLogoVisibility"), Byte)
        If (logoVisibility.ToString() <> "Visible") Then
            Dim fileName As String = CType(FindResource("GenerateCompleteImageFileName"), String)
            Dim imageSource As String = Globals.ThisAddIn.ThemeBasePath & fileName
            ' A missing file leaves the current image unchanged.
            If (System.IO.File.Exists(imageSource)) Then
                Dim img As New Uri(imageSource)
                imageDynamic.Source = New BitmapImage(img)
                imageDynamic.UpdateLayout()
            End If
        End If
    End Sub

    Public Sub StartAnimateLoadingText()
        gDTTextAnimator = New DispatcherTimer
        AddHandler gDTTextAnimator.Tick, AddressOf gDTTextAnimator_Tick
        gDTTextAnimator.Interval = TimeSpan.FromSeconds(textBlockAnimateInterval)
        ' Tag holds the animation step from 1 to 4 and starts at 1, so the first tick shows the
        ' bare message.
        gDTTextAnimator.Tag = 1
        gDTTextAnimator.Start()
    End Sub

    Public Sub StopAnimateLoadingText()
        ' The timer is created only in StartAnimateLoadingText, so this must be called after it.
        gDTTextAnimator.Stop()
    End Sub

    Public Sub ShowReportComplete()
        StopAnimateLoadingText()

        textBlock.Text = GetResValue("LAYOUT_GENERATED_SUCCESSFULLY_WIZARDPANEFLOATUI_SHOWREPORTCOMPLETE", "Layout Generated Successfully.")
    End Sub

    Private Sub gDTTextAnimator_Tick()
        Dim state As Integer
        Dim stateVal As String = ""

        state = gDTTextAnimator.Tag

        ' Example: Tag 1 shows the message alone, 2 adds ".", 3 adds "..", and 4 adds "...", after
        ' which the step wraps to 1, so one cycle lasts two seconds at the 0.5 s interval.
        Select Case CInt(gDTTextAnimator.Tag)
            Case 1
            Case 2
                stateVal = "."
            Case 3
                stateVal = ".."
            Case Else
                stateVal = "..."
        End Select


        textBlock.Text = textBlockBaseValue & stateVal

        state = state + 1
        If state > 4 Then state = 1

        gDTTextAnimator.Tag = state
    End Sub

    Private Sub WizardPaneFloatUI_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' Storyboard errors are reported rather than thrown, so the OK label below is still
            ' set.
            RunIntroPane()
        Catch ex As Exception
            AppErrorHandler(ex.Message, "RunIntroPane")
        End Try

        btnOK.Content = GetResValue("OK_WIZARDPANEFLOATUI", "OK")
    End Sub

    Private Sub RunIntroPane()
        Dim sbIntro As Storyboard = DirectCast(Me.Resources("IntroPane"), Storyboard)
        AddHandler sbIntro.Completed, AddressOf IntroPane_Completed
        sbIntro.Begin(Me)

    End Sub

    Private Sub IntroPane_Completed()
        RaiseEvent IntroShown(Me, New System.EventArgs())
    End Sub

    Private Sub HideTaskPane()
        ' This is the default title unless a theme supplies a heading; a pane titled with it or
        ' with the second literal below is hidden.
        Dim PaneTitle As String = "Evdavia Excel Genie"

        If (Globals.ThisAddIn.ThemeLoaded) Then
            PaneTitle = GetThemedHeadingText()
        End If

        For Each customTaskPane As Microsoft.Office.Tools.CustomTaskPane In Globals.ThisAddIn.CustomTaskPanes
            If customTaskPane.Title = PaneTitle Or customTaskPane.Title = "Pastel Wizard" Then
                customTaskPane.Visible = False
                ' Only the first matching pane is hidden.
                Exit For
            End If
        Next
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            HideTaskPane()
        Catch ex As Exception
            AppErrorHandler(ex.Message, "HideTaskPane")
        End Try
    End Sub

End Class
