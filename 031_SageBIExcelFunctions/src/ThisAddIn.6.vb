' Handles the task pane's events, builds drag-and-drop payloads for its rows, manages the cell and
' table drill-down context menu entries, and loads localized string resources for the Excel
' add-in. Most members are shared and rely on shared state kept elsewhere in the class: the pane
' (_itp), the custom task pane (_ctp), the Excel application (_app), the current workbook and its
' memory store. SetupIntelligenceTaskPaneForWorkbook adds layout, list and function rows in
' configuration order, and then computes drag data for each row by index. A company change
' recomputes that drag data, so the Add order and the Set indexes must stay aligned. List drag
' data comes from running each configured query against the workbook's report database with the
' selected company substituted, and the result is formatted as clipboard HTML. The language
' helpers find .dat resource files beside the add-in assembly and load them into the string
' resource table.
#Region "Imports"

Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Imports EVDAVIA.REPORTINGTREES.REPORTINGTREEOBJECTMODEL
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports ExcelDna.Integration
Imports ExcelDna.Integration.CustomUI

Imports Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration
Imports Sage.BI.ExcelFunctions.RDAtoRDBridge
Imports Sage.BI.Diagnostics
Imports Sage.BI.Common


Imports SharedResources
Imports System.Web

Imports Sage.BI.Data.MemoryDB

#End Region

Partial Public Class ThisAddIn
    Implements IExcelAddIn

#Region "Private Vars"

#Region "Menu Constants"
#End Region

#End Region

#Region "IntelligenceTaskPane Event Handlers"

    ''' <summary>
    ''' Keeps the pane as wide as its host panel whenever the panel resizes. Does nothing until the
    ''' pane (_itp) exists.
    ''' </summary>
    Private Shared Sub pnl_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim lodPnlSender As Panel = sender

        If Not _itp Is Nothing Then
            ' When the panel shows its vertical scroll bar, the pane is made 20 units narrower
            ' than the panel so the bar does not cover its content. Example: a 300-wide panel with
            ' the bar visible gives a 280-wide pane.
            If lodPnlSender.VerticalScroll.Visible Then
                _itp.Width = lodPnlSender.Width - 20
            Else
                _itp.Width = lodPnlSender.Width
            End If

            ' Gets the full panel size, not the reduced width, so the pane can lay itself out for
            ' the whole container.
            _itp.HandleContainerSize(lodPnlSender.Size)
        End If

    End Sub

    Private Sub scrollBarTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Sends errors raised inside the pane to the add-in's common error handler.
    ''' </summary>
    Private Shared Sub tp_ErrorOccurred(ByVal ex As Exception)
        HandleError(ex)
    End Sub

    ''' <summary>
    ''' Scrolls the host panel back to the top-left whenever the pane switches views, so a new view
    ''' does not open at the scroll offset of the previous one.
    ''' </summary>
    Private Shared Sub tp_ViewChanged()
        If _ctp Is Nothing = False Then
            Dim userControlPanel As Panel = _ctp.ContentControl
            userControlPanel.AutoScrollPosition = New System.Drawing.Point(0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Formulas and list queries embed the selected company, so every row's drag data is rebuilt
    ''' whenever the company changes.
    ''' </summary>
    Private Shared Sub tp_CompanyChange(ByVal sender As Object, ByVal e As System.EventArgs)
        RefreshIntelligenceTaskPaneForSelectedCompany()
    End Sub

    ''' <summary>
    ''' Clears the cached reporting trees so the next lookup reads them again. Returns without doing
    ''' anything when no valid workbook or memory store is current.
    ''' </summary>
    Private Shared Sub tp_ReportingTreesChanged()

        If CurrentWorkbook Is Nothing Then Return
        If CurrentWorkbookIsValidForSageExcelFunctions = False Then Return
        If CurrentWBMemStore Is Nothing Then Return

        CurrentWBMemStore.ClearReportingTreesCache()
        ' The unit matcher's caches are cleared together with the memory store's cache so that
        ' neither keeps tree data that has gone stale.
        ReportingTreeUnitMatcher.ClearCaches()

    End Sub

    ''' <summary>
    ''' Recomputes the drag payloads for both the function rows and the list rows. Both need
    ''' CurrentWBMemStore and _itp to be set.
    ''' </summary>
    Private Shared Sub RefreshIntelligenceTaskPaneForSelectedCompany()
        SetFunctionsDragData()
        SetListsDragData()
    End Sub

#End Region


#Region "IntelligenceTaskPane Drag Data Methods"

    ''' <summary>
    ''' Row lnIndex of the pane's function list gets the formula of FunctionListItems(lnIndex). This
    ''' relies on the rows having been added in the same order in
    ''' SetupIntelligenceTaskPaneForWorkbook.
    ''' </summary>
    Private Shared Sub SetFunctionsDragData()

        Dim rdaConfig As RDAConfiguration = CurrentWBMemStore.Config

        Dim lnIndex As Integer

        For lnIndex = 0 To rdaConfig.FunctionListItems.Length - 1

            ' The literal placeholder $UIVALUE(SELECTEDCOMPANY) is replaced with the company
            ' currently selected in the pane, so the dragged formula is fixed to that company.
            _itp.SetFunctionsRowDragData(lnIndex, rdaConfig.FunctionListItems(lnIndex).ExcelFormula.Replace("$UIVALUE(SELECTEDCOMPANY)", _itp.SelectedCompany))

        Next
    End Sub

    ''' <summary>
    ''' Resolves a single UI placeholder name. Any name it does not recognise is returned unchanged.
    ''' </summary>
    Private Shared Function GetVariableValue(ByVal variableName As String) As String

        Select Case variableName
            Case "$UIVALUE(SELECTEDCOMPANY)"
                Return _itp.SelectedCompany
            Case Else
                Return variableName
        End Select

    End Function

    ''' <summary>
    ''' Returns parallel arrays of placeholder names (Key) and their current values (Value), in the
    ''' form the query processor takes. Index 0 of each array belongs together.
    ''' </summary>
    Private Shared Function GetUIVariables() As KeyValuePair(Of String(), String())
        Return New KeyValuePair(Of String(), String())(New String() {"$UIVALUE(SELECTEDCOMPANY)"}, New String() {_itp.SelectedCompany})
    End Function

    ''' <summary>
    ''' Runs the list's query and formats the rows in the clipboard HTML format, so that a drop into
    ''' Excel produces a table of cells. Header cells and non-null values are HTML-encoded. Null
    ''' values become &amp;nbsp;, which gives an empty cell.
    ''' </summary>
    Private Shared Function GetListDragData(ByVal list As ConfigList) As String

        Dim lsbHtml As New StringBuilder
        Dim lstrDragData As String = ""
        Dim ints As Integer
        Dim intn As Integer

        ' GetUIVariables is called twice. Both calls read the same selected company, so the name
        ' and value arrays match.
        Dim lresultset As IResultSet = XMLSELECTQueryProcessor.Execute(list.Query, CurrentWBMemStore.ReportDB, GetUIVariables.Key(), GetUIVariables.Value)

        ' The header holds four 10-character placeholders. Each is replaced later with a 10-digit
        ' offset, so the string length and all offsets stay the same.
        lsbHtml.Append("Version:1.0").Append(vbNewLine)
        lsbHtml.Append("StartHTML:[beginhtm]").Append(vbNewLine)
        lsbHtml.Append("EndHTML:[end  htm]").Append(vbNewLine)
        lsbHtml.Append("StartFragment:[beginfra]").Append(vbNewLine)
        lsbHtml.Append("EndFragment:[end  fra]").Append(vbNewLine)
        lsbHtml.Append("").Append(vbNewLine)

        lsbHtml.Append("<html xmlns:o=""urn:schemas-microsoft-com:office:office""").Append(vbNewLine)
        lsbHtml.Append("xmlns:x=""urn:schemas-microsoft-com:office:excel""").Append(vbNewLine)
        lsbHtml.Append("xmlns=""http://www.w3.org/TR/REC-html40"">").Append(vbNewLine)
        lsbHtml.Append("").Append(vbNewLine)

        lsbHtml.Append("<head>").Append(vbNewLine)


        lsbHtml.Append("<meta http-equiv=Content-Type content=""text/html; charset=utf-8"">").Append(vbNewLine)
        lsbHtml.Append("<meta name=ProgId content=Excel.Sheet>").Append(vbNewLine)
        lsbHtml.Append("<meta name=Generator content=""Microsoft Excel 12"">").Append(vbNewLine)
        lsbHtml.Append("<style>").Append(vbNewLine)
        lsbHtml.Append("<!--table").Append(vbNewLine)
        lsbHtml.Append("	{mso-displayed-decimal-separator:""\."";").Append(vbNewLine)
        lsbHtml.Append("	mso-displayed-thousand-separator:""\,"";}").Append(vbNewLine)
        lsbHtml.Append("@page").Append(vbNewLine)
        lsbHtml.Append("	{margin:.75in .7in .75in .7in;").Append(vbNewLine)
        lsbHtml.Append("	mso-header-margin:.3in;").Append(vbNewLine)
        lsbHtml.Append("	mso-footer-margin:.3in;}").Append(vbNewLine)
        lsbHtml.Append("tr").Append(vbNewLine)
        lsbHtml.Append("	{mso-height-source:auto;}").Append(vbNewLine)
        lsbHtml.Append("col").Append(vbNewLine)
        lsbHtml.Append("	{mso-width-source:auto;}").Append(vbNewLine)
        lsbHtml.Append("br").Append(vbNewLine)
        lsbHtml.Append("	{mso-data-placement:same-cell;}").Append(vbNewLine)

        lsbHtml.Append("td").Append(vbNewLine)
        lsbHtml.Append("	{padding-top:1px;").Append(vbNewLine)
        lsbHtml.Append("	padding-right:1px;").Append(vbNewLine)
        lsbHtml.Append("	padding-left:1px;").Append(vbNewLine)
        lsbHtml.Append("	mso-ignore:padding;").Append(vbNewLine)
        lsbHtml.Append("	color:black;").Append(vbNewLine)
        lsbHtml.Append("	font-size:11.0pt;").Append(vbNewLine)
        lsbHtml.Append("	font-weight:400;").Append(vbNewLine)
        lsbHtml.Append("	font-style:normal;").Append(vbNewLine)
        lsbHtml.Append("	text-decoration:none;").Append(vbNewLine)
        lsbHtml.Append("	font-family:Calibri, sans-serif;").Append(vbNewLine)
        lsbHtml.Append("	mso-font-charset:0;").Append(vbNewLine)
        lsbHtml.Append("	mso-number-format:General;").Append(vbNewLine)
        lsbHtml.Append("	text-align:general;").Append(vbNewLine)
        lsbHtml.Append("	vertical-align:bottom;").Append(vbNewLine)
        lsbHtml.Append("	border:none;").Append(vbNewLine)
        lsbHtml.Append("	mso-background-source:auto;").Append(vbNewLine)
        lsbHtml.Append("	mso-pattern:auto;").Append(vbNewLine)
        lsbHtml.Append("	mso-protection:locked visible;").Append(vbNewLine)
        lsbHtml.Append("	white-space:nowrap;").Append(vbNewLine)
        lsbHtml.Append("	mso-rotate:0;}").Append(vbNewLine)
        ' Class xl65 sets the number format to text (@). Pasted values such as 007 or date-like
        ' strings then stay as typed and are not converted.
        lsbHtml.Append(".xl65").Append(vbNewLine)
        lsbHtml.Append("	{mso-number-format:""\@"";}").Append(vbNewLine)
        lsbHtml.Append("-->").Append(vbNewLine)
        lsbHtml.Append("</style>").Append(vbNewLine)

        lsbHtml.Append("</head>").Append(vbNewLine)
        lsbHtml.Append("").Append(vbNewLine)

        lsbHtml.Append("<body link=blue vlink=purple>").Append(vbNewLine)
        lsbHtml.Append("").Append(vbNewLine)

        lsbHtml.Append("<table border=0 cellpadding=0 cellspacing=0 width=64 style='border-collapse:").Append(vbNewLine)
        lsbHtml.Append(" collapse;width:48pt'>").Append(vbNewLine)

        ' Excel reads the cells between the StartFragment and EndFragment markers. One col element
        ' is written for each result column.
        lsbHtml.Append("<!--StartFragment-->")
        For ints = 0 To lresultset.ColumnNames.Length - 1
            lsbHtml.Append(vbNewLine)
            lsbHtml.Append("<col width=64 style='width:48pt'>")
        Next

        lsbHtml.Append(vbNewLine)
        lsbHtml.Append(" <tr height=20 style='height:15.0pt'>")
        For ints = 0 To lresultset.ColumnNames.Length - 1

            lsbHtml.Append(vbNewLine)
            lsbHtml.Append("  <td height=20 class=xl65 width=64 style='height:15.0pt;width:48pt'>")
            lsbHtml.Append(HttpUtility.HtmlEncode(lresultset.ColumnNames(ints)))
            lsbHtml.Append("</td>")

        Next
        lsbHtml.Append(vbNewLine)
        lsbHtml.Append(" </tr>")

        ' One table row is written for each result row. The cell count follows each row's own
        ' Values array, not the number of header columns.
        For Each lrowValues As IResultSetRow In lresultset.Rows

            lsbHtml.Append(vbNewLine)
            lsbHtml.Append(" <tr height=20 style='height:15.0pt'>")

            For intn = 0 To CType(lrowValues.Values, Object()).Length - 1

                lsbHtml.Append(vbNewLine)
                lsbHtml.Append("  <td height=20 class=xl65 width=64 style='height:15.0pt;width:48pt'>")


                If CType(lrowValues.Values, Object())(intn) Is Nothing = False Then
                    lsbHtml.Append(HttpUtility.HtmlEncode(CType(lrowValues.Values, Object())(intn)))
                Else
                    lsbHtml.Append("&nbsp;")
                End If
                lsbHtml.Append("</td>")
            Next

            lsbHtml.Append(vbNewLine)
            lsbHtml.Append(" </tr>")
        Next

        lsbHtml.Append(vbNewLine)
        lsbHtml.Append("<!--EndFragment-->")
        lsbHtml.Append(vbNewLine)
        lsbHtml.Append("</table>")

        lsbHtml.Append(vbNewLine)
        lsbHtml.Append("").Append(vbNewLine)
        lsbHtml.Append("</body>")

        lsbHtml.Append(vbNewLine)
        lsbHtml.Append("").Append(vbNewLine)
        lsbHtml.Append("</html>")

        lstrDragData = lsbHtml.ToString()
        ' Each offset is formatted with D10, for example 97 becomes 0000000097. That matches the
        ' placeholder width, so later IndexOf results are not shifted by earlier replacements.
        lstrDragData = lstrDragData.Replace("[beginhtm]", lstrDragData.IndexOf("<html").ToString("D10"))
        ' EndHTML is set to the index of the last character of the finished string.
        lstrDragData = lstrDragData.Replace("[end  htm]", (lstrDragData.Length - 1).ToString("D10"))
        lstrDragData = lstrDragData.Replace("[beginfra]", lstrDragData.IndexOf("<!--StartFragment-->").ToString("D10"))
        ' EndFragment is the position where the <!--EndFragment--> comment begins.
        lstrDragData = lstrDragData.Replace("[end  fra]", lstrDragData.IndexOf("<!--EndFragment-->").ToString("D10"))

        Return lstrDragData

    End Function

    ''' <summary>
    ''' Builds tab-separated drag text: a header line of column names, then one line for each row.
    ''' Values are passed through GetDragNumberSafeValue so that Excel keeps leading zeros and
    ''' date-like text.
    ''' </summary>
    Private Shared Function GetListDragData_OLD(ByVal list As ConfigList) As String

        Dim lsbDragData As StringBuilder
        Dim lresultset As IResultSet
        Dim ints As Integer
        Dim intn As Integer

        lresultset = XMLSELECTQueryProcessor.Execute(list.Query, CurrentWBMemStore.ReportDB, GetUIVariables.Key(), GetUIVariables.Value)

        lsbDragData = New StringBuilder

        'make column header text
        For ints = 0 To lresultset.ColumnNames.Length - 1
            ' A tab goes before every column except the first, so no line has a trailing tab.
            If ints > 0 Then lsbDragData.Append(vbTab)
            lsbDragData.Append(lresultset.ColumnNames(ints))
        Next

        For Each lrowValues As IResultSetRow In lresultset.Rows

            lsbDragData.Append(vbNewLine)

            For intn = 0 To CType(lrowValues.Values, Object()).Length - 1
                If intn > 0 Then lsbDragData.Append(vbTab)
                lsbDragData.Append(GetDragNumberSafeValue(CType(lrowValues.Values, Object())(intn)))
            Next
        Next

        Return lsbDragData.ToString

    End Function

    ''' <summary>
    ''' Row lnIndex of the pane's list gets the payload built from Lists(lnIndex), in the same order
    ''' the list rows were added.
    ''' </summary>
    Private Shared Sub SetListsDragData()

        Dim rdaConfig As RDAConfiguration = CurrentWBMemStore.Config

        Dim lnIndex As Integer

        For lnIndex = 0 To rdaConfig.Lists.Length - 1

            _itp.SetListsRowDragData(lnIndex, GetListDragData(rdaConfig.Lists(lnIndex)))

        Next
    End Sub

    ''' <summary>
    ''' Returns Excel's MID function name in the user's UI language, because text formulas written
    ''' into cells must use localized function names.
    ''' </summary>
    Private Shared Function GetMIDFunctionName() As String
        ' The Static variable is shared by every call and is resolved only on the first call. A
        ' later change to the UI language is therefore not picked up.
        Static _mstrMID As String = Nothing

        If _mstrMID Is Nothing Then

            Dim llanguage As MsoLanguageID = _app.LanguageSettings(MsoAppLanguageID.msoLanguageIDUI)
            Dim achOldBI As String = ""
            If Not mdictLanguageMap Is Nothing AndAlso mdictLanguageMap.ContainsKey(CType(llanguage, MsoLanguageID)) Then
                achOldBI = mdictLanguageMap(CType(llanguage, MsoLanguageID)).Value
            End If
            ' When the language map resolves the UI language to en, the English name is used
            ' whatever the language ID. Any language not listed falls back to MID as well.
            If Not String.IsNullOrEmpty(achOldBI) AndAlso achOldBI.ToLower() = "en" Then
                _mstrMID = "MID"
            Else
                If llanguage = MsoLanguageID.msoLanguageIDCzech Then
                    _mstrMID = "ČÁST"
                ElseIf llanguage = MsoLanguageID.msoLanguageIDDanish Then
                    _mstrMID = "MIDT"
                ElseIf llanguage = MsoLanguageID.msoLanguageIDGerman Then
                    _mstrMID = "TEIL"
                ElseIf llanguage = MsoLanguageID.msoLanguageIDSpanish Then
                    _mstrMID = "EXTRAE"
                ElseIf llanguage = MsoLanguageID.msoLanguageIDFinnish Then
                    _mstrMID = "POIMI.TEKSTI"
                ElseIf llanguage = MsoLanguageID.msoLanguageIDFrench Then
                    _mstrMID = "STXT"
                ElseIf llanguage = MsoLanguageID.msoLanguageIDHungarian Then
                    _mstrMID = "KÖZÉP"
                ElseIf llanguage = MsoLanguageID.msoLanguageIDItalian Then
                    _mstrMID = "STRINGA.ESTRAI"
                ElseIf llanguage = MsoLanguageID.msoLanguageIDNorwegianNynorsk Then
                    _mstrMID = "DELTEKST"
                ElseIf llanguage = MsoLanguageID.msoLanguageIDDutch Then
                    _mstrMID = "DEEL"
                ElseIf llanguage = MsoLanguageID.msoLanguageIDPolish Then
                    _mstrMID = "FRAGMENT.TEKSTU"
                ElseIf llanguage = MsoLanguageID.msoLanguageIDPortuguese Then
                    _mstrMID = "SEG.TEXTO"
                ElseIf llanguage = MsoLanguageID.msoLanguageIDBrazilianPortuguese Then
                    _mstrMID = "EXT.TEXTO"
                ElseIf llanguage = MsoLanguageID.msoLanguageIDRussian Then
                    _mstrMID = "ПСТР"
                ElseIf llanguage = MsoLanguageID.msoLanguageIDSwedish Then
                    _mstrMID = "EXTEXT"
                ElseIf llanguage = MsoLanguageID.msoLanguageIDTurkish Then
                    _mstrMID = "PARÇAAL"
                Else
                    _mstrMID = "MID"
                End If
            End If
        End If

        Return _mstrMID
    End Function

    ''' <summary>
    ''' Wraps values that Excel would reformat when pasted as plain text in a MID formula that
    ''' returns the original text. Null or empty input returns an empty string.
    ''' </summary>
    Private Shared Function GetDragNumberSafeValue(ByVal text As String) As String

        If String.IsNullOrEmpty(text) = True Then Return ""

        Dim lstrReturn As String = text
        Dim llngValue As Long

        ' The formula is used for integers with a leading zero (007 qualifies; 0 and 123 do not)
        ' and for anything IsDate accepts. With a comma separator, 007 becomes =MID("007",1, 355).
        If (Long.TryParse(text, llngValue) = True AndAlso text(0) = "0" AndAlso text.Length > 1) OrElse IsDate(text) = True Then
            ' The argument separator comes from Excel's settings, because some locales use a
            ' semicolon in its place.
            lstrReturn = "=" & GetMIDFunctionName() & "(""" & text & """" & ExcelUtilities.GetExcelFunctionArgumentSeparator(_app) & "1" & ExcelUtilities.GetExcelFunctionArgumentSeparator(_app) & " 355)"
        End If

        Return lstrReturn

    End Function


#End Region

#Region "Drill Down Methods"
    ''' <summary>
    ''' UNUSED AND OBSOLETE CODE
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub RemoveDrillDownMenuIfExists()

        ' Deletes the first matching control in each menu and then stops. Count is read once when
        ' the loop starts, so going on after a Delete would shift the indexes.
        Dim lintCellCount, lintTableCount As Integer

        For lintCellCount = 1 To _app.CommandBars(EXCEL_CELLCONTEXTMENU_COMMANDBAR_NAME).Controls.Count
            ' The fixed Tag string identifies the menu entries this add-in created, as opposed to
            ' other controls on the same menu.
            If _app.CommandBars(EXCEL_CELLCONTEXTMENU_COMMANDBAR_NAME).Controls(lintCellCount).Tag = "b7a5bbf9-5eb0-4e9d-b770-7b3db7106048" Then
                _app.CommandBars(EXCEL_CELLCONTEXTMENU_COMMANDBAR_NAME).Controls(lintCellCount).Delete()
                Exit For
            End If
        Next

        For lintTableCount = 1 To _app.CommandBars(EXCEL_TABLECONTEXTMENU_COMMANDBAR_NAME).Controls.Count
            If _app.CommandBars(EXCEL_TABLECONTEXTMENU_COMMANDBAR_NAME).Controls(lintTableCount).Tag = "b7a5bbf9-5eb0-4e9d-b770-7b3db7106048" Then
                _app.CommandBars(EXCEL_TABLECONTEXTMENU_COMMANDBAR_NAME).Controls(lintTableCount).Delete()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks the cell context menu for a control carrying this add-in's tag. Collection indexes
    ''' start at 1.
    ''' </summary>
    Private Shared Function DoesCellDrillMenuExist() As Boolean
        Dim lintCount As Integer
        For lintCount = 1 To _app.CommandBars(EXCEL_CELLCONTEXTMENU_COMMANDBAR_NAME).Controls.Count
            If _app.CommandBars(EXCEL_CELLCONTEXTMENU_COMMANDBAR_NAME).Controls(lintCount).Tag = "b7a5bbf9-5eb0-4e9d-b770-7b3db7106048" Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Does the same check as DoesCellDrillMenuExist, on the table context menu.
    ''' </summary>
    Private Shared Function DoesTableDrillMenuExist() As Boolean
        Dim lintCount As Integer
        For lintCount = 1 To _app.CommandBars(EXCEL_TABLECONTEXTMENU_COMMANDBAR_NAME).Controls.Count
            If _app.CommandBars(EXCEL_TABLECONTEXTMENU_COMMANDBAR_NAME).Controls(lintCount).Tag = "b7a5bbf9-5eb0-4e9d-b770-7b3db7106048" Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Given the new RD2RD discovery drill down it is proposed that all previous drill downs be disabled
    ''' Please see case 19994 for full details
    ''' </summary>
    ''' <param name="visible"></param>
    ''' <remarks></remarks>
    Private Shared Sub SetLegacyBIDrillDownMenuVisibilityIfExists(ByVal visible As Boolean)
        ' Changes visibility only for controls whose caption is literally "Drill Down". Entries
        ' carrying this add-in's tag or DRILLDOWN_MENU_ID_1_0 are left as they are. A control with
        ' no tag counts as a legacy entry.
        For lintCount As Integer = 1 To _app.CommandBars(EXCEL_CELLCONTEXTMENU_COMMANDBAR_NAME).Controls.Count
            If _app.CommandBars(EXCEL_CELLCONTEXTMENU_COMMANDBAR_NAME).Controls(lintCount).Caption = "Drill Down" Then
                If _app.CommandBars(EXCEL_CELLCONTEXTMENU_COMMANDBAR_NAME).Controls(lintCount).Tag Is Nothing OrElse (_app.CommandBars(EXCEL_CELLCONTEXTMENU_COMMANDBAR_NAME).Controls(lintCount).Tag <> "b7a5bbf9-5eb0-4e9d-b770-7b3db7106048" AndAlso _app.CommandBars(EXCEL_CELLCONTEXTMENU_COMMANDBAR_NAME).Controls(lintCount).Tag <> DRILLDOWN_MENU_ID_1_0) Then
                    _app.CommandBars(EXCEL_CELLCONTEXTMENU_COMMANDBAR_NAME).Controls(lintCount).Visible = visible
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the drill-down entry to the cell menu and to the table menu, each one only when it is
    ''' missing, so calling this more than once does not create duplicates.
    ''' </summary>
    Private Shared Sub AddDrillDownMenuIfNotExists()
        'for data drill on the cell right click menu
        If Not DoesCellDrillMenuExist() Then
            Dim lobjNewMenu1 As Microsoft.Office.Core.CommandBarControl
            ' Temporary:=True means Office removes the control when Excel closes, so the check for
            ' existing entries is needed only within a session.
            lobjNewMenu1 = _app.CommandBars(EXCEL_CELLCONTEXTMENU_COMMANDBAR_NAME).Controls.Add(Temporary:=True)
            lobjNewMenu1.Caption = StringResourceTable.GetStringByResourceID("LABEL_EXCEL_RIGHTCLICK_DRILLDOWN")
            CObj(lobjNewMenu1).Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonCaption
            ' OnAction names the macro Excel runs on click, which corresponds to the public
            ' DrillDown2 method below.
            lobjNewMenu1.OnAction = "DrillDown2"
            lobjNewMenu1.Tag = "b7a5bbf9-5eb0-4e9d-b770-7b3db7106048"
        End If

        'for data drill on the table right click menu
        If Not DoesTableDrillMenuExist() Then
            Dim lobjNewMenu2 As Microsoft.Office.Core.CommandBarControl
            lobjNewMenu2 = _app.CommandBars(EXCEL_TABLECONTEXTMENU_COMMANDBAR_NAME).Controls.Add(Temporary:=True)
            lobjNewMenu2.Caption = StringResourceTable.GetStringByResourceID("LABEL_EXCEL_RIGHTCLICK_DRILLDOWN")
            CObj(lobjNewMenu2).Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonCaption
            lobjNewMenu2.OnAction = "DrillDown2"
            lobjNewMenu2.Tag = "b7a5bbf9-5eb0-4e9d-b770-7b3db7106048"
        End If
    End Sub

    ''' <summary>
    ''' Runs a drill-down on the active cell against the current workbook's memory store. Exceptions
    ''' go to HandleError, and the Finally block hides the busy indicator on both success and
    ''' failure.
    ''' </summary>
    Public Shared Sub DrillDown2()
        Dim ldrilldown As DrillDownManager
        Try
            _itp.ShowBusy(StringResourceTable.GetStringByResourceID("LABEL_DRILLDOWN_PROGRESS"))

            ldrilldown = New DrillDownManager(_app, CurrentWBMemStore)
            ldrilldown.ExecuteDrillDownOnActiveCell()

        Catch lex As Exception
            HandleError(lex)
        Finally
            _itp.HideBusy()
        End Try
    End Sub


#End Region

#Region "Language"

    ''' <summary>
    ''' We check the location of the addin and check if there is a corresponding resouce file.
    ''' if there is then we use it other wise we use the default (en_GB)
    ''' We need the addin location in order to look for the resource file.
    ''' - if we place the resource file in documents, program files or another location (Intelligent template)
    '''   then we will need to know how to get that locations
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Function GetDefaultLanguageResourceFilePath() As String

        Dim lstrPath As String = ""

        Dim lobjFI As New FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        Dim lstrFileName As String
        Dim lstrFolderName As String

        lstrFolderName = lobjFI.Directory.FullName
        lstrFileName = New FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).Name

        lstrPath = IOUtilities.WrapPath(lstrFolderName) & lstrFileName.Substring(0, lstrFileName.Length - 3) & "dat"
        Return lstrPath
    End Function
    ''' <summary>
    ''' Builds the same file name as the default path, inside a subfolder named after the language
    ''' code. For example, fr gives &lt;folder&gt;\fr\Funcs.dat.
    ''' </summary>
    Private Shared Function GetLanguageResourceFilePath(ByVal languageCode As String) As String

        Dim lstrPath As String = ""

        Dim lobjFI As New FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        Dim lstrFileName As String
        Dim lstrFolderName As String

        lstrFolderName = lobjFI.Directory.FullName
        lstrFileName = New FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).Name

        lstrPath = IOUtilities.WrapPath(lstrFolderName) & languageCode & "\" & lstrFileName.Substring(0, lstrFileName.Length - 3) & "dat"

        Return lstrPath
    End Function

    ''' <summary>
    ''' Loads the string table for languageCode when its resource file exists. If the file is
    ''' missing it returns quietly, and the strings loaded earlier stay in use.
    ''' </summary>
    Private Shared Sub TrySetLanguage(ByVal languageCode As String)
        Dim lstrLanguageFilePath As String = GetLanguageResourceFilePath(languageCode)

        If File.Exists(lstrLanguageFilePath) = False Then Return

        Dim lobjResourceFileLoader As New StringResourceLoader

        lobjResourceFileLoader.GetStringsFromCSVResourceFile(lstrLanguageFilePath)

        StringResourceTable.Load(languageCode, lobjResourceFileLoader.GetStringsFromCSVResourceFile(lstrLanguageFilePath))
    End Sub

    ''' <summary>
    ''' Loads English strings, using the file in the en subfolder when there is one and the root
    ''' .dat file otherwise. It throws when neither file exists, because the add-in has no strings
    ''' to fall back on.
    ''' </summary>
    Private Shared Sub SetDefaultLanguage()

        Dim lstrDefaultResourceFilePath As String
        Dim lstrLanguageFilePath As String

        lstrDefaultResourceFilePath = GetDefaultLanguageResourceFilePath()

        lstrLanguageFilePath = GetLanguageResourceFilePath("en")

        If File.Exists(lstrLanguageFilePath) = True Then
            lstrDefaultResourceFilePath = lstrLanguageFilePath
        End If

        If System.IO.File.Exists(lstrDefaultResourceFilePath) = False Then
            Throw New Exception("Default resource file " & lstrDefaultResourceFilePath & " doesn't exist")
        End If

        Dim lobjResourceFileLoader As New StringResourceLoader

        StringResourceTable.Load("en", lobjResourceFileLoader.GetStringsFromCSVResourceFile(lstrDefaultResourceFilePath))

    End Sub

    ''' <summary>
    ''' Reads the workbook-defined name ENG_BI_LANG_CODE. Its value arrives as a formula such as
    ''' ="fr", so the quotes and equals sign are removed, leaving fr. Any failure returns en.
    ''' </summary>
    Private Shared Function GetLanguageCodeFromCurrentWorkbook() As String
        GetLanguageCodeFromCurrentWorkbook = "en"
        Try
            GetLanguageCodeFromCurrentWorkbook = _currwb.Names.Item("ENG_BI_LANG_CODE").Value
            GetLanguageCodeFromCurrentWorkbook = GetLanguageCodeFromCurrentWorkbook.Replace("""", "")
            GetLanguageCodeFromCurrentWorkbook = GetLanguageCodeFromCurrentWorkbook.Replace("=", "")
        Catch lex As Exception
            'the name ENG_BI_LANG_CODE doesn't exist then default to en
            ' This can be removed once all sample files contain ENG_BI_LANG_CODE but it's not that important.
            GetLanguageCodeFromCurrentWorkbook = "en"
        End Try
    End Function

    ''' <summary>
    ''' Lower-cases the code so that resource folder names and table keys match however the map
    ''' writes them.
    ''' </summary>
    Private Shared Function GetLanguageCode() As String
        Return GetLanguageCodeFromExcel.ToLower
    End Function

    ''' <summary>
    ''' Maps Excel's UI language ID to a language code through mdictLanguageMap. Returns en when the
    ''' map is missing or has no entry for that ID.
    ''' </summary>
    Private Shared Function GetLanguageCodeFromExcel() As String

        Dim achOldLanguage As String = "en"
        Dim achNewLanguage As MsoLanguageID = _app.LanguageSettings(MsoAppLanguageID.msoLanguageIDUI)
        If Not mdictLanguageMap Is Nothing AndAlso mdictLanguageMap.ContainsKey(CType(achNewLanguage, MsoLanguageID)) Then
            achOldLanguage = mdictLanguageMap(CType(achNewLanguage, MsoLanguageID)).Value
        End If

        Return achOldLanguage
    End Function

#End Region

#Region "Intelligence Task Pane"
    ''' <summary>
    ''' Fills the pane for a workbook. The first company is selected by default, or an empty string
    ''' when there are none. The paths come from the workbook info. The three lists are cleared and
    ''' refilled, and drag data is computed last.
    ''' </summary>
    Private Shared Sub SetupIntelligenceTaskPaneForWorkbook(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook)

        Dim lrdaConfig As RDAConfiguration
        Dim llstLayouts As List(Of String)
        Dim lstrDefaultSelectedCompany As String = ""

        lrdaConfig = CurrentWBMemStore.Config

        If CurrentWBMemStore.Companies.Count > 0 Then
            lstrDefaultSelectedCompany = CurrentWBMemStore.Companies(0)
        End If

        _itp.SetCompaniesDropDown(lstrDefaultSelectedCompany, CurrentWBMemStore.Companies)
        _itp.InitMissingAccountsDropDown()

        Dim lExcelFunctionsWorkbookInfo As ExcelFunctionsWorkbookInfo = New ExcelFunctionsWorkbookInfo(workbook, lrdaConfig.DataModel)
        _itp.SetExcelInstance(workbook.Application)
        _itp.SetReportingTreesPath(lExcelFunctionsWorkbookInfo.ReportingTreesPath)
        ' Clears any reporting-trees configuration held from the previously shown workbook.
        _itp.SetReportingTreesConfigInstance(Nothing)
        _itp.SetPublishingDirectivesPath(lExcelFunctionsWorkbookInfo.PublishingDirectivesPath)

        _itp.ClearLayoutsList()
        _itp.ClearListsList()
        _itp.ClearFunctionsList()

        llstLayouts = New List(Of String)
        ' Layouts are listed only when the licence, the layout generator configuration and format
        ' compatibility are all present. Otherwise the layout list stays empty.
        If lExcelFunctionsWorkbookInfo.HasReportDesignerLicense = True AndAlso lExcelFunctionsWorkbookInfo.HasLayoutGeneratorConfig = True AndAlso lExcelFunctionsWorkbookInfo.IsFormatCompatibleForLayoutGenerator = True Then
            llstLayouts = GetLayoutListFromWorkbook(workbook)
        End If

        For Each lstrItem As String In llstLayouts
            _itp.AddLayoutsListItem(lstrItem)
        Next

        ' Lists and functions are added in configuration order. SetListsDragData and
        ' SetFunctionsDragData depend on this order when they address rows by index.
        For Each llistItem As ConfigList In lrdaConfig.Lists
            _itp.AddListsListItem(llistItem.Name)
        Next

        For Each lFunctionListItem As ConfigFunctionListItem In lrdaConfig.FunctionListItems
            _itp.AddFunctionsListItem(lFunctionListItem.Name)
        Next

        ' Must run after the rows are added, because it sets drag data on rows by their index.
        RefreshIntelligenceTaskPaneForSelectedCompany()

    End Sub

    ''' <summary>
    ''' Returns the report names found in the workbook, or an empty list when the report manager
    ''' gives Nothing, so callers can loop over the result without a null check.
    ''' </summary>
    Private Shared Function GetLayoutListFromWorkbook(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook)

        Dim llstrLayoutNames As New List(Of String)

        Dim lReportManager As New Evdavia.XLBI.ReportManager(workbook)
        llstrLayoutNames = lReportManager.GetReportNameList
        If (llstrLayoutNames Is Nothing) Then
            llstrLayoutNames = New List(Of String)
        End If

        Return llstrLayoutNames

    End Function
#End Region

#Region "INTERNAL USE"

#Region "RDAToRDBridgeError"

    ''' <summary>
    ''' Builds, without throwing, an exception carrying the localized RD bridge timeout message.
    ''' </summary>
    Public Shared Function GetRDBridgeTimeOutError() As Exception
        Return New Exception(StringResourceTable.GetStringByResourceID("ERROR_RDBRIDGE_TIMEOUT", ""))
    End Function

#End Region

#Region "Layouts List"

    ''' <summary>
    ''' Does nothing when the pane has not been created, so it can be called before the pane is set
    ''' up.
    ''' </summary>
    Public Shared Sub ClearLayoutsList()
        If _itp Is Nothing Then Return

        _itp.ClearLayoutsList()
    End Sub

    ''' <summary>
    ''' Like ClearLayoutsList, this does nothing until the pane exists.
    ''' </summary>
    Public Shared Sub AddLayoutsListItem(ByVal layoutItem As String)
        If _itp Is Nothing Then Return

        _itp.AddLayoutsListItem(layoutItem)
    End Sub

#End Region

#End Region

End Class
