' A dialog that lets the user either type a name for a new reporting tree or distribution
' template, or pick an existing one from a drop-down. Callers set ObjectType, and optionally
' OnlyAllowSelect, before the form loads. Load then chooses the folder for that type and fills the
' combo box from the manager's TreeList. OK checks the chosen mode and hides the form with
' DialogResult OK. Callers then read CreateNew, NewTreeName or SelectedTree from the still-live
' instance.
Imports System.Windows.Forms

Public Class frmReportTreeCreateOrModify
    Public Enum eSupportedObjectTypes
        eTree = 1
        ePublishDirective = 2
    End Enum
    Private mblnOnlyAllowSelect As Boolean = False
    Private _SelectExistingCaption As String
    Public Sub New(Optional ByVal SelectExistingCaption As String = "")
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _SelectExistingCaption = SelectExistingCaption
    End Sub
    Private mstrObjectTypeName As String
	Public Property ObjectTypeName() As String
		Get
			Return mstrObjectTypeName
		End Get
		Set(ByVal value As String)
			mstrObjectTypeName = value
		End Set
	End Property
    Private meObjectType As eSupportedObjectTypes = eSupportedObjectTypes.eTree
    ''' <summary>
    ''' Besides storing the value, the setter fills ObjectTypeName with a localized label used in
    ''' the OK validation messages; a value outside the two members changes only the stored type.
    ''' </summary>
    Public Property ObjectType As eSupportedObjectTypes
        Get
            Return meObjectType
        End Get
        Set(ByVal value As eSupportedObjectTypes)
            meObjectType = value
            If value = [eSupportedObjectTypes].eTree Then
                ObjectTypeName = GetResValue("ZENLALIN_ADDEDIT_REPORTINGTREE_DESCRIPTION", "Reporting Tree")
            ElseIf value = [eSupportedObjectTypes].ePublishDirective Then
                ObjectTypeName = GetResValue("ZENLALIN_ADDEDIT_PUBLISHDIRECTIVE_DESCRIPTION", "Distribution Template")
            End If
        End Set
    End Property
	Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
		' Each mode has its own rule: create needs a name that is not blank after trimming (e.g. "
		' " trims to length 0 and is rejected), and edit needs a combo selection.
		If radCreateNew.Checked And txtTreeName.Text.Trim.Length <= 0 Then
			MessageBox.Show(GetResValue("ENTER_A_NAME_FRMREPORTTREECREATEORMODIFY_BTNOK_CLICK", "Please enter a name for the ") & mstrObjectTypeName, GetResValue("ENTER_NAME1_FRMREPORTTREECREATEORMODIFY_BTNOK_CLICK", "Enter Name"), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
		ElseIf radEditExisting.Checked And cboReportTrees.SelectedItem Is Nothing Then
			MessageBox.Show(GetResValue("PLEASE_SELECT_FRMREPORTTREECREATEORMODIFY_BTNOK_CLICK", "Please select a ") & mstrObjectTypeName, GetResValue("ENTER_NAME2_FRMREPORTTREECREATEORMODIFY_BTNOK_CLICK", "Enter Name"), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
		Else
			' Hiding rather than closing keeps the controls alive, so CreateNew, NewTreeName and
			' SelectedTree can still be read after ShowDialog returns.
			Me.DialogResult = Windows.Forms.DialogResult.OK
			Me.Hide()
		End If
	End Sub

	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
		' Hiding a modal form ends ShowDialog; unlike OK, this handler assigns no DialogResult
		' itself.
		Me.Hide()
    End Sub
    Public ReadOnly Property CreateNew As Boolean
        Get
            Return radCreateNew.Checked
        End Get
    End Property
    ''' <summary>
    ''' This and radCreateNew_CheckedChanged do the same thing, so whichever radio fires first, only
    ''' the control for the checked mode is shown.
    ''' </summary>
    Private Sub radEditExisting_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radEditExisting.CheckedChanged
        cboReportTrees.Visible = radEditExisting.Checked
        txtTreeName.Visible = radCreateNew.Checked
    End Sub

    Private Sub frmReportTreeCreateOrModify_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelpFile()
    End Sub

	Private Sub frmReportTreeCreateOrModify_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Me.Text = GetResValue("ZENLALIN_ADDEDIT_TREE_TITLE", "Choose option")
		Me.radCreateNew.Text = GetResValue("ZENLALIN_ADDEDIT_TREE_OPTION_NEWTREE", "Create New Report Tree")
		Me.radEditExisting.Text = GetResValue("ZENLALIN_ADDEDIT_TREE_OPTION_EDITTREE", "Edit Existing Report Tree")
		Me.btnOK.Text = GetResValue("ZENLALIN_ADDEDIT_TREE_OK", "OK")
		Me.btnCancel.Text = GetResValue("ZENLALIN_ADDEDIT_TREE_CANCEL", "Cancel")

		' An empty caption, the constructor's default, keeps the localized edit-option text set
		' just above.
		If _SelectExistingCaption.Length > 0 Then
			'if the calling code wants to change the caption, then do it
			Me.radEditExisting.Text = _SelectExistingCaption
		End If

		Dim oTreeXMLs(), sTreeXML, strFilePath As String

		' The folder depends on ObjectType, so that property must be assigned before the form
		' loads.
		If ObjectType = eSupportedObjectTypes.eTree Then
			strFilePath = modReportingTrees.GetReportingTreesPath
		ElseIf ObjectType = eSupportedObjectTypes.ePublishDirective Then
			strFilePath = modReportingTrees.GetPublishingDirectivePath
		End If

		Dim objReportTreeMgr As New Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeManager(strFilePath)

		oTreeXMLs = objReportTreeMgr.TreeList
		For Each sTreeXML In oTreeXMLs
			' Removing the folder path from each entry makes the combo show names relative to that
			' folder; for an entry of strFilePath & "Sales", the item is "Sales".
			Me.cboReportTrees.Items.Add(sTreeXML.Replace(strFilePath, ""))
		Next
	End Sub

    Public ReadOnly Property SelectedTree As String
        Get
            ' Throws if nothing is selected, so this is only valid after OK in edit mode, where
            ' btnOK_Click requires a selection.
            Return cboReportTrees.SelectedItem.ToString
        End Get
    End Property
    Public ReadOnly Property NewTreeName As String
        Get
            Return txtTreeName.Text
        End Get
    End Property

    Private Sub radCreateNew_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles radCreateNew.CheckedChanged
        cboReportTrees.Visible = radEditExisting.Checked
        txtTreeName.Visible = radCreateNew.Checked
    End Sub
    Public Property OnlyAllowSelect As Boolean
        Get
            Return mblnOnlyAllowSelect
        End Get
        Set(value As Boolean)
            mblnOnlyAllowSelect = value
            ' True hides the create option and forces edit mode with the combo visible. False
            ' shows the create option again but leaves the current check state as it is.
            radCreateNew.Visible = Not value
            radEditExisting.Visible = True
            If value Then
                radEditExisting.Checked = True
                cboReportTrees.Visible = True
            End If
        End Set
    End Property
End Class
