Imports EmailSettings = Evdavia.NET.Publishing.EmailSettings

''' <summary>
''' Settings for e-mail distribution: how mail goes out (Exchange, SMTP or the MAPI mail client)
''' and the SMTP server, kept in the settings file the publishing engine reads (EmailSettings).
''' </summary>
Public Class frmDistributionSettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The file both the constructor reads and SaveAndClose writes: the caller's path, or
    ''' EmailSettings.xml under the local application data folder when the caller passes an empty
    ''' string.
    ''' </summary>
    Private ReadOnly mstrSettingsFile As String
    ''' <summary>
    ''' DropDownList limits the choice to the enum names added in the constructor, so SelectedItem
    ''' is either one of those names or Nothing.
    ''' </summary>
    Private ReadOnly cboOption As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtServer As New TextBox, txtAddress As New TextBox, txtUser As New TextBox
    Private ReadOnly txtPassword As New TextBox With {.UseSystemPasswordChar = True}
    ''' <summary>
    ''' Minimum stays at the default 0, so a stored port outside 0 to 65535 makes the assignment in
    ''' the constructor throw.
    ''' </summary>
    Private ReadOnly numPort As New NumericUpDown With {.Maximum = 65535}
    Private ReadOnly chkSSL As New CheckBox

    Public Sub New(Optional ByVal SettingsFile As String = "")
        mstrSettingsFile = If(SettingsFile.Length > 0, SettingsFile, IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evdavia", "EmailSettings.xml"))
        Text = GetResValue("RIBBONDESIGNER_DISTRIBUTION_SETTINGS", "Distribution Settings")
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoSize = True}
        cboOption.Items.AddRange([Enum].GetNames(GetType(EmailSettings.MailServerOption)))
        ' Labels and inputs pair by index, so both arrays must keep the same order and length; the
        ' loop adds a label and then its control, filling the two columns row by row.
        Dim labels() As String = {"Mail server", "SMTP server", "E-mail address", "User name", "Password", "Port", "Use SSL"}
        Dim inputs() As Control = {cboOption, txtServer, txtAddress, txtUser, txtPassword, numPort, chkSSL}
        For i As Integer = 0 To labels.Length - 1
            ' The resource key is built from the English label, which is also the fallback:
            ' "E-mail address" gives ZENLALIN_DISTSETTINGS_EMAIL_ADDRESS.
            layout.Controls.Add(New Label With {.Text = GetResValue("ZENLALIN_DISTSETTINGS_" & labels(i).ToUpper.Replace(" ", "_").Replace("-", ""), labels(i)), .AutoSize = True})
            layout.Controls.Add(inputs(i))
        Next
        Dim btnOK As New Button With {.Text = GetResValue("ZENLALIN_OK", "OK")}
        AddHandler btnOK.Click, Sub() SaveAndClose()
        layout.Controls.Add(btnOK)
        Controls.Add(layout)
        AcceptButton = btnOK

        Dim settings As New EmailSettings(mstrSettingsFile)
        ' Only a defined enum value selects an item; otherwise the combo stays empty and an empty
        ' MailServerOption element is saved.
        If [Enum].IsDefined(GetType(EmailSettings.MailServerOption), settings._MailServerOption) Then cboOption.SelectedItem = settings._MailServerOption.ToString
        txtServer.Text = settings.SMTPOutgoingMailServer
        txtAddress.Text = settings.SMTPEmailAddr
        txtUser.Text = settings.SMTPLogonUserName
        txtPassword.Text = settings.SMTPPassword
        numPort.Value = settings.PortNumber
        chkSSL.Checked = settings.useSSL
    End Sub

    ''' <summary>Writes the settings file (the elements EmailSettings reads).</summary>
    Public Sub SaveAndClose()
        ' Creating the folder does nothing when it already exists, and it lets the first save
        ' under the default path succeed.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(mstrSettingsFile))
        Dim x As New XElement("EmailSettings",
            New XElement("MailServerOption", If(cboOption.SelectedItem, "")),
            New XElement("SMTPOutgoingMailServer", txtServer.Text), New XElement("SMTPEmailAddr", txtAddress.Text),
            New XElement("SMTPLogonUserName", txtUser.Text), New XElement("SMTPPassword", txtPassword.Text),
            New XElement("PortNumber", CInt(numPort.Value)), New XElement("useSSL", chkSSL.Checked))
        x.Save(mstrSettingsFile)
        Close()
    End Sub

    Private Sub frmDistributionSettings_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' Runs however the form closes, including through SaveAndClose, so the flag is always
        ' cleared.
        Globals.ThisAddIn.DistSettingsOpen = False
    End Sub
End Class
