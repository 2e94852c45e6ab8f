''' <summary>
''' Runs a dialog where the user assigns unmapped source categories to reporting groups and edits
''' the group list. The constructor keeps the caller's group dictionary (hidden key to display
''' name), mapped dictionary (source name to group key) and unmapped list by reference, so every
''' Add, Remove, Unmap All, add-group and delete-group action changes those same collections. Each
''' action changes the collections first and then rebuilds the affected list views through the
''' Refresh methods. The MAP FROM list shows only the entries whose group key equals the selected
''' group's hidden key. OK hides the form with DialogResult.OK only when no unmapped names remain or
''' MapperDesignMode is True; Cancel hides it with DialogResult.Cancel, and the caller reads results
''' through MappedItems.
''' </summary>
Public Class frmMAPDATA
    ' Things taht have changed in this form: - 
    ' allow cats to be added to map to.  ADD button beside MapTO cats
    ' allow cats to be deletedfrom map to. REMOVE buttin beside MapTo cats.
    ' Include in this form the MapFrom representative in bits and peices.

    Private mdictmapTO As Dictionary(Of String, String)
    ''' <summary>
    ''' Maps a source category name (key) to the key of a group in mdictmapTO (value), so one group
    ''' can hold many names but a name can sit in only one group.
    ''' </summary>
    Private mdictmapped As Dictionary(Of String, String)
    ''' <summary>
    ''' Source names not yet in mdictmapped; Add moves names out of it and Remove or Unmap All puts
    ''' them back.
    ''' </summary>
    Private mlstunMapped As List(Of String)
    Private mblnDesignMode As Boolean


    ''' <summary>
    ''' Set only by Cancel and OK and read in FormClosing; nothing resets them.
    ''' </summary>
    Private blnCancelPressed As Boolean
    Private blnOKPressed As Boolean
    Dim mstrHelpFilePath As String

    Public Sub New(ByVal titleDesc As String, ByVal description As String, ByVal mapTODesc As String, ByVal mapFROMDesc As String, ByVal unMappedDesc As String, ByVal mapTO As Dictionary(Of String, String), ByVal mapped As Dictionary(Of String, String), ByVal unMapped As List(Of String), ByVal MapColumnName As String, ByVal NewColumnMappedName As String, ByVal HelpFilePath As String)

        InitializeComponent()

        Dim IconHandle As IntPtr = My.Resources._32_do_account_mappings.GetHicon()
        Dim Icon As Icon = System.Drawing.Icon.FromHandle(IconHandle)

        Me.Icon = Icon
        Panel1.BackColor = Color.FromArgb(153, 180, 209)
        Panel2.BackColor = Color.FromArgb(153, 180, 209)
        mstrHelpFilePath = HelpFilePath
        Me.Text = titleDesc
        lblDescription.Text = description
        lblMapTO.Text = mapTODesc
        lblMapFROM.Text = mapFROMDesc
        lblUnmapped.Text = unMappedDesc
        lblMapColumnName.Text = MapColumnName
        lblNewColumnMappedName.Text = NewColumnMappedName
        m_wndToolTip.IsBalloon = True
        m_wndToolTip.ShowAlways = True
        lblMapTO.Text = mapTODesc
        lblMapFROM.Text = mapFROMDesc
        lblMapColumnName.Visible = False
        lblNewColumnMappedName.Visible = False

        ' These are assignments of references, not copies, so the caller's own dictionaries and
        ' list change as the user edits.
        mdictmapTO = mapTO
        mdictmapped = mapped
        mlstunMapped = unMapped

        RefreshMapTo()

        Dim lvwItm As ListViewItem
        For Each strunmapped As String In mlstunMapped
            lvwItm = New ListViewItem(New String() {strunmapped})
            lvwUnmapped.Items.Add(lvwItm)
        Next
        ' Column 0 holds the group key and is hidden by zero width; only the display name in
        ' column 1 is seen.
        lvwMapTO.Columns(0).Width = 0
        lvwMapTO.Columns(1).Width = (lvwMapTO.Width * 2)
        lvwMapFROM.Columns(0).Width = 0
        lvwMapFROM.Columns(1).Width = (lvwMapFROM.Width * 2)
        lvwUnmapped.Columns(0).Width = (lvwUnmapped.Width * 2)
        ' Preselects the first group so that Add has a target and the MAP FROM list has a group to
        ' filter on.
        If lvwMapTO.Items.Count > 0 Then
            lvwMapTO.Items(0).Selected = True
        End If
        ' The text-editing and group add/delete buttons are hidden here; btnAdd and btnDelete
        ' still reach the same group handlers.
        cmdEditBigDesc.Visible = False
        cmdEditOKAYButton.Visible = False
        cmdEditTitle.Visible = False
        cmdEditMapFromListDesc.Visible = False
        cmdEditMapToListDesc.Visible = False
        cmdEditUnmappedListDesc.Visible = False
        cmdAddCat.Visible = False
        cmdDeleteCat.Visible = False

        ' Closing the form by any path other than OK leaves the result as Cancel.
        Me.DialogResult = DialogResult.Cancel

    End Sub


    'MAP TO        MAP FROM        UNMAPPED
    '
    'FROM C(Dev)   SOURCE CAT NAME SOURCE CAT NAME   SORC CAT NAME
    'FROM D(Dev)   SOURCE CAT NAME
    'FROM C(Dev)   SOURCE CAT NAME

    Public ReadOnly Property MapperDesignMode() As Boolean
        Get
            Return mblnDesignMode
        End Get
    End Property
    Public ReadOnly Property MappedItems() As Dictionary(Of String, String)
        Get
            ' Returns the same dictionary the constructor received, including all edits made in
            ' the dialog.
            MappedItems = mdictmapped
        End Get
    End Property
    Private Sub RefreshMapTo()
        lvwMapTO.Items.Clear()
        Dim lvwItm As ListViewItem
        For Each kvp As KeyValuePair(Of String, String) In mdictmapTO
            ' Item Text is the key, which RefreshMapped and cmdDeleteCat compare against; the
            ' value is only displayed.
            lvwItm = New ListViewItem(New String() {kvp.Key, kvp.Value})
            lvwMapTO.Items.Add(lvwItm)
        Next

    End Sub
    Private Sub RefreshUnmapped()
        lvwUnmapped.Items.Clear()
        Dim lvwItm As ListViewItem
        For Each strunmapped As String In mlstunMapped
            lvwItm = New ListViewItem(New String() {strunmapped})
            lvwUnmapped.Items.Add(lvwItm)
        Next
    End Sub
    Private Sub RefreshMapped()
        ' With no group selected the MAP FROM list keeps its old contents rather than being
        ' cleared.
        If lvwMapTO.SelectedItems.Count = 0 Then Exit Sub
        lvwMapFROM.Items.Clear()
        Dim lvwItmSelectedCat As ListViewItem = lvwMapTO.SelectedItems(0)
        lvwMapFROM.Items.Clear()
        Dim lvwItm As ListViewItem
        For Each kvp As KeyValuePair(Of String, String) In mdictmapped


            ' Matches on the selected item's Text, which is the hidden group key, not the display
            ' name; column order is swapped so the source name lands in the visible second column.
            If kvp.Value = lvwItmSelectedCat.Text Then
                lvwItm = New ListViewItem(New String() {kvp.Value, kvp.Key})
                lvwMapFROM.Items.Add(lvwItm)
            End If

        Next
    End Sub
    ''' <summary>
    ''' Fires on deselection as well as selection, so RefreshMapped runs on both and reads whatever
    ''' SelectedItems holds then.
    ''' </summary>
    Private Sub lvwMapTO_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles lvwMapTO.ItemSelectionChanged
        RefreshMapped()
    End Sub
    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click

        '1. Validate
        '2. Add UNMAPPED markets to the MAPPED dictionary
        '3. Refresh

        Try
            If lvwMapTO.SelectedItems.Count = 0 Then Exit Sub
            ' Each selected source name gets the selected group's key; a name already in
            ' mdictmapped makes Dictionary.Add throw, which the Catch shows, and the two refresh
            ' calls are then skipped.
            For Each item In lvwUnmapped.SelectedItems
                mdictmapped.Add(CType(item, ListViewItem).Text, lvwMapTO.SelectedItems(0).Text)
                mlstunMapped.Remove(CType(item, ListViewItem).Text)
            Next

            RefreshMapped()
            RefreshUnmapped()

        Catch ex As Exception
            MsgBox(ex.Message, , LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_ERROR_OCCURRED1", "An error occurred"))
        End Try

    End Sub
    Private Sub cmdRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemove.Click

        Try
            If lvwMapTO.SelectedItems.Count = 0 Then Exit Sub
            If lvwMapFROM.SelectedItems.Count = 0 Then Exit Sub
            For Each item In lvwMapFROM.SelectedItems
                ' Column 1 is the source name; column 0 is the group key.
                mlstunMapped.Add(CType(item, ListViewItem).SubItems(1).Text)
                For Each kvry As KeyValuePair(Of String, String) In mdictmapped
                    If kvry.Key = CType(item, ListViewItem).SubItems(1).Text Then
                        ' Exit For right after Remove is needed because changing a dictionary
                        ' while it is being enumerated makes the next step of the For Each throw.
                        mdictmapped.Remove(kvry.Key)
                        Exit For
                    End If
                Next
            Next

            RefreshMapped()
            RefreshUnmapped()

        Catch ex As Exception
            MsgBox(ex.Message, , LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_ERROR_OCCURRED2", "An error occurred"))
        End Try


    End Sub
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Try
            blnOKPressed = True
            ' Both conditions are checked; with names still unmapped outside design mode the form
            ' stays open and DialogResult is unchanged.
            If mlstunMapped.Count > 0 And MapperDesignMode = False Then

                MessageBox.Show(LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_NEED_TO_BE_MAPPED", "All of your unmapped system categories need to be mapped to a reporting group to be used in reporting layouts. Please complete the mapping process."), LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_SYSTEM_CATEGORIES_MAPPING1", "System Categories Mapping"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub

            Else
                MessageBox.Show(LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_SUCCESSFULLY_MAPPED", "You have successfully mapped all your System Categories to Reporting Groups. Please note that to save these mappings for continued use you will need to use the save excel template function to link this workbook to your report."), LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_SYSTEM_CATEGORIES_MAPPING2", "System Category Mapping"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            ' Hide rather than Close keeps the form object alive so the caller can still read
            ' MappedItems.
            Me.DialogResult = DialogResult.OK
            Me.Hide()
        Catch ex As Exception
            MsgBox(ex.Message, , LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_ERROR_OCCURRED3", "An error occurred"))
        End Try

    End Sub
    ''' <summary>
    ''' The parameter is untyped, so Text is read and set by late binding on whatever control or
    ''' form is passed. An empty result, which InputBox also returns on Cancel, leaves the text
    ''' unchanged.
    ''' </summary>
    Private Sub EditFormElementText(ByVal element)
        Dim newtext As String = ""

        newTExt = InputBox(LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_ENTER_VALUE", "Enter value"), , element.Text)

        If Not String.IsNullOrEmpty(newTExt) Then element.Text = newtext

    End Sub

    Private Sub cmdEditTitle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditTitle.Click
        EditFormElementText(Me)

    End Sub

    Private Sub lvwMapTO_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lvwMapTO.KeyDown

    End Sub
    Private Sub cmdEditBigDesc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditBigDesc.Click
        EditFormElementText(lblDescription)
    End Sub

    Private Sub cmdEditMapToListDesc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditMapToListDesc.Click
        EditFormElementText(lblMapTO)
    End Sub

    Private Sub cmdEditMapFromListDesc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditMapFromListDesc.Click
        EditFormElementText(lblMapFROM)
    End Sub

    Private Sub cmdEditUnmappedListDesc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditUnmappedListDesc.Click
        EditFormElementText(lblUnmapped)
    End Sub

    Private Sub cmdEditOKAYButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditOKAYButton.Click
        EditFormElementText(cmdOK)

    End Sub

    Private Sub frmMAPDATA_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Clears TopMost each time the form is activated so it does not stay above other windows.
        TopMost = False
    End Sub
    ''' <summary>
    ''' Makes a new group name look the same but differ from existing ones by appending trailing
    ''' spaces. Names are compared after RTrim; MaxLen becomes the longest trailing-space run among
    ''' matches, and one more space is added. Example: existing "Sales" and "Sales " with new
    ''' "Sales" give cnt 2 and MaxLen 1, returning "Sales" plus two spaces, distinct from both. With
    ''' no match the name is returned unchanged.
    ''' </summary>
    Private Function GetNewCategoryPaddedIfExists(ByVal newCategory As String) As String

        Dim retCat As String
        Dim cnt As Integer
        Dim MaxLen As Integer

        retCat = newCategory
        cnt = 0
        MaxLen = 0
        If Not String.IsNullOrEmpty(retCat) Then

            For Each strCat As String In mdictmapTO.Values 'MapTO
                If RTrim(strCat) = RTrim(newCategory) Then
                    cnt = cnt + 1
                    If Len(strCat) - Len(RTrim(strCat)) > MaxLen Then MaxLen = Len(strCat) - Len(RTrim(strCat))

                End If
            Next
            If cnt > 0 Then retCat = retCat + New String(" "c, MaxLen + 1)
        End If

        Return retCat


    End Function
    Private Sub cmdAddCat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddCat.Click

        Dim newCat As String = ""
        newCat = InputBox(LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_ENTER_NAME", "Please enter a name for the new Row Reporting Group"), LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_ENTER_NEW_GROUP", "Enter new Group"))
        If Not String.IsNullOrEmpty(newCat) Then
            newCat = (GetNewCategoryPaddedIfExists(newCat))
            ' Each new group gets a fresh Guid string as key, so keys never collide even when
            ' display names look equal.
            mdictmapTO.Add(Guid.NewGuid.ToString, newCat)
        End If
        ' Runs even when the input was cancelled; clearing the list also clears its selection.
        RefreshMapTo()
    End Sub

    Private Sub cmdDeleteCat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteCat.Click

        ' Only the first selected group is handled; the outer Exit For stops after it.
        For Each item As ListViewItem In lvwMapTO.Items
            If item.Selected = True Then
                For Each kvp As KeyValuePair(Of String, String) In mdictmapTO
                    If kvp.Key = item.Text Then
                        'Check that  not in use anywhere.  If not then remove, else return message
                        For Each kvpmapped As KeyValuePair(Of String, String) In mdictmapped
                            ' A group that any mapped source name still points to is not removed;
                            ' the message is shown and the sub exits before RefreshMapTo.
                            If kvpmapped.Value = kvp.Key Then
                                MessageBox.Show(LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_CANNOT_REMOVE", "This Row Reporting Group is in use an therefore cannot be removed."), LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_GROUP_IN_USE", "Group in use"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Exit Sub
                            End If
                        Next
                        mdictmapTO.Remove(kvp.Key)
                        ' Leaves the enumeration immediately after Remove, since continuing over a
                        ' changed dictionary would throw.
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next

        RefreshMapTo()

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try

            blnCancelPressed = True
            Me.DialogResult = DialogResult.Cancel
            Me.Hide()

        Catch ex As Exception
            MsgBox(ex.Message, , LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_ERROR_OCCURRED4", "An error occurred"))
        End Try

    End Sub
    ''' <summary>
    ''' Returns True only when the user answers Yes to the warning that mapping done so far will be
    ''' lost.
    ''' </summary>
    Private Function confirmCancel() As Boolean
        If MessageBox.Show(LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_ALL_UNMAPPED_CATEGORIES", "All of your unmapped system categories need to be mapped to a reporting group to be used in reporting layouts. If you choose to cancel, any mapping you have done will be lost and you will be required to start the mapping process again." & Environment.NewLine & Environment.NewLine & " Would you like to cancel?"), LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_SYSTEM_CATEGORIES_MAPPING3", "System Categories Mapping"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub frmMAPDATA_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' When the form is closed by a route other than the OK or Cancel buttons, the close is
        ' allowed.
        If Not blnCancelPressed And Not blnOKPressed Then
            e.Cancel = False

        End If
    End Sub
    Private Sub frmMAPDATA_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Each caption comes from LangResource.GetResValue with a resource key and English text.
        lblGroupFrom.Text = LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_GROUP_FROM", "Group from:")
        lblGroupInto.Text = LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_GROUP_INTO", "Group into:")
        cmdAdd.Text = LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_ADD1", "Add")
        btnAdd.Text = LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_ADD2", "Add")
        cmdRemove.Text = LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_REMOVE", "Remove")
        btnDelete.Text = LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_DELETE", "Delete")
        Button1.Text = LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_UNMAPALL", "Unmap All")
        cmdOK.Text = LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_OK", "OK")
        cmdCancel.Text = LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_CANCEL", "Cancel")
    End Sub

    Private Sub lblDescription_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDescription.Click

    End Sub

    Private Sub ToolTip1_Popup(ByVal sender As Object, ByVal e As System.Windows.Forms.PopupEventArgs) Handles m_wndToolTip.Popup

    End Sub

    Private Sub picTipInstructions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picTipInstructions.Click
        ShowMappingToolHelp()
    End Sub
    Private Sub ShowMappingToolHelp()
        Dim strHelpFile As String
        ' The folder path is joined directly to "\evdavia.chm", and the language code is then read
        ' from that folder's name.
        strHelpFile = mstrHelpFilePath + "\evdavia.chm"
        ' If evdavia.chm is not in mstrHelpFilePath, a message is shown instead of showing
        ' help.
        If IO.File.Exists(strHelpFile) Then
            Dim helpTopic As String
            ' A "fr" folder gets the French topic path; every other value gets the English one.
            Select Case GetLanguageFromPath(strHelpFile).ToLower
                Case "fr"

                    helpTopic = "ReportDesigner/Onglet_Outil_BI/Outil_de_mappage/Processus_d_outil_de_mappage.htm"

                Case Else

                    helpTopic = "Report_Designer/Excel_Workbook/BI_Tools_Tab/Mapping_Tool/Mapping_Categories_into_Reporting_Groups.htm"

            End Select

            Help.ShowHelp(Me, strHelpFile, HelpNavigator.Topic, helpTopic)
        Else
            MessageBox.Show(String.Format(LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_HELP_FILE_NOT_EXISTS", "The help file {0} does not exist."), strHelpFile), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Takes the two characters before the last one of the path left after removing "\evdavia.chm".
    ''' Example: folder "C:\help\fr\" gives "c:\help\fr\\evdavia.chm", which becomes "c:\help\fr\"
    ''' (11 characters), and Mid(..., 9, 2) returns "fr". The folder therefore has to end with a
    ''' backslash for the code to land on the language letters.
    ''' </summary>
    Private Function GetLanguageFromPath(ByVal Path As String) As String
        Path = Path.ToLower.Replace("\evdavia.chm", "")
        Return Mid(Path, Path.Length - 2, 2)
    End Function

    Private Sub picTipInstructions_Hover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picTipInstructions.MouseHover

    End Sub

    Private Sub picTipUnmapped_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picTipUnmapped.Click
        ' The popup is shown modally near the cursor hotspot and disposed as soon as it closes.
        Dim blah As ToolTipForm = New ToolTipForm(LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_UNMAPPED_CATEGORIES_TO_DESIGNATED_ROW", "Unmapped System Categories need to be mapped to designated Row Reporting Groups in order to be used in report layouts"), 3000, Cursor.HotSpot.X, Cursor.HotSpot.Y)
        blah.ShowDialog()
        blah.Dispose()
        blah = Nothing
    End Sub

    Private Sub picTipUnmapped_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles picTipUnmapped.MouseHover
        ' Hovering shows the same popup as clicking.
        picTipUnmapped_Click(sender, e)
    End Sub

    Private Sub picTipMapped_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picTipMapped.Click
        Dim blah As ToolTipForm = New ToolTipForm(LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_SYSTEM_CATEGORIES_MAPPED", "System Categories have been mapped to designated Reporting Groups and can be used in report layouts"), 3000, Cursor.HotSpot.X, Cursor.HotSpot.Y)
        blah.ShowDialog()
        blah.Dispose()
        blah = Nothing
    End Sub

    Private Sub picTipMapped_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles picTipMapped.MouseHover
        picTipMapped_Click(sender, e)
    End Sub

    Private Sub picTipReportingGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picTipReportingGroup.Click
        Dim blah As ToolTipForm = New ToolTipForm(LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_MULTIPLE_REPORT_LAYOUTS", "These Reporting Groups can be used to generate multiple report layouts"), 3000, Cursor.HotSpot.X, Cursor.HotSpot.Y)
        blah.ShowDialog()
        blah.Dispose()
        blah = Nothing
    End Sub

    Private Sub picTipReportingGroup_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles picTipReportingGroup.MouseHover
        picTipReportingGroup_Click(sender, e)
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        ' Delegates to the group delete handler, so the in-use check applies here too.
        cmdDeleteCat_Click(sender, e)
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        cmdAddCat_Click(sender, e)
    End Sub

    Private Sub lvwMapTO_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvwMapTO.SelectedIndexChanged

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'Unmap all 
        Try

            ' Works on every row currently in the MAP FROM list, which is the selected group's
            ' names as last filled by RefreshMapped, and returns each to the unmapped list.
            For Each item In lvwMapFROM.Items
                mlstunMapped.Add(CType(item, ListViewItem).SubItems(1).Text)
                For Each kvry As KeyValuePair(Of String, String) In mdictmapped
                    If kvry.Key = CType(item, ListViewItem).SubItems(1).Text Then
                        ' Exit For after Remove avoids continuing an enumeration over a dictionary
                        ' that has just changed.
                        mdictmapped.Remove(kvry.Key)
                        Exit For
                    End If
                Next
            Next

            RefreshMapped()
            RefreshUnmapped()

        Catch ex As Exception
            MsgBox(ex.Message, , LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_FRMMAPDATA_ERROR_OCCURRED5", "An error occurred"))
        End Try

    End Sub
End Class
