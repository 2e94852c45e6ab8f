''' <summary>
''' A modal chooser built on a hosted WPF control that lets the user either name a new item or pick
''' an existing one from a list given at construction. The constructor stores the caption and the
''' list. Load wires the WPF control's events and fills the combo box, and the radio buttons and
''' combo box then keep each other in step. OK checks the chosen mode, sets DialogResult and hides
''' the form rather than disposing it, so a caller can read CreateNew, SelectedTree and NewTreeName
''' afterwards. Setting ObjectType picks the item name used in the check messages.
''' </summary>
Public Class frmTreeSelectWPF
    Inherits System.Windows.Forms.Form

    Dim mblnOnlyAllowSelect As Boolean = False
    Dim _SelectExistingCaption As String
    Dim _existingItems() As String
    Dim mstrObjectTypeName As String
    ''' <summary>
    ''' This default does not pass through the ObjectType setter, so ObjectTypeName stays Nothing
    ''' until ObjectType is assigned.
    ''' </summary>
    Dim meObjectType As eSupportedObjectTypes = eSupportedObjectTypes.eTree

    Public Property ObjectTypeName() As String
        Get
            Return mstrObjectTypeName
        End Get
        Set(ByVal value As String)
            mstrObjectTypeName = value
        End Set
    End Property
    Public Property ObjectType() As eSupportedObjectTypes
        Get
            Return meObjectType
        End Get
        Set(ByVal value As eSupportedObjectTypes)
            meObjectType = value
            ' Any other value keeps the previous ObjectTypeName.
            If value = eSupportedObjectTypes.eTree Then
                ObjectTypeName = GetResValue("ZENLALIN_FRMSELECTTREE_REPORTINGTREE_DESCRIPTION", "Reporting Tree")
            ElseIf value = eSupportedObjectTypes.ePublishDirective Then
                ObjectTypeName = GetResValue("ZENLALIN_FRMSELECTTREE_PUBLISHDIRECTIVE_DESCRIPTION", "Distribution Template")
            End If
        End Set
    End Property
    Public ReadOnly Property CreateNew() As Boolean
        Get
            Return reportingTreeSelect.radCreateNew.IsChecked
        End Get
    End Property
    Public ReadOnly Property SelectedTree() As String
        Get
            ' The items are the ComboBoxItem objects built in Load, so the selection is cast back
            ' to that type and its text content returned; no selection gives an empty string.
            Dim item As System.Windows.Controls.ComboBoxItem = reportingTreeSelect.cboReportTrees.SelectedItem

            If item Is Nothing Then
                Return String.Empty
            End If

            Return item.Content
        End Get
    End Property
    Public ReadOnly Property NewTreeName() As String
        Get
            Return reportingTreeSelect.txtTreeName.Text
        End Get
    End Property
    Public Enum eSupportedObjectTypes As Integer
        eTree = 1
        ePublishDirective = 2
    End Enum
    ''' <summary>
    ''' Load lists ExistingItems. Nothing or an empty array gives an empty list.
    ''' </summary>
    Public Sub New(Optional ByVal SelectExistingCaption As String = "", Optional ByVal ExistingItems() As String = Nothing)
        InitializeComponent()
        ' Kept for Load, which applies the caption and builds the combo items.
        _SelectExistingCaption = SelectExistingCaption
        _existingItems = ExistingItems
    End Sub

    Private Sub frmTreeSelectWPF_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        reportingTreeSelect.UpdateLayout()
    End Sub

    Private Sub frmTreeSelectWPF_HelpRequested(ByVal sender As System.Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelpFile()
    End Sub


    Private Sub frmTreeSelectWPF_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Handlers are attached in Load, after InitializeComponent has created the hosted control.
        AddHandler reportingTreeSelect.btnOK.Click, AddressOf btnOK_Click
        AddHandler reportingTreeSelect.btnCancel.Click, AddressOf btnCancel_Click
        AddHandler reportingTreeSelect.radCreateNew.Checked, AddressOf rad_Checked
        AddHandler reportingTreeSelect.radEditExisting.Checked, AddressOf rad_Checked
        AddHandler reportingTreeSelect.cboReportTrees.SelectionChanged, AddressOf cboReportTrees_SelectionChanged
        AddHandler reportingTreeSelect.txtTreeName.TextChanged, AddressOf txtTreeName_TextChanged


        ' An empty caption keeps the radio button's existing text.
        If _SelectExistingCaption.Length > 0 Then
            reportingTreeSelect.radEditExisting.Content = _SelectExistingCaption
        End If
        ' Nothing becomes an empty array, which leaves the combo box empty.
        Dim existingItems() As String = If(_existingItems, New String() {})

        Dim cbItems As System.Windows.Controls.ComboBoxItem

        Me.Text = GetResValue("CHOOSE_OPTION_FRMTREESELECTWPF", "Choose Option")

        For Each item As String In existingItems
            cbItems = New System.Windows.Controls.ComboBoxItem
            cbItems.FontFamily = reportingTreeSelect.cboReportTrees.FontFamily
            cbItems.Content = item
            cbItems.Padding = New System.Windows.Thickness(2, 2, 0, 0)

            reportingTreeSelect.cboReportTrees.Items.Add(cbItems)
        Next
    End Sub


   
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Create-new mode needs a name that is not blank after trimming, and edit mode needs a
        ' selected item. Either failure shows a message naming the item type and leaves the dialog
        ' open.
        If reportingTreeSelect.radCreateNew.IsChecked And reportingTreeSelect.txtTreeName.Text.Trim.Length <= 0 Then
            MessageBox.Show(GetResValue("PLEASE_ENTER_NAME_FRMTREEWPF_BTNOK_CLICK", "Please enter a name for the ") & mstrObjectTypeName, GetResValue("ENTER_NAME1_FRMTREESELECTWPF_BTNOK_CLICK", "Enter Name"), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Exit Sub
        End If

        If reportingTreeSelect.radEditExisting.IsChecked And reportingTreeSelect.cboReportTrees.SelectedItem Is Nothing Then
            MessageBox.Show(GetResValue("PLEASE_SELECT_FRMTREESELECTWPF_BTNOK_CLICK", "Please select a ") & mstrObjectTypeName, GetResValue("ENTER_NAME2_FRMTREESELECTWPF_BTNOK_CLICK", "Enter Name"), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Exit Sub
        End If

        ' Hidden rather than closed so the caller can still read the selection properties after
        ' ShowDialog returns.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' DialogResult is never set to OK here, so only btnOK reports success.
        Me.Hide()
    End Sub

    Private Sub rad_Checked(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If reportingTreeSelect.radCreateNew.IsChecked Then
            reportingTreeSelect.txtTreeName.Focus()
        End If

        ' Switching to edit mode selects the first item, which raises SelectionChanged; with an
        ' empty list nothing is selected and OK refuses.
        If reportingTreeSelect.radEditExisting.IsChecked AndAlso reportingTreeSelect.cboReportTrees.Items.Count > 0 Then
            reportingTreeSelect.cboReportTrees.SelectedIndex = 0
            reportingTreeSelect.cboReportTrees.Focus()
        End If
    End Sub

    Private Sub cboReportTrees_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Picking an item turns on edit-existing mode if it is not already on.
        If Not reportingTreeSelect.radEditExisting.IsChecked OrElse Not reportingTreeSelect.radEditExisting.IsChecked Then
            reportingTreeSelect.radEditExisting.IsChecked = True
        End If
    End Sub

    Private Sub txtTreeName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub
End Class
