' Lets the user tick distribution instructions in a hosted WPF checked list and returns them as
' one semicolon-separated string in DistributionDirectives. The constructor fills the list from
' the given values and selects the first row. OK builds the string from the checked items and
' closes with DialogResult OK, while Cancel only hides the form.
Imports Evdavia.NET.Publishing
Imports Evdavia.NET.PublishingEngine
Imports icsBackend
Public Class frmDirectivesSelect
    Inherits System.Windows.Forms.Form

    Private _ReportingUnitGuid As Guid
    Public Property ReportingUnitGuid As Guid
        Get
            ReportingUnitGuid = _ReportingUnitGuid
        End Get
        Set(ByVal value As Guid)
            _ReportingUnitGuid = value
        End Set
    End Property
    Private _treeFile As String
    Public Property treeFile As String
        Get
            treeFile = _treeFile
        End Get
        Set(ByVal value As String)
            _treeFile = value
        End Set
    End Property
    Private _DistributionDirectives As String
    Public Property DistributionDirectives As String
        Get
            DistributionDirectives = _DistributionDirectives
        End Get
        Set(ByVal value As String)
            _DistributionDirectives = value
        End Set
    End Property

    Public Sub New(ByVal Values() As String, ByVal Description As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.inputString.lblDescription.Content = Description
        Me.inputString.DataSource.SetSelectedValues(Values)
        ' Selecting the first row means OK normally goes on to read the checked items instead of
        ' returning an empty string.
        Me.inputString.lstInput.SelectedIndex = 0

    End Sub

    Private Sub frmInputString_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        inputString.UpdateLayout()
    End Sub


    Private Sub frmDirectivesSelect_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelpFile()
    End Sub

    Private Sub frmInputString_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        AddHandler inputString.btnOK.Click, AddressOf btnOK_Click
        AddHandler inputString.btnCancel.Click, AddressOf btnCancel_Click
        inputString.lstInput.Focus()
        ' Always replaces the title with the resource text, whatever the caller set.
        Me.Text = GetResValue("SELECT_INSTRUCTIONS", "Select Instruction(s)")
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' A negative SelectedIndex means no row is selected, and the result is an empty string.
        If inputString.lstInput.SelectedIndex < 0 Then
            _DistributionDirectives = ""
        Else
            ' Each checked item's name is appended with a trailing semicolon. For example, checked
            ' Email and Print give "Email;Print;", and the last character is removed below to
            ' leave "Email;Print".
            For Each ParentItem As CheckedListboxItem In inputString.lstInput.Items
                If ParentItem.Checked = True Then
                    _DistributionDirectives = _DistributionDirectives & ParentItem.Name & ";"
                End If
            Next
            ' If() turns Nothing into an empty string when no item was checked, so Trim and Length
            ' do not fail.
            _DistributionDirectives = If(_DistributionDirectives, "").Trim()
            If _DistributionDirectives.Length > 0 Then
                _DistributionDirectives = _DistributionDirectives.Remove(_DistributionDirectives.Length - 1, 1) 'remove trailing semicolon
            End If
        End If

        Me.DialogResult = System.Windows.Forms.DialogResult.OK

        Me.Close()
    End Sub


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Hides the form without setting DialogResult or changing DistributionDirectives.
        Me.Hide()
    End Sub

End Class
