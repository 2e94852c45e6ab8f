''' <summary>
''' Single-choice dialog over a list of names (the reporting trees): InputSelectMetro's list in a window, as
''' frmInputSelectMetro2 shows a result set; the caller reads InputValue after the dialog returns OK.
''' </summary>
Public Class frmInputSelect
    Inherits System.Windows.Forms.Form

    Private ReadOnly inputString As New InputSelectMetro

    Public ReadOnly Property InputValue As String
        Get
            Return CStr(inputString.lstInput.SelectedItem)
        End Get
    End Property

    Sub New(ByVal Values() As String, ByVal Description As String)
        Controls.Add(New System.Windows.Forms.Integration.ElementHost With {.Dock = DockStyle.Fill, .Child = inputString})
        ClientSize = New System.Drawing.Size(304, 232)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        Text = GetResValue("SELECT_A_VALUE_FRMINPUTSELECT", "Select a Value")
        inputString.lstInput.ItemsSource = Values
        ' The frame sets its own caption when it loads; the description follows it.
        AddHandler inputString.Loaded, Sub() inputString.lblDescription.Content = Description
        AddHandler inputString.btnOK.Click, AddressOf btnOK_Click
        AddHandler inputString.lstInput.MouseDoubleClick, AddressOf btnOK_Click
        AddHandler inputString.btnCancel.Click, Sub() Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        If inputString.lstInput.SelectedIndex < 0 Then
            MessageBox.Show(GetResValue("PLEASE_SELECT_A_VALUE_FRMINPUTSELECT_BTNOK_CLICK", "Please select a value!"), GetResValue("ENTER_NAME_FRMINPUTSELECT_BTNOK_CLICK", "Enter Name"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            DialogResult = System.Windows.Forms.DialogResult.OK
            Close()
        End If
    End Sub

End Class
