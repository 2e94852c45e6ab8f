''' <summary>
''' Asks for one line of text and returns it through InputValue, with the window title taken from
''' the prompt. The constructor sets the prompt, the default text and a 190-character typing limit,
''' and Load wires the buttons and the Enter key. OK accepts only non-blank text whose length, added
''' to the reporting-trees folder length, stays within the limits, and then closes with an OK
''' result. Cancel closes without one.
''' </summary>
Public Class frmInputStringMetro

    Public ReadOnly Property InputValue() As String
        Get
            Return inputString.txtInput.Text
        End Get
    End Property

    Sub New(Optional ByVal Description As String = "", Optional ByVal DefaultValue As String = "")

        ' This call is required by the designer.
        InitializeComponent()
        inputString.txtInput.MaxLength = 190
        inputString.lblDescription.Content = Description
        inputString.txtInput.Text = DefaultValue
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub frmInputString_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated

        inputString.UpdateLayout()
    End Sub


    Private Sub frmInputString_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        modCommon.ShowHelpFile()
    End Sub

    Private Sub frmInputString_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        AddHandler inputString.btnOK.Click, AddressOf btnOK_Click
        AddHandler inputString.btnCancel.Click, AddressOf btnCancel_Click
        AddHandler inputString.txtInput.TextChanged, AddressOf txtInputString_TextChanged
        AddHandler inputString.txtInput.KeyUp, AddressOf txtInputString_KeyUp

        ' The label holds the constructor's Description, so the title repeats it and is empty when
        ' no description is given.
        Me.Text = CStr(inputString.lblDescription.Content)
        inputString.txtInput.SelectAll()
        inputString.txtInput.Focus()

    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Whitespace-only text is refused, though the length check below counts the untrimmed
        ' text.
        If inputString.txtInput.Text.Trim.Length <= 0 Then

            AppInfoMessage(GetResValue("PLEASE_ENTER_A_VALUE_FRMINPUTSTRING_BTNOK_CLICK", "Please enter a value!"), GetResValue("ENTER_NAME_FRMINPUTSTRING_BTNOK_CLICK", "Enter Name"))
            Exit Sub
        End If
        ' For example, a 200-character folder with a 59-character name gives 259 and passes, while
        ' a 60-character name gives 260 and is refused. A folder of 248 characters or more refuses
        ' any name.
        If (modReportingTrees.GetReportingTreesPath.Length + inputString.txtInput.Text.Length) >= 260 Or modReportingTrees.GetReportingTreesPath.Length >= 248 Then

            AppInfoMessage(GetResValue("THE_SPECIFIED_PATH_FRMINPUTSTRING_BTNOK_CLICK", "The specified path, file name or both are too long. The fully qualified file name must be less than 260 characters, and the directory name must be less than 248 characters."), GetResValue("FILE_NAME_TOO_LONG_FRMINPUTSTRING_BTNOK_CLICK", "File Name too long"))

            Exit Sub
        End If
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub


    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub


    Private Sub txtInputString_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub


    ''' <summary>
    ''' Enter runs OK's checks on key release, so a refused value leaves the dialog open.
    ''' </summary>
    Private Sub txtInputString_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = System.Windows.Input.Key.Return Then
            btnOK_Click(sender, e)
        End If
    End Sub
End Class
