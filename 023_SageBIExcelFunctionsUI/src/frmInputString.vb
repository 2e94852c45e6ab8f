' A Windows Forms dialog that asks for one line of text, used as a name checked against the
' controller's ReportingTreesPath. The constructor caps the text at 190 characters, fills in the
' description and default, and keeps the controller. Load wires the hosted element's events and
' selects the default text. Both the OK button and the Enter key run btnOK_Click. It rejects blank
' text or a path and name that are too long, then sets DialogResult to OK and hides the form,
' leaving InputValue readable as the raw, untrimmed text.
Option Explicit On

Partial Friend Class frmInputString

    ''' <summary>
    ''' Only btnOK_Click reads this, for the path length check, so it must be non-null by the time
    ''' OK is pressed.
    ''' </summary>
    Private mobjController As ReportingTreeUIController

    Public ReadOnly Property InputValue() As String
        Get
            Return inputString.txtInput.Text
        End Get
    End Property

    Sub New(controller As ReportingTreeUIController, Optional ByVal Description As String = "", Optional ByVal DefaultValue As String = "")
        InitializeComponent()
        ' With at most 190 characters, a trees path of 70 or more characters can still push the
        ' total to 260.
        inputString.txtInput.MaxLength = 190
        inputString.lblDescription.Content = Description
        inputString.txtInput.Text = DefaultValue
        mobjController = controller
    End Sub

    Private Sub frmInputString_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        inputString.UpdateLayout()
    End Sub

    Private Sub frmInputString_HelpRequested(sender As Object, hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelpFile()
    End Sub

    Private Sub frmInputString_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AddHandler inputString.btnOK.Click, AddressOf btnOK_Click
        AddHandler inputString.btnCancel.Click, AddressOf btnCancel_Click
        AddHandler inputString.txtInput.TextChanged, AddressOf txtInputString_TextChanged
        AddHandler inputString.txtInput.KeyUp, AddressOf txtInputString_KeyUp
        Me.Text = GetResValue("ENTER_A_VALUE_FRMINPUTSTRING", "Enter a Value")

        ' Selecting the default text means the first keystroke replaces it instead of appending to
        ' it.
        inputString.txtInput.SelectAll()
        inputString.txtInput.Focus()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Text that is only whitespace counts as empty, although the trimmed form is used only for
        ' this test.
        If inputString.txtInput.Text.Trim.Length <= 0 Then
            AppInfoMessage(GetResValue("PLEASE_ENTER_A_VALUE_FRMINPUTSTRING_BTNOK_CLICK", "Please enter a value!"), GetResValue("ENTER_NAME_FRMINPUTSTRING_BTNOK_CLICK", "Enter Name"))
            Exit Sub
        End If

        ' Example: a 100-character trees path plus a 170-character name gives 270, over 260, so it
        ' is rejected. A path of 248 characters or more is rejected whatever the name. The
        ' untrimmed text length is counted.
        If (mobjController.ReportingTreesPath.Length + inputString.txtInput.Text.Length >= 260) Or mobjController.ReportingTreesPath.Length >= 248 Then
            AppInfoMessage(GetResValue("THE_SPECIFIED_PATH_FRMINPUTSTRING_BTNOK_CLICK", "The specified path, file name or both are too long. The fully qualified file name must be less than 260 characters, and the directory name must be less than 248 characters."), GetResValue("FILE_NAME_TOO_LONG_FRMINPUTSTRING_BTNOK_CLICK", "File Name too long"))
            Exit Sub
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Hide()
    End Sub

    Private Sub txtInputString_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub txtInputString_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)

        ' Enter runs the same validation as the OK button, so invalid input still shows its
        ' message and keeps the dialog open.
        If e.Key = System.Windows.Input.Key.Enter Then
            btnOK_Click(sender, e)
        End If
    End Sub
End Class
