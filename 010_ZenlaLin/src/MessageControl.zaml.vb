Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class MessageControl
    Inherits System.Windows.Controls.UserControl

#Region "Events"
    ''' <summary>
    ''' Extends the Click event
    ''' </summary>
    ''' <param name="Input">The user input</param>
    Public Event OkClick(ByVal Input As String)

    ''' <summary>
    ''' Extends the Click event
    ''' </summary>
    Public Event CancelClick()
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Initializes a new instance of the MessageControl class
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Remove the default theme from the resource dictionary
    ''' </summary>
    Public Sub RemoveDefaultTheme()

        ' The control's own Resources are passed, so only this instance's dictionary is changed,
        ' not the application's.
        modCommon.RemoveDefaultThemeFromDictionary(Resources)

    End Sub

    ''' <summary>
    ''' Changes the mode of the MessageControl to a simple message
    ''' </summary>
    ''' <param name="Message">The message to display</param>
    Public Sub GoToMessageMode(ByVal Message As String)

        ' The storyboard shows the border, collapses tbInput and Cancel, and fades the border in
        ' over 0.2 s.
        tbMessage.Text = Message
        ' The input is cleared, so OkClick in this mode always passes an empty string.
        tbInput.Text = ""
        RunAnimation("GoMessageMode")

    End Sub

    ''' <summary>
    ''' Changes the mode of the MessageControl to an input message
    ''' </summary>
    ''' <param name="Message">The message to display</param>
    Public Sub GoToInputMode(ByVal Message As String)

        tbMessage.Text = Message
        ' The input is cleared on every call, so text from an earlier prompt is never returned.
        tbInput.Text = ""
        RunAnimation("GoInputMode")

    End Sub

    ''' <summary>
    ''' Run the specified animation
    ''' </summary>
    ''' <param name="Animation">The animation to run</param>
    Private Sub RunAnimation(ByVal Animation As String)

        ' The key must match an x:Key in this control's resources. An unknown key yields Nothing,
        ' and Begin then throws.
        Dim sb As System.Windows.Media.Animation.Storyboard = CType(Resources(Animation), System.Windows.Media.Animation.Storyboard)
        sb.Begin()

    End Sub
#End Region


#Region "Control Events"
    Private Sub btnMessageOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMessageOk.Click

        RaiseEvent OkClick(tbInput.Text)

    End Sub

    Private Sub btnMessageCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMessageCancel.Click

        RaiseEvent CancelClick()

    End Sub

    Private Sub tbInput_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tbInput.KeyDown

        ' This calls the handler directly and does not raise Button.Click. btnMessageOk has
        ' IsDefault False, so Enter confirms only from the text box.
        If e.Key = Key.Return Then btnMessageOk_Click(btnMessageOk, New RoutedEventArgs())

    End Sub

    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        btnMessageOk.Content = modResource.GetResValue("OK_MESSAGECONTROL", "OK")
        ' The hidden fillers get the same captions as the real buttons so they take up the same
        ' width. In input mode, the Cancel-width and OK-width fillers flank the pair.
        btnMessageOkFiller.Content = modResource.GetResValue("OK_MESSAGECONTROL", "OK")

        btnMessageCancel.Content = modResource.GetResValue("CANCEL_MESSAGECONTROL", "Cancel")
        btnMessageCancelFiller.Content = modResource.GetResValue("CANCEL_MESSAGECONTROL", "Cancel")
    End Sub
#End Region

End Class
