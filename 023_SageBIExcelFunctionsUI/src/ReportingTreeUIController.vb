Imports Evdavia.NET.ReportTreeInterfaces
Imports Sage.BI.Data.MemoryDB

''' <summary>
''' Opens the reporting-tree screens for one workbook (031's task pane makes it by name) and holds what
''' they share: the trees (a folder of .tre files, or the workbook itself when no folder is given), the
''' distribution instructions folder, the workbook's accounts and report database. Written from its callers.
''' </summary>
Public Class ReportingTreeUIController

    Public Event TreesChanged()

    Private ReadOnly mobjExcel As Microsoft.Office.Interop.Excel.Application
    Private ReadOnly mstrTreesPath As String
    Private ReadOnly mstrPubDirPath As String
    Private ReadOnly mblnDimensional As Boolean
    Private ReadOnly mobjReportDB As Database
    Private ReadOnly mobjManager As ReportTreeManager
    Private mlstAccounts As New List(Of Account)

    ''' <summary>
    ''' groupsTree: the workbook's trees are dimensional (units pick rows of the report database by
    ''' "column=value,value" rules). The companies and the plug-in's tree configuration class are taken as 031 hands them.
    ''' </summary>
    Public Sub New(ByVal excelApplication As Microsoft.Office.Interop.Excel.Application, ByVal treesFolder As String, ByVal publishingDirectivesFolder As String,
                   ByVal companies As List(Of String), ByVal groupsTree As Boolean, ByVal treeConfigInstance As Type, ByVal rptDB As Database)
        mobjExcel = excelApplication
        mstrTreesPath = treesFolder
        mstrPubDirPath = publishingDirectivesFolder
        mblnDimensional = groupsTree
        mobjReportDB = rptDB
        If String.IsNullOrEmpty(treesFolder) Then
            mobjManager = New ReportTreeManager(excelApplication.ActiveWorkbook)
        Else
            mobjManager = New ReportTreeManager(treesFolder)
        End If
        Current.SetUIController(Me)
    End Sub

    Public ReadOnly Property ExcelApplication As Microsoft.Office.Interop.Excel.Application
        Get
            Return mobjExcel
        End Get
    End Property

    Public ReadOnly Property ReportingTreesPath As String
        Get
            Return mstrTreesPath
        End Get
    End Property

    Public ReadOnly Property PublishingDirectivePath As String
        Get
            Return mstrPubDirPath
        End Get
    End Property

    Public ReadOnly Property ReportTreeManager As ReportTreeManager
        Get
            Return mobjManager
        End Get
    End Property

    Public ReadOnly Property IsDimensionalReportingTree As Boolean
        Get
            Return mblnDimensional
        End Get
    End Property

    Public ReadOnly Property Accounts As List(Of Account)
        Get
            Return mlstAccounts
        End Get
    End Property

    Public Sub SetAccounts(ByVal accounts As List(Of Account))
        mlstAccounts = accounts
    End Sub

    ''' <summary>Shows the tree manager without waiting, so the caller can listen to TreesChanged while it is open.</summary>
    Public Sub ShowManagerUI()
        Call New frmManageReportingTrees(Me).Show()
    End Sub

    Public Sub OnTreesChanged()
        RaiseEvent TreesChanged()
    End Sub

    ''' <summary>
    ''' The rows of the report database that the unit and its units pick: for each rule "column=value,value" (rules
    ''' separated by ";"), the rows of every table holding that column whose value is one of those listed. One row
    ''' per table row found, under the union of those tables' columns. Nothing without a report database.
    ''' </summary>
    Public Function GetDimensionalReportTreeUnitPreview(ByVal entity As ReportTreeEntity) As DataTable
        If mobjReportDB Is Nothing Then Return Nothing
        Dim dt As New DataTable
        Dim found As New HashSet(Of String)
        AddDimensionalRows(entity, dt, found)
        Return dt
    End Function

    Private Sub AddDimensionalRows(ByVal unit As ReportTreeEntity, ByVal dt As DataTable, ByVal found As HashSet(Of String))
        If unit.MatchRule IsNot Nothing AndAlso Not String.IsNullOrEmpty(unit.MatchRule.MatchRuleString) Then
            For Each rule As String In unit.MatchRule.MatchRuleString.Split(";"c)
                Dim pieces As String() = rule.Split("="c)
                If pieces.Length <> 2 Then Continue For
                Dim column As String = pieces(0).Trim
                For Each tableName As String In mobjReportDB.TableNames
                    Dim table As ITable = mobjReportDB.GetTable(tableName)
                    If Not table.ColumnNames.Contains(column) Then Continue For
                    Dim columns As List(Of List(Of Object)) = table.FilterAndGetColumnsValueList({column}, {StringUtilities.GetCSVStringAsObjectArray(pieces(1))}, table.ColumnNames)
                    Dim rowNumbers As List(Of Integer) = table.FilterAndGetRowNumbersList({column}, {StringUtilities.GetCSVStringAsObjectArray(pieces(1))})
                    For Each name As String In table.ColumnNames
                        If Not dt.Columns.Contains(name) Then dt.Columns.Add(name)
                    Next
                    For r As Integer = 0 To rowNumbers.Count - 1
                        ' A row picked by several rules or units is listed once.
                        If Not found.Add(tableName & "|" & rowNumbers(r)) Then Continue For
                        Dim row As DataRow = dt.NewRow
                        For c As Integer = 0 To table.ColumnNames.Length - 1
                            row(table.ColumnNames(c)) = columns(c)(r)
                        Next
                        dt.Rows.Add(row)
                    Next
                Next
            Next
        End If
        If unit.Children IsNot Nothing Then
            For Each child As ReportTreeEntity In unit.Children
                AddDimensionalRows(child, dt, found)
            Next
        End If
    End Sub

End Class
