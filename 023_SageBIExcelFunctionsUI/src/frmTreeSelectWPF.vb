' Modal chooser: the user either names a new item or picks one from a supplied list, using the
' radio buttons, combo box and text box of the WPF reportingTreeSelect control. The constructor
' stores an optional caption and item list, and Load wires the control's events, applies the
' caption and fills the combo. OK checks that the chosen mode has a name or a selection, then sets
' DialogResult and hides the form. Callers then read CreateNew, SelectedTree and NewTreeName.
' ObjectType sets the noun appended to validation messages.
Imports System.Windows.Controls
Imports System.Windows.Forms.Integration

Public Class frmTreeSelectWPF

    Public Enum eSupportedObjectTypes
        eTree = 1
        ePublishDirective = 2
    End Enum

    'Variables
    Private mblnOnlyAllowSelect As Boolean = False

    Private _SelectExistingCaption As String
    Private _existingItems() As String
    Private mstrObjectTypeName As String
    Public Property ObjectTypeName() As String
        Get
            Return mstrObjectTypeName
        End Get
        Set(ByVal value As String)
            mstrObjectTypeName = value
        End Set
    End Property

    ''' <summary>
    ''' The field initializer bypasses the ObjectType setter, so ObjectTypeName stays Nothing until
    ''' ObjectType is assigned.
    ''' </summary>
    Private meObjectType As eSupportedObjectTypes = eSupportedObjectTypes.eTree

    Public Property ObjectType() As eSupportedObjectTypes
        Get
            Return meObjectType
        End Get
        Set(ByVal value As eSupportedObjectTypes)
            meObjectType = value
            ' Only the two enum values set a noun; any other value leaves ObjectTypeName
            ' unchanged.
            If value = eSupportedObjectTypes.eTree Then
                ObjectTypeName = "Reporting Tree"
            ElseIf value = eSupportedObjectTypes.ePublishDirective Then
                ObjectTypeName = "Distribution Template"
            End If

        End Set
    End Property

    'Exposed properties
    Public ReadOnly Property CreateNew() As Boolean
        Get
            Return Me.reportingTreeSelect.radCreateNew.IsChecked
        End Get
    End Property

    Public ReadOnly Property SelectedTree() As String
        Get
            Dim objCurCBItem As ComboBoxItem

            ' Items are the ComboBoxItems added in Load; with no selection the cast yields
            ' Nothing.
            objCurCBItem = CType(Me.reportingTreeSelect.cboReportTrees.SelectedItem, ComboBoxItem)

            ' No selection returns "" through assignment to the property name.
            If objCurCBItem Is Nothing Then
                'no tree is selected...
                SelectedTree = ""

            Else

                Return CType(objCurCBItem.Content, String)

            End If

        End Get
    End Property

    Public ReadOnly Property NewTreeName() As String
        Get
            Return Me.reportingTreeSelect.txtTreeName.Text
        End Get
    End Property


    ''' <summary>
    ''' An empty caption keeps the designer's text for the edit-existing option, and a Nothing list
    ''' leaves the combo empty.
    ''' </summary>
    Public Sub New(Optional ByVal SelectExistingCaption As String = "", _
        Optional ByVal ExistingItems() As String = Nothing)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.


        'Check for custom tree caption and trees
        _SelectExistingCaption = SelectExistingCaption
        _existingItems = ExistingItems

    End Sub


    Private Sub frmTreeSelectWPF_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Me.reportingTreeSelect.UpdateLayout()
    End Sub

    Private Sub frmTreeSelectWPF_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

        'Launch help
        modReportingManagement.ShowHelpFile()

    End Sub

    Private Sub frmTreeSelectWPF_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Handlers are attached in Load, after the hosted control exists.
        AddHandler Me.reportingTreeSelect.btnOK.Click, AddressOf btnOK_Click
        AddHandler Me.reportingTreeSelect.btnCancel.Click, AddressOf btnCancel_Click
        AddHandler Me.reportingTreeSelect.radCreateNew.Checked, AddressOf rad_Checked
        AddHandler Me.reportingTreeSelect.radEditExisting.Checked, AddressOf rad_Checked
        AddHandler Me.reportingTreeSelect.cboReportTrees.SelectionChanged, AddressOf cboReportTrees_SelectionChanged
        AddHandler Me.reportingTreeSelect.txtTreeName.TextChanged, AddressOf txtTreeName_TextChanged

        ' The edit-existing caption is replaced only when a non-empty caption was given.
        If Me._SelectExistingCaption.Length > 0 Then
            Me.reportingTreeSelect.radEditExisting.Content = Me._SelectExistingCaption
        End If


        'Load trees

        For Each strCurTree As String In If(Me._existingItems, New String() {})

            With Me.reportingTreeSelect.cboReportTrees

                ' Each item's Content is the plain string, which SelectedTree later reads back.
                Dim cbItem As New ComboBoxItem

                cbItem.FontFamily = Me.reportingTreeSelect.cboReportTrees.FontFamily
                cbItem.Content = CType(strCurTree, String)
                cbItem.Padding = New Windows.Thickness(2, 2, 0, 0)
                .Items.Add(cbItem)

            End With

        Next

        Me.Text = GetResValue("CHOOSE_OPTION_FRMTREESELECTWPF", "Choose Option")

    End Sub
    ''' <summary>
    ''' Rejects create-new with a blank or whitespace-only name, and edit-existing with no
    ''' selection. Each failure shows a message and keeps the form open.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'Close the form successfully


        If Me.reportingTreeSelect.radCreateNew.IsChecked And Me.reportingTreeSelect.txtTreeName.Text.Trim.Length = 0 Then

            MessageBox.Show(modLangResource.GetResValue("PLEASE_ENTER_NAME_FRMTREEWPF_BTNOK_CLICK", "Please enter a name for the ") & Me.mstrObjectTypeName, modLangResource.GetResValue("ENTER_NAME1_FRMTREESELECTWPF_BTNOK_CLICK", "Enter Name"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub

        End If


        If Me.reportingTreeSelect.radEditExisting.IsChecked And Me.reportingTreeSelect.cboReportTrees.SelectedItem Is Nothing Then

            MessageBox.Show(modLangResource.GetResValue("PLEASE_SELECT_FRMTREESELECTWPF_BTNOK_CLICK", "Please select a ") & Me.mstrObjectTypeName, modLangResource.GetResValue("ENTER_NAME2_FRMTREESELECTWPF_BTNOK_CLICK", "Enter Name"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub

        End If


        ' The result is set before hiding, so the caller of ShowDialog can tell OK apart from
        ' Cancel.
        Me.DialogResult = DialogResult.OK
        Me.Hide()


    End Sub

    ''' <summary>
    ''' Only hides the form and never sets DialogResult to OK.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'Close form
        Me.Hide()

    End Sub

    ''' <summary>
    ''' Shared by both radio buttons. Create-new moves focus to the name box, and edit-existing
    ''' selects and focuses the first item when the list has any.
    ''' </summary>
    Private Sub rad_Checked(ByVal sender As Object, ByVal e As System.EventArgs)

        If Me.reportingTreeSelect.radCreateNew.IsChecked.GetValueOrDefault Then
            Me.reportingTreeSelect.txtTreeName.Focus()
        End If


        If Me.reportingTreeSelect.radEditExisting.IsChecked.GetValueOrDefault AndAlso Me.reportingTreeSelect.cboReportTrees.Items.Count > 0 Then
            Me.reportingTreeSelect.cboReportTrees.SelectedIndex = 0
            Me.reportingTreeSelect.cboReportTrees.Focus()
        End If

    End Sub
    ''' <summary>
    ''' Picking an item switches the dialog into edit-existing mode.
    ''' </summary>
    Private Sub cboReportTrees_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        If Not Me.reportingTreeSelect.radEditExisting.IsChecked Then
            Me.reportingTreeSelect.radEditExisting.IsChecked = True
        End If

    End Sub
    Private Sub txtTreeName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)


    End Sub
End Class
