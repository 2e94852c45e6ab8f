Imports System.IO



Module modReportingManagement

    ''' <summary>
    ''' Returns the text after the last backslash. A path with no backslash comes back whole,
    ''' because LastIndexOf gives -1 and adding 1 makes 0. Null or empty input gives an empty
    ''' string.
    ''' </summary>
    Public Function GetFileNameFromPath(ByVal Path As String) As String

        'define the result
        Dim sResult As String = ""

        'if path was provided
        If Not String.IsNullOrEmpty(Path) Then

            'parse out the filename
            Try
                sResult = Path.Substring(Path.LastIndexOf("\") + 1)
            Catch ex As Exception
                'Do nothing
            End Try

        End If

        'return the result
        Return sResult

    End Function
    ''' <summary>
    ''' Returns the full path of the first .chm file in the help folder whose name starts with
    ''' REPDES in any case. Returns an empty string when the folder or a matching file is missing.
    ''' </summary>
    Friend Function GetHelpFilePath() As String

        'define vars
        Dim sFilePath As String
        Dim sTempFilePath As String = ""
        Dim oFiles As String()
        Dim sFile As String
        Dim sFilename As String

        'get the system helpfiles directory path
        'From within the SDK, we don't have access to the sys directory objects.
        'So, we will attempt to get the help file directory as
        'the BIGenerator directory.
        sFilePath = "c:\Program Files\Common Files\BIGenerator"
        If Not String.IsNullOrEmpty(sFilePath) Then
            sFilePath = sFilePath.Replace(Chr(34), "").Replace("=", "")
            ' Drops the last folder, so the help folder sits beside it: "c:\Program Files\Common
            ' Files\BIGenerator" becomes "c:\Program Files\Common Files\BIRES\Help\en".
            sFilePath = sFilePath.Substring(0, sFilePath.LastIndexOf("\"))
            sFilePath = sFilePath + "\BIRES\Help\en"
        Else
            Return sTempFilePath
        End If

        'if the directory does not exist return an empty path
        If Not Directory.Exists(sFilePath) Then
            'Do not throw exception here: can't throw them on a system without the help files
            Return sTempFilePath
        End If

        'check if directory actually exists
        If Directory.Exists(sFilePath) Then

            'get all files with a chm extension for help file
            oFiles = Directory.GetFiles(sFilePath, "*.chm")

            'check if we found any...
            If oFiles.Count > 0 Then

                ' Files are checked in the order Directory.GetFiles returns them, and the first
                ' match wins.
                For Each sFile In oFiles
                    'get the filename
                    sFilename = GetFileNameFromPath(sFile)

                    'check for file starting with reportdesigner (change with time)
                    If Left(sFilename, 6).ToUpper = "REPDES" Then
                        sTempFilePath = sFile
                        Exit For
                    End If
                Next

            End If

        End If

        'return the file path to the help file
        Return sTempFilePath

    End Function
    ''' <summary>
    ''' Opens the help file with the program associated with it. A missing file and any exception
    ''' are both reported in a message box instead of being thrown to the caller.
    ''' </summary>
    Friend Sub ShowHelpFile()

        Try
            'define vars
            Dim sHelpFilePath As String = GetHelpFilePath()
            Dim bHasError As Boolean = False

            'check for missing help file
            If String.IsNullOrEmpty(sHelpFilePath) Then

                'set the error flag
                bHasError = True

            Else
                'check if file exists
                If File.Exists(sHelpFilePath) Then

                    'launch the help file
                    Process.Start(sHelpFilePath)

                Else

                    'set the error flag
                    bHasError = True

                End If

            End If

            'check if error has occurred
            If bHasError Then

                'raise error message to the user
                MsgBox(GetResValue("NO_HELP_FILE_FOUND_MODCOMMON_SHOWHELPFILE", "No Help File Found"), MsgBoxStyle.Critical, GetResValue("HELP_FILE_ERROR_MODCOMMON_SHOWHELPFILE", "Help File Error"))

            End If

        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Critical, GetResValue("HELP_CLICK_ERROR_MODCOMMON_SHOWHELPFILE", "Help Click Error"))

        End Try

    End Sub
    ''' <summary>
    ''' arg1 is the message text and arg2 is the caption.
    ''' </summary>
    Friend Sub AppInfoMessage(ByVal arg1 As String, ByVal arg2 As String)
        MsgBox(arg1, MsgBoxStyle.OkOnly, arg2)
    End Sub
    Friend Sub AppErrorHandler(ByVal arg1 As String)
    End Sub

    Private Enum eDesignerObjectType
        eReportTree = 1
        ePublishingDirect = 2
    End Enum

    ''' <summary>
    ''' With an empty treeName the user picks or names a tree in a dialog, and the dialog's
    ''' CreateNew result sets ExistingFile. Otherwise AddNew sets it. That flag becomes the third
    ''' constructor argument.
    ''' </summary>
    Public Sub UserConfigureReportingTrees(ByVal controller As ReportingTreeUIController, Optional ByVal treeName As String = "", Optional ByVal AddNew As Boolean = False)
        Dim ExistingFile As Boolean
        Dim FrmConfigTree As frmTreeConfigWPF = Nothing

        Try
            Dim SelectedTree As String
            If treeName = "" Then
                SelectedTree = GetSelectFileObjectName(controller, ExistingFile, eDesignerObjectType.eReportTree)
            Else
                SelectedTree = treeName
                ExistingFile = AddNew
            End If

            ' An empty name opens no window.
            If SelectedTree.Length > 0 Then
                If ExistingFile Then
                    FrmConfigTree = New frmTreeConfigWPF(controller, SelectedTree, True)
                    FrmConfigTree.Build()
                Else
                    FrmConfigTree = New frmTreeConfigWPF(controller, SelectedTree, False)
                    FrmConfigTree.Build()
                End If
                ' Show is modeless, so this sub returns while the window stays open.
                FrmConfigTree.Show()
            End If
        Catch ex As Exception
            Throw ex
        Finally
            FrmConfigTree = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Collects the names of layouts in the active workbook that are bound to this tree. The match
    ''' ignores case, and the argument may carry .tre or not: "Sales" and "SALES.TRE" both match a
    ''' stored "sales.tre".
    ''' </summary>
    Public Function GetLayoutsWithReportingTree(ByVal controller As ReportingTreeUIController, ByVal ReportingTreeName As String) As ObjectModel.ObservableCollection(Of String)
        Dim layoutList As New ObjectModel.ObservableCollection(Of String)
        Dim manage As New Evdavia.XLBI.ReportManager(controller.ExcelApplication.ActiveWorkbook)
        Dim layoutsInBook As List(Of String) = manage.GetReportNameList
        For Each layoutName As String In layoutsInBook
            Dim layoutDefinition As Evdavia.XLBI.ReportDefinition = manage.GetExistingReport(layoutName)
            ' Layouts without a tree are skipped.
            If Not layoutDefinition.ReportingTreeName Is Nothing Then
                If layoutDefinition.ReportingTreeName.ToLower = ReportingTreeName.ToLower.Replace(".tre", "") & ".tre" Then
                    layoutList.Add(layoutName)
                End If
            End If
        Next
        Return layoutList
    End Function
    ''' <summary>
    ''' True when Value holds any character that Path.GetInvalidFileNameChars lists.
    ''' </summary>
    Public Function ContainsIllegalFileNameChars(ByVal Value As String) As Boolean
        For Each character As Char In IO.Path.GetInvalidFileNameChars
            If Value.Contains(character) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Clears the tree name on every layout that matches by the same rule as
    ''' GetLayoutsWithReportingTree. Each changed layout is saved back to the active workbook.
    ''' </summary>
    Public Sub RemoveReportingTreeFromLayouts(ByVal controller As ReportingTreeUIController, ByVal ReportingTreeName As String)
        Dim manage As New Evdavia.XLBI.ReportManager(controller.ExcelApplication.ActiveWorkbook)
        Dim layoutsInBook As List(Of String) = manage.GetReportNameList
        For Each layoutName As String In layoutsInBook
            Dim layoutDefinition As Evdavia.XLBI.ReportDefinition = manage.GetExistingReport(layoutName)
            If Not layoutDefinition.ReportingTreeName Is Nothing Then
                If layoutDefinition.ReportingTreeName.ToLower = ReportingTreeName.ToLower.Replace(".tre", "") & ".tre" Then
                    layoutDefinition.ReportingTreeName = ""
                    layoutDefinition.SaveToWorkbook(controller.ExcelApplication.ActiveWorkbook)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the workbook's report tree info. It is rebuilt and saved when reading fails with
    ''' NoXMLReportInfoException or when any of the three column settings is Nothing. Other
    ''' exceptions reach the caller.
    ''' </summary>
    Public Function GetReportTreeInfo(ByRef ExcelApp As Object) As Evdavia.XLBI.ReportTreeInfo

        Dim doesRequireUpdate As Boolean

        Dim rtInfo As Evdavia.XLBI.ReportTreeInfo = Nothing


        'init vars
        doesRequireUpdate = False

        Dim wb As Microsoft.Office.Interop.Excel.Workbook = ExcelApp.ActiveWorkbook

        Try

            'get the current info
            rtInfo = New Evdavia.XLBI.ReportTreeInfo(wb)

            'check for error condition
            If rtInfo Is Nothing Then

                'set update flag
                doesRequireUpdate = True

            Else

                'check for missing values
                If rtInfo.ColumnToApplyMatchRuleTo Is Nothing Or rtInfo.ColumnToDescribeAccount Is Nothing Or rtInfo.ColumnToSimpleFilterForValue Is Nothing Then

                    'set update flag
                    doesRequireUpdate = True

                Else

                    'no action required
                    doesRequireUpdate = False

                End If

            End If

        Catch ex As Evdavia.XLBI.NoXMLReportInfoException

            'set the update flag
            doesRequireUpdate = True

        End Try

        'check if update is requred
        If doesRequireUpdate Then

            'create a new report tree info object
            rtInfo = New Evdavia.XLBI.ReportTreeInfo(wb)

            'save the data
            rtInfo.Save()

        End If

        Return rtInfo

    End Function

    Public Function GetSegoeFont() As System.Drawing.Font
        ' Segoe UI at 8.5pt, regular style, GDI character set 0.
        Return New System.Drawing.Font("Segoe UI", 8.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    End Function

    ''' <summary>
    ''' True only when the directive folder exists and holds at least one .rul file directly inside
    ''' it. Subfolders are not searched.
    ''' </summary>
    Public Function HasDistributionInstructions(ByVal controller As ReportingTreeUIController) As Boolean

        'get the current directive dir
        Dim sDistDir As String = controller.PublishingDirectivePath

        'check if directory exists
        If Not Directory.Exists(sDistDir) Then
            Return False
        End If

        ' Directory exists, so now we get the number of directives that exist in the distribution directives
        Dim oDir As DirectoryInfo
        oDir = New DirectoryInfo(sDistDir)
        Dim oPubDirs As FileInfo()
        oPubDirs = oDir.GetFiles("*.rul", SearchOption.TopDirectoryOnly)
        Dim dirCount As Integer
        dirCount = oPubDirs.Count
        If dirCount > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function DoesDirectiveExist(ByVal publishingDirectivePath As String, ByVal DirName As String) As Boolean
        ' Accepts the name with or without .rul: "Monthly" and "Monthly.rul" both test for
        ' "<path>\Monthly.rul".
        If File.Exists(modCommon.WrapPath(publishingDirectivePath) & DirName.Replace(".rul", "") & ".rul") Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Removes the directive from every tree the manager lists. Each tree is then saved under
    ''' ReportingTreesPath, whether or not it changed.
    ''' </summary>
    Public Sub DeleteDirectiveFromAllFoundReportingTrees(ByVal controller As ReportingTreeUIController, ByVal DirName As String)
        Dim treeEntity As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity

        Dim treeMgr As New Evdavia.NET.ReportTreeInterfaces.ReportTreeManager(controller.ExcelApplication)
        For Each tree As String In treeMgr.TreeList
            treeEntity = New Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity(tree)
            RemoveDirectiveFromReportTreeEntityRecursive(treeEntity, DirName)
            treeEntity.Save(controller.ReportingTreesPath & "\\" & treeEntity.Name & ".tre")
        Next

    End Sub

    ''' <summary>
    ''' The .rul suffix is stripped once here, and the recursion passes on the stripped name. A node
    ''' with no Children or an empty Children list is cleaned directly. Otherwise the node is
    ''' cleaned inside the loop and each child is handled recursively.
    ''' </summary>
    Public Sub RemoveDirectiveFromReportTreeEntityRecursive(ByVal rptTreeEnt As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity, ByVal dirtveName As String)
        dirtveName = dirtveName.Replace(".rul", "")

        Dim x As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity
        If rptTreeEnt.Children Is Nothing Then
            RemoveDistFromTreeEntity(rptTreeEnt, dirtveName)
        Else
            If rptTreeEnt.Children.Count = 0 Then
                RemoveDistFromTreeEntity(rptTreeEnt, dirtveName)
            Else
                For Each x In rptTreeEnt.Children
                    RemoveDistFromTreeEntity(rptTreeEnt, dirtveName)
                    RemoveDirectiveFromReportTreeEntityRecursive(x, dirtveName)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the selection dialog and returns the chosen existing name or the new name typed.
    ''' CreatNew is set from the dialog's CreateNew flag.
    ''' </summary>
    Private Function GetSelectFileObjectName(ByVal controller As ReportingTreeUIController, ByRef CreatNew As Boolean, ByVal ObjectType As eDesignerObjectType) As String

        'define a string variable to hold the selected object

        Dim frmSelectObject1 As frmTreeSelectWPF
        Dim resDlg As System.Windows.Forms.DialogResult
        Dim ExistingObject As String = ""
        Dim NewObjectName As String = ""
        Dim NewObLocation As String
        Dim SelectedObject As String = ""
        NewObLocation = ""
        Dim ObjectList() As String = {}

        'check for report tree object type
        If ObjectType = eDesignerObjectType.eReportTree Then

            'get the list of report trees
            ObjectList = controller.ReportTreeManager.TreeList

        ElseIf ObjectType = eDesignerObjectType.ePublishingDirect Then

            'get the list of publishing directives
            NewObLocation = controller.PublishingDirectivePath
            Dim PubDirMgr As New Evdavia.NET.Publishing.PublishingDirectivesManager(NewObLocation)
            ObjectList = PubDirMgr.FileList()

        End If

        'loop through the object list
        For i As Long = 0 To ObjectList.Count - 1

            'remove the path from the file list
            If NewObLocation <> "" Then ObjectList(i) = ObjectList(i).Replace(NewObLocation, "")
        Next

        'get a user selection for existing or new object
        frmSelectObject1 = New frmTreeSelectWPF("", ObjectList)

        'show the dialog
        resDlg = frmSelectObject1.ShowDialog()

        'check if creating a new object
        CreatNew = frmSelectObject1.CreateNew
        If CreatNew Then

            'set the new object name
            NewObjectName = frmSelectObject1.NewTreeName
            SelectedObject = NewObjectName

        Else
            'set the existing tree name
            ExistingObject = frmSelectObject1.SelectedTree
            SelectedObject = ExistingObject
        End If

        'release the dailog
        frmSelectObject1.Dispose()
        'release the object
        frmSelectObject1 = Nothing

        'set the result to the selected object
        GetSelectFileObjectName = SelectedObject
    End Function

    ''' <summary>
    ''' Removes dirtveName from a semicolon-separated directive list, ignoring case. A preceding ";
    ''' " is removed with the name if one is present, otherwise a following ";", otherwise the bare
    ''' name. Example: removing B from "A; B; C" gives "A; C", and removing A gives "B; C".
    ''' </summary>
    Public Sub RemoveDistFromTreeEntity(ByVal rptTreeEnt As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity, ByVal dirtveName As String)
        If rptTreeEnt.DistributionDirective IsNot Nothing Then
            If rptTreeEnt.DistributionDirective.ToLower.Contains(dirtveName.ToLower) Then

                ' Escape makes dots and other pattern characters in the name match literally.
                If Text.RegularExpressions.Regex.IsMatch(rptTreeEnt.DistributionDirective, "; " & Text.RegularExpressions.Regex.Escape(dirtveName) & "(?=\s*(;|$))", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    rptTreeEnt.DistributionDirective = Text.RegularExpressions.Regex.Replace(rptTreeEnt.DistributionDirective, "; " & Text.RegularExpressions.Regex.Escape(dirtveName) & "(?=\s*(;|$))", "", Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                ElseIf Text.RegularExpressions.Regex.IsMatch(rptTreeEnt.DistributionDirective, "(?<=(^|;)\s*)" & Text.RegularExpressions.Regex.Escape(dirtveName) & ";", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    rptTreeEnt.DistributionDirective = Text.RegularExpressions.Regex.Replace(rptTreeEnt.DistributionDirective, "(?<=(^|;)\s*)" & Text.RegularExpressions.Regex.Escape(dirtveName) & ";", "", Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                Else
                    rptTreeEnt.DistributionDirective = Text.RegularExpressions.Regex.Replace(rptTreeEnt.DistributionDirective, "(?<=(^|;)\s*)" & Text.RegularExpressions.Regex.Escape(dirtveName) & "(?=\s*(;|$))", "", Text.RegularExpressions.RegexOptions.IgnoreCase).Trim

                End If
            End If
        End If
    End Sub


End Module
