Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class MessageControlMetro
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
    ''' Initializes a new instance of the MessageControlMetro class
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Gets the current input text
    ''' </summary>
    Public ReadOnly Property tbInputText As String
        Get
            ' This reads the live text, so it reflects edits made after OkClick was raised.
            Return tbInput.Text
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Remove the default theme from the resource dictionary
    ''' </summary>
    Public Sub RemoveDefaultTheme()

        modCommon.RemoveDefaultThemeFromDictionary(Resources)

    End Sub

    ''' <summary>
    ''' Changes the mode of the MessageControl to a simple message
    ''' </summary>
    ''' <param name="Message">The message to display</param>
    Public Sub GoToMessageMode(ByVal Message As String)

        ' tbInput is not cleared here, so OkClick in this mode passes whatever text the box last
        ' held.
        tbMessage.Text = Message
        RunAnimation("GoMessageMode")

    End Sub

    ''' <summary>
    ''' Changes the mode of the MessageControl to an input message
    ''' </summary>
    ''' <param name="Message">The message to display</param>
    Public Sub GoToInputMode(ByVal Message As String, Optional ByVal DefaultValue As String = "")

        tbMessage.Text = Message
        ' DefaultValue is what OkClick returns if the user confirms without editing. It is empty
        ' when omitted.
        tbInput.Text = DefaultValue
        tbInput.Focus()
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

        ' The current text is passed even in message mode, where tbInput is collapsed but keeps
        ' its earlier contents.
        RaiseEvent OkClick(tbInput.Text)

    End Sub

    Private Sub btnMessageCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMessageCancel.Click

        RaiseEvent CancelClick()

    End Sub

    Private Sub tbInput_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tbInput.KeyDown

        ' This calls the handler directly and does not raise Button.Click. Only Enter inside
        ' tbInput confirms; Escape does nothing.
        If e.Key = Key.Return Then btnMessageOk_Click(btnMessageOk, New RoutedEventArgs())

    End Sub

    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Loaded can fire again when the control re-enters the tree, so the captions are looked up
        ' again each time. The second argument is the fallback text.
        btnMessageOk.Content = modResource.GetResValue("OK_MESSAGECONTROL", "OK")
        btnMessageCancel.Content = modResource.GetResValue("CANCEL_MESSAGECONTROL", "Cancel")
    End Sub
#End Region

End Class
