Imports System.Collections.ObjectModel
Imports System.IO
Imports Microsoft.Office.Tools.Ribbon

''' <summary>
''' What the ribbon, the task panes and the pipe servers start: the layout wizard, generating and
''' refreshing layouts, the layout menus, the what-if pane, and the checks that only one window of
''' a kind is open.
''' </summary>
Public Module modWizard

    ''' <summary>File name of the spreadsheet-functions add-in that makes this the RDA mode.</summary>
    Private Const RDA_ADDIN_NAME As String = "Sage.BI.ExcelFunctions1.1.xll"

    Private mblnRDAMode As Boolean

    ''' <summary>RDA mode: the spreadsheet-functions add-in is loaded in this Excel.</summary>
    Public Sub SetRDAMode()
        mblnRDAMode = False
        For Each objAddIn As Object In Globals.ThisAddIn.Application.AddIns
            If objAddIn.Name = RDA_ADDIN_NAME AndAlso objAddIn.Installed Then mblnRDAMode = True
        Next
    End Sub

    Public Function IsRDAMode() As Boolean
        Return mblnRDAMode
    End Function

    ''' <summary>The spreadsheet-functions add-in's configuration, as it sends it over its pipe (as 013's parameter set reads it).</summary>
    Public Function GetRDAConfiguration() As Global.Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.RDAConfiguration
        Dim objClient As New Sage.BI.ExcelFunctions.RDAtoRDBridge.RDAIPCClient
        Dim strConfig As String = objClient.GetRDAConfigText()
        If TypeOf objClient.Error Is TimeoutException Then Throw GetRDABridgeTimeOutError()
        If objClient.Error IsNot Nothing Then Throw objClient.Error
        Return Global.Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.RDAConfiguration.LoadFromString(strConfig)
    End Function

    Public Function GetRDABridgeTimeOutError() As Exception
        Return New TimeoutException(GetResValue("ZENLALIN_RDABRIDGE_TIMEOUT", "The spreadsheet functions add-in did not answer in time."))
    End Function

    ''' <summary>Opens the layout wizard (or brings the open one to the front).</summary>
    Public Sub LaunchWizard()
        OpenWizard(False, "")
    End Sub

    Public Sub LaunchWizardForLoad()
        OpenWizard(True, "")
    End Sub

    Public Sub LaunchWizardForEdit(ByVal LayoutName As String)
        OpenWizard(False, LayoutName)
    End Sub

    Public Sub EditLayout(ByVal LayoutName As String)
        LaunchWizardForEdit(LayoutName)
    End Sub

    Private Sub OpenWizard(ByVal LoadMode As Boolean, ByVal EditFilename As String)
        Dim wizard As fmWizardMetro = Globals.ThisAddIn.mainWizardMetro
        If wizard IsNot Nothing AndAlso Not wizard.IsDisposed Then
            wizard.Activate()
            Exit Sub
        End If
        wizard = New fmWizardMetro
        wizard.LoadMode = LoadMode
        wizard.EditMode = EditFilename.Length > 0
        wizard.EditFilename = EditFilename
        Globals.ThisAddIn.mainWizardMetro = wizard
        wizard.Show()
    End Sub

    ''' <summary>The wizard's screens, as a screen's ButtonClicked(tag, args) leads to them (WizardNextScreen).</summary>
    Public Enum WizardScreen
        ''' <summary>The screen shown stays.</summary>
        Stay
        NewLayoutName
        LoadLayouts
        CopyLayoutName
        ReportLayout
        Close
    End Enum

    ''' <summary>What the new layout name dialog puts before the name it raises with ReportLayout.</summary>
    Private Const NEW_LAYOUT_MARK As String = "╚╚╚"

    ''' <summary>
    ''' Where the wizard home goes on a screen's ButtonClicked(Tag, Args): NewReport (the earlier wizard menu's tag) to the
    ''' new layout name dialog, LoadReport to the load screen, CopyReportLayout (Args: the layout) to the copy name dialog,
    ''' ReportLayout (Args: the layout, a new one after the new name dialog's mark) to the designer; CLOSE and EXIT close
    ''' the wizard; RunReport generates the layout in Args and stays. LayoutName and NewLayout give the layout to open. A
    ''' report layout is active while the designer is the screen.
    ''' </summary>
    Public Function WizardNextScreen(ByVal Tag As String, ByVal Args As String, ByRef LayoutName As String, ByRef NewLayout As Boolean) As WizardScreen
        Dim screen As WizardScreen
        LayoutName = Args
        NewLayout = False
        Select Case Tag
            Case "NewReport" : screen = WizardScreen.NewLayoutName
            Case "LoadReport" : screen = WizardScreen.LoadLayouts
            Case "CopyReportLayout" : screen = WizardScreen.CopyLayoutName
            Case "ReportLayout"
                NewLayout = Args.StartsWith(NEW_LAYOUT_MARK)
                If NewLayout Then LayoutName = Args.Substring(NEW_LAYOUT_MARK.Length)
                screen = WizardScreen.ReportLayout
            Case "CLOSE", "EXIT" : screen = WizardScreen.Close
            Case "RunReport"
                GenerateLayout(Args)
                Return WizardScreen.Stay
            Case Else
                Return WizardScreen.Stay
        End Select
        Globals.ThisAddIn.ReportLayoutActive = (screen = WizardScreen.ReportLayout)
        Return screen
    End Function

    ''' <summary>Builds the named layout's report on its sheet of the active workbook.</summary>
    Public Sub GenerateLayout(ByVal LayoutName As String)
        Dim objRenderer As New Global.Evdavia.XLBI.RDAExcelReportRenderer
        objRenderer.RenderReport(Globals.ThisAddIn.Application.ActiveWorkbook, LayoutName, False)
    End Sub

    ''' <summary>Builds again every layout of the active workbook whose report sheet is there.</summary>
    Public Sub RefreshData()
        Dim objWb As Object = Globals.ThisAddIn.Application.ActiveWorkbook
        For Each strLayout As String In GetLayoutList()
            If Global.Evdavia.XLBI.modExcel.DoesSheetExist(objWb, Left(strLayout, 31), False) Then GenerateLayout(strLayout)
        Next
    End Sub

    ''' <summary>The layouts kept in the active workbook.</summary>
    Public Function GetLayoutList() As List(Of String)
        If Globals.ThisAddIn.Application.ActiveWorkbook Is Nothing Then Return New List(Of String)
        Return New Global.Evdavia.XLBI.ReportManager(Globals.ThisAddIn.Application.ActiveWorkbook).GetReportNameList
    End Function

    ''' <summary>The layouts sorted by name, as the spreadsheet-functions add-in lists them.</summary>
    Public Function GetLayoutList2() As List(Of String)
        Dim lst As List(Of String) = GetLayoutList()
        lst.Sort(StringComparer.CurrentCultureIgnoreCase)
        Return lst
    End Function

    ''' <summary>Fills a ribbon menu with one button per layout; True when there is any.</summary>
    Private Function LoadLayoutMenu(ByVal Menu As RibbonMenu, ByVal OnClick As RibbonControlEventHandler) As Boolean
        Menu.Items.Clear()
        For Each strLayout As String In GetLayoutList2()
            Dim btn As RibbonButton = Globals.Factory.GetRibbonFactory().CreateRibbonButton
            btn.Label = strLayout
            btn.Tag = strLayout
            AddHandler btn.Click, OnClick
            Menu.Items.Add(btn)
        Next
        Return Menu.Items.Count > 0
    End Function

    Public Function LoadGenerateMenu(ByVal Menu As RibbonMenu) As Boolean
        Return LoadLayoutMenu(Menu, Sub(sender, e) GenerateLayout(e.Control.Tag))
    End Function

    Public Function LoadEditMenu(ByVal Menu As RibbonMenu) As Boolean
        Return LoadLayoutMenu(Menu, Sub(sender, e) LaunchWizardForEdit(e.Control.Tag))
    End Function

    ''' <summary>Fills the ribbon's layout menus again after layouts were added, copied or deleted.</summary>
    Public Sub UpdateRibbonMenus()
        Globals.Ribbons.EvdaviaRibbon.menuGenerate.Enabled = LoadGenerateMenu(Globals.Ribbons.EvdaviaRibbon.menuGenerate)
        Globals.Ribbons.EvdaviaRibbon.menuEdit.Enabled = LoadEditMenu(Globals.Ribbons.EvdaviaRibbon.menuEdit)
        Globals.ThisAddIn.UpdateIntegrationLayouts()
    End Sub

    ''' <summary>The X3 table options, in the order the X3 bridge numbers them.</summary>
    Private Sub LoadTableMenu(ByVal DropDown As RibbonDropDown, ByVal ParamArray Labels As String())
        DropDown.Items.Clear()
        For Each strLabel As String In Labels
            Dim item As RibbonDropDownItem = Globals.Factory.GetRibbonFactory().CreateRibbonDropDownItem
            item.Label = strLabel
            DropDown.Items.Add(item)
        Next
    End Sub

    Public Sub LoadOnTableGrowMenu(ByVal DropDown As RibbonDropDown)
        LoadTableMenu(DropDown, GetResValue("RIBBONDESIGNER_ONTABLEGROW_INSERT_ROWS", "Insert rows"), GetResValue("RIBBONDESIGNER_ONTABLEGROW_OVERWRITE", "Overwrite cells"))
    End Sub

    Public Sub LoadOnTableShrinkMenu(ByVal DropDown As RibbonDropDown)
        LoadTableMenu(DropDown, GetResValue("RIBBONDESIGNER_ONTABLESHRINK_DELETE_ROWS", "Delete rows"), GetResValue("RIBBONDESIGNER_ONTABLESHRINK_CLEAR", "Clear cells"))
    End Sub

    Public Sub ShowChangeMonth()
        Using frm As New fmChangeMonth
            frm.ShowDialog()
        End Using
    End Sub

    ''' <summary>Shows the what-if pane of the active workbook (made on first use).</summary>
    Public Sub ShowTaskPaneWhatIf(ByVal Width As Integer, ByVal Height As Integer, ByVal Floating As Boolean)
        Dim strBook As String = Globals.ThisAddIn.Application.ActiveWorkbook.FullName
        Dim pane As Microsoft.Office.Tools.CustomTaskPane = Nothing
        For Each cp As Microsoft.Office.Tools.CustomTaskPane In Globals.ThisAddIn.CustomTaskPanes
            If TypeOf cp.Control Is WhatIfPane AndAlso CType(cp.Control, WhatIfPane).AssociatedWorkBookName = strBook Then pane = cp
        Next
        If pane Is Nothing Then
            Dim ctl As New WhatIfPane With {.AssociatedWorkBookName = strBook}
            pane = Globals.ThisAddIn.CustomTaskPanes.Add(ctl, GetResValue("RIBBONDESIGNER_WHAT_IF_ANALYZER", "What If Analyzer"))
        End If
        pane.Width = Width
        pane.Height = Height
        pane.Visible = True
    End Sub

    ''' <summary>True when no reporting tree window is open; else says so.</summary>
    Public Function AssertNoOtherReportingTreeWindowsOpen() As Boolean
        Return AssertNotOpen(Globals.ThisAddIn.EditTreeOpen)
    End Function

    Public Function AssertNoOtherDistributionWindowsOpen() As Boolean
        Return AssertNotOpen(Globals.ThisAddIn.EditInstructionsOpen)
    End Function

    Public Function AssertNoOtherDistSettingsWindowsOpen() As Boolean
        Return AssertNotOpen(Globals.ThisAddIn.DistSettingsOpen)
    End Function

    Private Function AssertNotOpen(ByVal IsOpen As Boolean) As Boolean
        If IsOpen Then AppInfoMessage(GetResValue("ZENLALIN_WINDOW_ALREADY_OPEN", "This window is already open."))
        Return Not IsOpen
    End Function

    ''' <summary>True when the distribution instructions folder holds any instruction (.rul).</summary>
    Public Function HasDistributionInstructions() As Boolean
        Dim strDir As String = GetPublishingDirectivePath()
        Return Directory.Exists(strDir) AndAlso Directory.GetFiles(strDir, "*.rul", SearchOption.TopDirectoryOnly).Length > 0
    End Function

    ''' <summary>"Monthly" and "Monthly.rul" both test for the instruction file Monthly.rul.</summary>
    Public Function DoesDirectiveExist(ByVal DirName As String) As Boolean
        Return File.Exists(WrapPath(GetPublishingDirectivePath()) & DirName.Replace(".rul", "") & ".rul")
    End Function

    ''' <summary>Takes the instruction off every unit of every reporting tree, and saves each tree where it was found (its file or the workbook).</summary>
    Public Sub DeleteDirectiveFromAllFoundReportingTrees(ByVal DirName As String)
        Dim treeMgr = GetReportingTreeManager()
        For Each strTree As String In treeMgr.GetTreeList()
            Dim treeEntity = treeMgr.GetExistingReportingTree(strTree)
            RemoveDirective(treeEntity, DirName.Replace(".rul", ""))
            treeMgr.SaveReportTree(treeEntity, strTree)
        Next
    End Sub

    ''' <summary>Removes the name from a "A; B; C" instruction list of the unit and its children.</summary>
    Private Sub RemoveDirective(ByVal Unit As Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity, ByVal DirName As String)
        If Unit.DistributionDirective IsNot Nothing Then
            Unit.DistributionDirective = String.Join("; ", Unit.DistributionDirective.Split(";"c).Select(Function(s) s.Trim).Where(Function(s) s.Length > 0 AndAlso Not s.Equals(DirName, StringComparison.OrdinalIgnoreCase)))
        End If
        If Unit.Children IsNot Nothing Then
            For Each child As Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity In Unit.Children
                RemoveDirective(child, DirName)
            Next
        End If
    End Sub

    ''' <summary>Takes the instruction off every sheet of the active workbook that is linked to it.</summary>
    Public Sub RemoveLinksFromWorkbook(ByVal DirName As String)
        Dim info As New Global.Evdavia.NET.Publishing.WorkbookPublishingInfo(Globals.ThisAddIn.Application.ActiveWorkbook)
        info.PublishingDirectiveLinks.RemoveAll(Function(l) String.Equals(l.PublishingDirectiveName, DirName.Replace(".rul", ""), StringComparison.OrdinalIgnoreCase))
        info.Save()
    End Sub

    ''' <summary>Layouts of the active workbook bound to the tree ("Sales" and "SALES.TRE" both match "sales.tre").</summary>
    Public Function GetLayoutsWithReportingTree(ByVal ReportingTreeName As String) As ObservableCollection(Of String)
        Dim layoutList As New ObservableCollection(Of String)
        Dim manage As New Global.Evdavia.XLBI.ReportManager(Globals.ThisAddIn.Application.ActiveWorkbook)
        For Each strLayout As String In manage.GetReportNameList
            If IsBoundToTree(manage.GetExistingReport(strLayout), ReportingTreeName) Then layoutList.Add(strLayout)
        Next
        Return layoutList
    End Function

    ''' <summary>Clears the tree of every layout bound to it and saves those layouts.</summary>
    Public Sub RemoveReportingTreeFromLayouts(ByVal ReportingTreeName As String)
        Dim objWb As Object = Globals.ThisAddIn.Application.ActiveWorkbook
        Dim manage As New Global.Evdavia.XLBI.ReportManager(objWb)
        For Each strLayout As String In manage.GetReportNameList
            Dim layout As Global.Evdavia.XLBI.ReportDefinition = manage.GetExistingReport(strLayout)
            If IsBoundToTree(layout, ReportingTreeName) Then
                layout.ReportingTreeName = ""
                layout.SaveToWorkbook(objWb)
            End If
        Next
    End Sub

    Private Function IsBoundToTree(ByVal Layout As Global.Evdavia.XLBI.ReportDefinition, ByVal ReportingTreeName As String) As Boolean
        Return Layout IsNot Nothing AndAlso Layout.ReportingTreeName IsNot Nothing AndAlso
            Layout.ReportingTreeName.ToLower = ReportingTreeName.ToLower.Replace(".tre", "") & ".tre"
    End Function

#Region "Layout designer: period groups"

    ''' <summary>
    ''' The period (1-12) a column name ends in: its last run of one or two digits, e.g. Actual07 and Sales_07_Q give 7;
    ''' 0 where there is none (Actual2012 has a year, not a period).
    ''' </summary>
    Private Function GetPeriod(ByVal Name As String) As Integer
        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(If(Name, ""), "(?<!\d)(\d{1,2})(?!\d)\D*$")
        If Not m.Success Then Return 0
        Dim intPeriod As Integer = CInt(m.Groups(1).Value)
        Return If(intPeriod >= 1 AndAlso intPeriod <= 12, intPeriod, 0)
    End Function

    ''' <summary>The column is the twelfth period of a set of twelve (the set's marker, as the designer's group markers are found).</summary>
    Public Function IsGroupItem12(ByVal Name As String) As Boolean
        Return GetPeriod(Name) = 12
    End Function

    ''' <summary>
    ''' A column's display text without its numbers and month names: the name of its set of periods ("Actual Jan 01" gives "Actual").
    ''' </summary>
    Public Function RemoveNumericAndMonthText(ByVal Text As String) As String
        Dim months = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.MonthNames.
            Concat(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.AbbreviatedMonthNames).
            Concat(Globalization.CultureInfo.InvariantCulture.DateTimeFormat.MonthNames).
            Concat(Globalization.CultureInfo.InvariantCulture.DateTimeFormat.AbbreviatedMonthNames)
        Dim words = If(Text, "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(w) New String(w.Where(Function(c) Not Char.IsDigit(c)).ToArray())).
            Where(Function(w) w <> "" AndAlso Not months.Contains(w, StringComparer.CurrentCultureIgnoreCase))
        Return String.Join(" ", words)
    End Function

    ''' <summary>
    ''' The column (display Text, Name) is a period of the set GroupName; Period gets its number as two digits ("07").
    ''' </summary>
    Public Function IsGroupItem(ByVal GroupName As String, ByVal Text As String, ByVal Name As String, Optional ByRef Period As String = "") As Boolean
        Dim intPeriod As Integer = GetPeriod(Name)
        If intPeriod = 0 OrElse RemoveNumericAndMonthText(Text) <> GroupName Then Return False
        Period = intPeriod.ToString("00")
        Return True
    End Function

    ''' <summary>The period (1-12) falls in the quarter (1-4).</summary>
    Public Function IsQuarter(ByVal Quarter As Integer, ByVal Period As Integer) As Boolean
        Return (Period - 1) \ 3 + 1 = Quarter
    End Function

    ''' <summary>The list item's name (ContentTwo) of a designer toggle.</summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetContentTwo(ByVal Button As System.Windows.Controls.Primitives.ToggleButton) As String
        Return ToggleButtonExtra.GetContentTwo(Button)
    End Function

#End Region

End Module
