' A Windows Forms dialog that hosts an inputCheckTest element, lists the supplied values in
' lstInput and hands back the chosen item through InputValue. The constructor loads the values and
' preselects the first one. Load wires the hosted OK and Cancel buttons. OK requires a selection,
' then sets DialogResult to OK and hides the form rather than closing it, so the caller can still
' read InputValue and GetDirectivesToUse afterwards.
Option Explicit On
Option Strict On

Partial Friend Class frmInputCheckTest

    Public Property ReportingUnitGuid As Guid

    Public Property treeFile As String

    Public Property DistributionDirectives As String

    Public ReadOnly Property InputValue() As String
        Get
            ' This needs a selected item, which btnOK_Click guarantees before it returns OK.
            Return inputCheckTest.lstInput.SelectedItem.ToString
        End Get
    End Property

    Sub New(Values() As String, Description As String)
        InitializeComponent()
        inputCheckTest.lblDescription.Content = Description
        inputCheckTest.DataSource.LoadDirectives(Values)
        ' Preselects the first loaded value so that OK succeeds without the user choosing one.
        inputCheckTest.lstInput.SelectedIndex = 0
    End Sub

    Function GetDirectivesToUse() As String
        Return inputCheckTest.DataSource.GetDirectivesToUse()
    End Function

    Private Sub frmInputString_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        inputCheckTest.UpdateLayout()
    End Sub

    Private Sub frmInputCheckTest_HelpRequested(sender As Object, hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelpFile()
    End Sub

    Private Sub frmInputString_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The buttons belong to the hosted element, so their Click events are wired here instead
        ' of with Handles.
        AddHandler inputCheckTest.btnOK.Click, AddressOf btnOK_Click
        AddHandler inputCheckTest.btnCancel.Click, AddressOf btnCancel_Click
        Me.Text = GetResValue("SELECT_A_VALUE_FRMINPUTCHECKTEST", "Select a Value")

        inputCheckTest.lstInput.Focus()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If inputCheckTest.lstInput.SelectedIndex < 0 Then
            MessageBox.Show(GetResValue("PLEASE_SELECT_A_VALUE_FRMINPUTCHECKTEST_BTNOK_CLICK", "Please select a value!"), _
                           GetResValue("ENTER_NAME_FRMINPUTCHECKTEST_BTNOK_CLICK", "Enter Name"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' This only hides the form and leaves DialogResult unset.
        Me.Hide()
    End Sub
End Class
