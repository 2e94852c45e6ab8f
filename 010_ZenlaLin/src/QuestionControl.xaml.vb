' A yes/no prompt control. AskQuestion puts the question in the message block, and the host
' listens for YesClick and NoClick, which the two buttons raise. Pressing Enter in tbInput takes
' the same path as the Yes button. Button captions are filled in on load from the same resource
' keys the Metro variant uses.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Partial Public Class QuestionControl
    Inherits UserControl
    ''' <summary>
    ''' Raised by the Yes button and also by Enter in tbInput; it carries no arguments.
    ''' </summary>
    Public Event YesClick()
    Public Event NoClick()

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Removes the default theme resource dictionary
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemoveDefaultTheme()
        RemoveDefaultThemeFromDictionary(Resources)
    End Sub

    Public Sub AskQuestion(ByVal Question As String)
        tbMessage.Text = Question
    End Sub

    ''' <summary>
    ''' Looks up a Storyboard by key in this control's own Resources and starts it.
    ''' </summary>
    Private Sub RunAnimation(ByVal Animation As String)
        'Get the animation from the layoutcontrol resources
        Dim animationStoryboard As Storyboard = Resources(Animation)
        'Run the animation
        animationStoryboard.Begin()
    End Sub

    Private Sub btnMessageOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMessageOk.Click
        RaiseEvent YesClick()
    End Sub

    Private Sub btnMessageCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMessageCancel.Click
        RaiseEvent NoClick()
    End Sub

    Private Sub tbInput_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tbInput.KeyDown
        If e.Key = Key.Enter Then
            ' Calls the Yes handler directly instead of simulating a click, so Enter raises
            ' YesClick exactly as the button does.
            btnMessageOk_Click(btnMessageOk, New RoutedEventArgs)
        End If
    End Sub

    Private Sub UserControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        btnMessageOk.Content = GetResValue("YES_QUESTIONCONTROL", "Yes")
        ' Each filler button gets the same caption as its partner, from the same resource key.
        btnMessageOkFiller.Content = GetResValue("YES_QUESTIONCONTROL", "Yes")
        btnMessageCancel.Content = GetResValue("NO_QUESTIONCONTROL", "No")
        btnMessageCancelFiller.Content = GetResValue("NO_QUESTIONCONTROL", "No")
    End Sub
End Class
