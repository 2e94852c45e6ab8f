' A yes/no prompt with a header. AskQuestion sets the message, the header and both button captions
' in one call. The host listens for YesClick and NoClick, which the two buttons raise, and Enter
' in tbInput takes the Yes path. When the control loads, the captions are reset from resource
' keys.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Partial Public Class QuestionControlMetro
    Inherits UserControl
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

    ''' <summary>
    ''' Header defaults to empty and the captions default to Yes and No. A call with only the
    ''' question therefore still overwrites any captions set earlier, including the ones set from
    ''' resources on load.
    ''' </summary>
    Public Sub AskQuestion(ByVal Question As String, _
                           Optional ByVal Header As String = "", _
                           Optional ByVal YesButtonText As String = "Yes", _
                           Optional ByVal NoButtonText As String = "No")
        tbMessage.Text = Question
        tbHeader.Text = Header
        btnMessageOk.Content = YesButtonText
        btnMessageCancel.Content = NoButtonText
    End Sub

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
            ' Goes through the Yes button's handler, so Enter raises YesClick.
            btnMessageOk_Click(btnMessageOk, New RoutedEventArgs)
        End If
    End Sub

    Private Sub UserControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Runs when the control loads, so it replaces captions passed to an AskQuestion call made
        ' before load. Captions from calls made after load stay.
        btnMessageOk.Content = GetResValue("YES_QUESTIONCONTROL", "Yes")
        btnMessageCancel.Content = GetResValue("NO_QUESTIONCONTROL", "No")
    End Sub
End Class
