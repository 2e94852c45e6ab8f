''' <summary>
''' Locates the reporting metadata folder from the ENG_BI_REPOS_PATH name defined in the add-in's
''' workbook, and derives the ReportTrees\ and Distribution\ subfolders from it. It chains dialogs
''' that let the user pick trees, tree items and tree units. It opens modeless designer windows for
''' trees and publishing directives and records each open window's handle on Globals.ThisAddIn.
''' GetSelectFileObjectName feeds both designer entry points, returning a name plus a ByRef
''' create-new flag. GetReportTreeInfo loads the workbook's column metadata, or rebuilds it from
''' add-in defaults and saves it.
''' </summary>
Module modReportingTrees

    Private ucReportTreeSelections As Global.Evdavia.NET.WinUI.ReportingTrees.ucReportingTree
    ''' <summary>
    ''' Picks which folder and manager GetSelectFileObjectName lists; ePublishingDirect takes the
    ''' implicit value 2.
    ''' </summary>
    Private Enum eDesignerObjectType
        eReportTree = 1
        ePublishingDirect
    End Enum

    ''' <summary>
    ''' Returns "" when no Excel application or workbook is found, or when the name is missing and
    ''' ThrowErrorIfNotFound is False; otherwise it returns the named range's text passed through
    ''' WrapPath.
    ''' </summary>
    Public Function GetMetaDataPath(Optional ByVal ThrowErrorIfNotFound As Boolean = True) As String

        Dim Path As String = ""
        Dim oExcelApp As Object = GetExcelApplication(Globals.ThisAddIn.WorkbookName)
        If Not IsNothing(oExcelApp) Then
            Dim oWb As Object
            ' With no stored workbook name the active workbook is used; otherwise the workbook is
            ' looked up by its file name alone, because the stored name may carry a folder.
            If String.IsNullOrEmpty(Globals.ThisAddIn.WorkbookName) Then
                oWb = oExcelApp.ActiveWorkbook
            Else
                oWb = oExcelApp.Workbooks.Item(StripPathFromFileName(Globals.ThisAddIn.WorkbookName))
            End If

            If Not IsNothing(oWb) Then
                If DoesNameExist("ENG_BI_REPOS_PATH", oWb, False) Then
                    Path = NamedRangeToString(oWb.Names.Item("ENG_BI_REPOS_PATH").Value)
                Else
                    If ThrowErrorIfNotFound Then Throw New Exception(GetResValue("ENG_BI_REPOS_PATH_NOT_EXIST_MODREPORTINGTREES_GETETADATAPATH", "ENG_BI_REPOS_PATH named range does not exist"))
                End If
            End If
        End If

        ' WrapPath runs only on a non-empty result, so "" reaches callers unchanged and
        ' GetReportingTreesPath2 can test for it.
        If Path.Length > 0 Then Path = WrapPath(Path)
        Return Path

    End Function

    Public Function StripPathFromFileName(ByVal FullPath As String) As String

        ' "C:\Data\Book.xlsx" becomes "Book.xlsx"; a name with no backslash, or whose only
        ' backslash is at index 0, is returned unchanged.
        If FullPath.LastIndexOf("\") > 0 Then FullPath = FullPath.Substring(FullPath.LastIndexOf("\") + 1)
        Return FullPath

    End Function

    Public Function GetReportingTreesPath() As String

        ' Uses the throwing form of GetMetaDataPath, so a workbook without ENG_BI_REPOS_PATH
        ' raises an exception here rather than returning a bare "ReportTrees\".
        Dim Path As String = GetMetaDataPath() & "ReportTrees\"
        Return Path

    End Function

    Public Function GetReportingTreesPath2() As String

        ' Non-throwing form: a missing repository name yields "" instead of "ReportTrees\", which
        ' lets GetReportingTreeManager fall back to the workbook.
        Dim Path As String = GetMetaDataPath(False)
        If String.IsNullOrEmpty(Path) Then Return ""
        Return Path & "ReportTrees\"

    End Function

    Public Function GetPublishingDirectivePath() As String

        Dim Path As String = GetMetaDataPath() & "Distribution\"
        Return Path

    End Function

    ''' <summary>
    ''' Two-step pick: first a tree, then items inside it; a cancelled first dialog leaves the
    ''' function without a Return, so it yields Nothing.
    ''' </summary>
    Public Function GetUserSelectedReportTreeItems() As ArrayList

        With New frmReportTreeCreateOrModify(GetResValue("SELECT_REPORTING_TREE_MODREPORTINGTREES_GETUSERSELECTEDREPORTTREEITEMS", "Select the Reporting Tree to use"))
            .OnlyAllowSelect = True
            Dim Result As DialogResult = .ShowDialog
            Dim TreeName As String = .SelectedTree
            ' TreeName is read before Dispose so the second dialog can still be given the chosen
            ' tree.
            .Dispose()
            If Result = DialogResult.OK Then
                Using dlg As New frmSelectReportTreeItems(TreeName)
                    With dlg
                        .ShowDialog()
                        If .DialogResult = DialogResult.OK Then
                            Return .UserSelections
                        Else
                            Return Nothing
                        End If
                    End With
                End Using
            End If
        End With

    End Function

    Public Function GetUserSelectedReportTreeItems(ByVal Treename As String) As ArrayList

        Using dlg As New frmSelectReportingTrees(Treename)
            With dlg
                .ShowDialog()
                If .DialogResult = DialogResult.OK Then
                    Return .UserSelections
                Else
                    Return Nothing
                End If
            End With
        End Using

    End Function

    Public Function GetUserSelectedReportTreeUnit(ByVal TreenameOnly As String) As Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity

        ' The tree is loaded through GetReportingTreeManager, so it comes from the repository
        ' folder when one is configured and from the active workbook otherwise.
        Dim Unit2Return As Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity = GetReportingTreeManager().GetExistingReportingTree(TreenameOnly)
        Using dlg As New frmSelectReportingTreeUnit(Unit2Return)
            With dlg
                .ShowDialog()
                If .DialogResult = DialogResult.OK Then
                    Return .SelectedReportTreeUnit
                Else
                    Return Nothing
                End If
            End With
        End Using

    End Function

    Public Sub UserConfigureReportingTrees(Optional ByVal treeName As String = "", Optional ByVal AddNew As Boolean = False)

        Dim Create As Boolean

        Dim tree As frmTreeConfigWPF = Nothing

        Try
            Dim SelResult As String
            ' With no tree name the user chooses from the repository, and Create is set ByRef by
            ' the selector; with a name given, AddNew decides whether a new tree is built.
            If treeName = "" Then
                SelResult = GetSelectFileObjectName(Create, eDesignerObjectType.eReportTree)
            Else
                SelResult = treeName
                Create = AddNew
            End If
            ' An empty selection opens nothing.
            If SelResult.Length > 0 Then
                If Create Then
                    tree = New frmTreeConfigWPF(SelResult, True)
                    tree.Build()
                Else
                    tree = New frmTreeConfigWPF(SelResult, False)
                    tree.Build()
                End If

                ' Shown modeless, so the method returns while the designer stays open; the flag
                ' and window handle on ThisAddIn let other add-in code track that window.
                tree.Show()
                Globals.ThisAddIn.EditTreeOpen = True
                Globals.ThisAddIn.EditTreeHwnd = tree.Handle
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' Clears only the local reference; the shown form remains open.
            tree = Nothing
        End Try
    End Sub

    Public Sub UserConfigurePublishingDirective(Optional ByVal directiveName As String = "", Optional ByVal AddNew As Boolean = False)

        Dim Create As Boolean
        Dim SelResult As String
        If directiveName = "" Then
            SelResult = GetSelectFileObjectName(Create, eDesignerObjectType.ePublishingDirect)
        Else
            SelResult = directiveName
            Create = AddNew
        End If

        If SelResult.Length > 0 Then

            ' Appends the extension unless ".rul" appears anywhere in the lower-cased name:
            ' "Monthly" becomes "Monthly.rul", while "Monthly.RUL" is kept as is.
            If Not SelResult.ToLower.Contains(".rul") Then
                SelResult = SelResult & ".rul"
            End If

            Dim instructions As frmPublishDirective
            If Create Then
                instructions = New frmPublishDirective(SelResult, True)
            Else
                instructions = New frmPublishDirective(SelResult, False)
            End If
            instructions.Show()
            Globals.ThisAddIn.EditInstructionsOpen = True
            Globals.ThisAddIn.EditInstructionsHwnd = instructions.Handle
            instructions = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Lists the objects for the given type, shows them in frmTreeSelectWPF, and returns either the
    ''' typed new name or the selected existing one; CreatNew tells the caller which of the two it
    ''' is.
    ''' </summary>
    Private Function GetSelectFileObjectName(ByRef CreatNew As Boolean, ByVal ObjectType As eDesignerObjectType) As String

        Dim bNewTree As Boolean
        Dim SelectResult As DialogResult
        Dim AvailableTrees As String()
        Dim SelectTreeResult As frmTreeSelectWPF
        Dim i As Long
        Dim SelectedTree As String = ""
        Dim NewTreeName As String = ""
        Dim Path As String
        Dim ReturnValue As String = ""
        If ObjectType = eDesignerObjectType.eReportTree Then
            Path = GetReportingTreesPath()
            Dim rtm As Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeManager = New Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeManager(Path)
            AvailableTrees = rtm.TreeList
        ElseIf ObjectType = eDesignerObjectType.ePublishingDirect Then
            Path = GetPublishingDirectivePath()
            Dim pdm As Global.Evdavia.NET.Publishing.PublishingDirectivesManager = New Global.Evdavia.NET.Publishing.PublishingDirectivesManager(Path)
            AvailableTrees = pdm.FileList
        End If

        ' Strips the folder prefix so the dialog shows short names, e.g. Path & "Sales" becomes
        ' "Sales"; the returned name is therefore relative to that folder.
        For i = 0 To AvailableTrees.Count - 1
            AvailableTrees(i) = AvailableTrees(i).Replace(Path, "")
        Next
        SelectTreeResult = New frmTreeSelectWPF("", AvailableTrees)
        SelectResult = SelectTreeResult.ShowDialog()
        bNewTree = SelectTreeResult.CreateNew
        ' SelectResult is not consulted; the returned name comes solely from CreateNew and from
        ' NewTreeName or SelectedTree on the dialog.
        If bNewTree = True Then
            NewTreeName = SelectTreeResult.NewTreeName
            ReturnValue = NewTreeName
        Else
            SelectedTree = SelectTreeResult.SelectedTree
            ReturnValue = SelectedTree
        End If
        CreatNew = bNewTree
        SelectTreeResult.Dispose()
        SelectTreeResult = Nothing

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Loads the column metadata stored in the active workbook; if it is absent or lacks a
    ''' match-rule, description or simple-filter column, it rebuilds it from the add-in's default
    ''' columns.
    ''' </summary>
    Public Function GetReportTreeInfo(ByRef ExcelApp As Object) As Global.Evdavia.XLBI.ReportTreeInfo

        Dim XMLError As Boolean = False
        Dim ReportTreeInfo As Global.Evdavia.XLBI.ReportTreeInfo
        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = DirectCast(ExcelApp.ActiveWorkbook, Microsoft.Office.Interop.Excel.Workbook)


        Try
            'First try to load ReportTreeInfo from Workbook

            ReportTreeInfo = New Global.Evdavia.XLBI.ReportTreeInfo(oWb)
            If ReportTreeInfo Is Nothing Then
                XMLError = True
            Else
                If ReportTreeInfo.ColumnToApplyMatchRuleTo Is Nothing Or _
                    ReportTreeInfo.ColumnToDescribeAccount Is Nothing Or _
                    ReportTreeInfo.ColumnToSimpleFilterForValue Is Nothing Then
                    XMLError = True
                Else
                    XMLError = False
                End If
            End If
        Catch ex As Global.Evdavia.XLBI.NoXMLReportInfoException
            ' Only the missing-metadata exception is treated as "rebuild from defaults"; any other
            ' exception propagates to the caller.
            XMLError = True
        End Try

        'Create the ReportTree XML Info based on (optional) defaults         
        If XMLError = True Then
            ReportTreeInfo = New Global.Evdavia.XLBI.ReportTreeInfo(oWb, Globals.ThisAddIn.ColumnToApplyMatchRuleTo, _
                                                                     Globals.ThisAddIn.ColumnToSimpleFilterForValue, _
                                                                     Globals.ThisAddIn.OtherDisplayColumnsInDesignMode, _
                                                                     Globals.ThisAddIn.ColumnToDescribeAccount)
            ' After rebuilding, a missing match-rule column is fatal; the other columns may still
            ' be Nothing when Save runs.
            If ReportTreeInfo.ColumnToApplyMatchRuleTo Is Nothing Then
                Throw New Exception(GetResValue("NO_REPORT_TREE_METADATA_MODREPORTINGTREES_GETREPORTTREEINFO", _
                                                "No Report Tree metadata is available in this workbook for configuring reporting trees."))
            Else
                ReportTreeInfo.Save()
            End If
        End If

        Return ReportTreeInfo

    End Function

    ''' <summary>
    ''' Prefers a manager over the repository's ReportTrees folder; when the workbook has no
    ''' repository name, trees are read from the active workbook.
    ''' </summary>
    Public Function GetReportingTreeManager() As Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeManager

        Dim Path As String = GetReportingTreesPath2()
        If Not String.IsNullOrEmpty(Path) Then
            Return New Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeManager(Path)
        End If
        Return New Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeManager(Globals.ThisAddIn.Application.ActiveWorkbook)

    End Function

    Public Function GetTreeNamesList() As String()

        Dim rtm As Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeManager = GetReportingTreeManager()
        Return rtm.GetTreeList()

    End Function

    ''' <summary>
    ''' Walks up the Parent chain prepending each ancestor with "&gt;", then upper-cases: unit
    ''' "Sales" under "East" under "Company" gives "COMPANY&gt;EAST&gt;SALES"; an unnamed unit
    ''' leaves a trailing "&gt;".
    ''' </summary>
    Public Function GetReportingTreeUnitPathText(ByVal unit As Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity) As String

        Dim Text As String = ""
        Dim parent As Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity = CType(unit.Parent, Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity)
        If Not (String.IsNullOrEmpty(unit.Name)) Then
            Text = unit.Name
        End If

        Do While parent IsNot Nothing
            Text = parent.Name & ">" & Text
            parent = CType(parent.Parent, Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity)
        Loop

        Text = Text.ToUpper()
        Return Text

    End Function

End Module
