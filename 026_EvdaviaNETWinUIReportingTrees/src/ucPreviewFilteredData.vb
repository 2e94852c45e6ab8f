''' <summary>
''' Shows the worksheet rows that a reporting-tree entity's match rule selects, as a three-column
''' grid of company, account number and description. The constructor stores the tree control, the
''' worksheet and the tree info, and hooks the tree's RuleChange and TreeEntitySelected events,
''' which rebuild the grid through LoadGridMatchFinder. UpdateColumnWidths runs after load, after
''' every rebuild and on each resize, and finds columns by their localized header text. Each event
''' handler catches its exceptions and shows them through ucErrorHandler instead of letting them
''' escape.
''' </summary>
Public Class ucPreviewFilteredData

    Public Sub New(ByRef ucReportTree As ucReportingTree, _
                   ByRef DataWorkSheet As Object, _
                   ByRef Info As Evdavia.XLBI.ReportTreeInfo)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me._worksheet = DataWorkSheet
        Me._info = Info
        mucReportTree = ucReportTree
    End Sub


    Private WithEvents mucReportTree As ucReportingTree
    Private _worksheet As Object
    Private _info As Evdavia.XLBI.ReportTreeInfo


    Private Sub frmPreviewData_Load(ByVal sender As Object, _
                                    ByVal e As System.EventArgs) _
                                    Handles MyBase.Load
        Try
            Me.grdPreview.Font = GetSmallerGridFont(Me.grdPreview.Font)
            ' With Option Strict Off the quotient is converted back to an integer, so a width of
            ' 41 becomes 27.
            Me.grdPreview.RowHeadersWidth = Me.grdPreview.RowHeadersWidth / 1.5
            UpdateColumnWidths()
        Catch ex As Exception
            ucErrorHandler(ex.Message)
        End Try
    End Sub


    Private Sub LoadGridMatchFinder(ByRef Entity As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity)


        Dim rawMatchedElements As List(Of String())
        Dim matchedElements As List(Of String())
        Dim column As Long
        Dim lastRow As Long
        Dim matchedCell As List(Of String)
        Dim row As System.Windows.Forms.DataGridViewRow
        Dim textCell As System.Windows.Forms.DataGridViewTextBoxCell
        Dim matchedRow As String()
        Dim headerResult As String
        Dim header As String
        Dim ColumnArray As Integer()

        ' The worksheet column number for the cell address held in ColumnToApplyMatchRuleTo.
        column = _worksheet.Range(_info.ColumnToApplyMatchRuleTo).Column
        lastRow = Evdavia.XLBI.modExcelUtilities.GetUsedRowsIncludingUnusedFirstRows(_worksheet)

        'Column Condition
        Dim ColumnCondition As New List(Of Integer)
        ColumnCondition.Add(_worksheet.Range(_info.ColumnToSimpleFilterForValue).Column())
        'Column App Rule 
        ColumnCondition.Add(column)
        'Column Description
        ColumnCondition.Add(_worksheet.Range(_info.ColumnToDescribeAccount).Column())

        ' The column order here (filter value, match rule, description) is the order in which
        ' matchedRow(0), (1) and (2) are read below.
        ColumnArray = ColumnCondition.ToArray

        'Run Code to Display Matched Accounts
        Dim singleMatch As Boolean = False
        ' Columns are rebuilt on every call, named by the worksheet addresses and captioned with
        ' localized text. UpdateColumnWidths relies on these same captions.
        grdPreview.Rows.Clear()
        grdPreview.Columns.Clear()
        grdPreview.Columns.Add(_info.ColumnToSimpleFilterForValue, GetResValue("WINUIREPTREE_PREVIEW_COMPANY", "Company")) '"Company")
        grdPreview.Columns.Add(_info.ColumnToApplyMatchRuleTo, GetResValue("WINUIREPTREE_PREVIEW_ACCOUNTNUMBER", "Account Number")) '"Account Number")
        grdPreview.Columns.Add(_info.ColumnToDescribeAccount, GetResValue("WINUIREPTREE_PREVIEW_ACCOUNTDESC", "Account Description")) '"Account Description")
        If Entity IsNot Nothing Then


            ' This writes to the entity object passed in, so the company code stays in its filter
            ' value after the preview.
            Entity.SimpleFilterValue = Entity.CompanyCode
            ' The search runs from worksheet row 2 to lastRow. rawMatchedElements starts as
            ' Nothing, so the loop depends on this call filling it with one string array per entry
            ' in matchedCell.
            matchedCell = Evdavia.NET.ReportingTrees.MatchFinder.FindWorksheetMatches(_worksheet, column, 2, lastRow, Entity, ColumnArray, rawMatchedElements, singleMatch, _info)
            ' When there are no matches, the grid is left with headers only.
            For i As Integer = 0 To matchedCell.Count - 1
                headerResult = matchedCell(i)
                row = New System.Windows.Forms.DataGridViewRow
                matchedRow = rawMatchedElements(i)

                'just add column condition/match/description
                textCell = New System.Windows.Forms.DataGridViewTextBoxCell
                textCell.Value = matchedRow(0)
                row.Cells.Add(textCell)

                textCell = New System.Windows.Forms.DataGridViewTextBoxCell
                textCell.Value = matchedRow(1)
                row.Cells.Add(textCell)

                textCell = New System.Windows.Forms.DataGridViewTextBoxCell
                textCell.Value = matchedRow(2)
                row.Cells.Add(textCell)

                grdPreview.Rows.Add(row)

            Next
        End If
    End Sub

    Private Sub mucReportTree_RuleChange(ByRef Entity As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity) Handles mucReportTree.RuleChange
        Try
            LoadGridMatchFinder(Entity)
            UpdateColumnWidths()
        Catch ex As Exception
            ucErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A null entity clears the rows but keeps the columns from the last rebuild.
    ''' </summary>
    Private Sub mucReportTree_TreeEntitySelected(ByRef Entity As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity) Handles mucReportTree.TreeEntitySelected
        Try
            If Entity IsNot Nothing Then
                LoadGridMatchFinder(Entity)
            Else
                grdPreview.Rows.Clear()
            End If
            UpdateColumnWidths()
        Catch ex As Exception
            ucErrorHandler(ex.Message)
        End Try
    End Sub


    Public Sub UpdateColumnWidths()
        Try
            ' The width is reduced by 14 pixels before sharing it out, so a 514-pixel grid gives
            ' 500.
            Dim width As Double = grdPreview.Width - 14
            Dim visibleColumns As Integer = grdPreview.Columns.Count
            Dim sizedColumns As Integer = 0
            Dim nonSizedColumn As Double = 0

            If visibleColumns > 0 Then
                ' Three columns at 500 pixels give about 166.7 each, and the minimum below raises
                ' anything smaller than 100 to 100.
                nonSizedColumn = width / visibleColumns
            End If

            If nonSizedColumn < 100 Then
                nonSizedColumn = 100
            End If

            For Each column As DataGridViewColumn In grdPreview.Columns

                Dim columnHeader As String = column.HeaderText

                ' The captions are looked up again with the same keys and defaults used when the
                ' columns were created, so a column whose caption is not listed falls back to the
                ' even share.
                Select Case columnHeader
                    Case GetResValue("WINUIREPTREE_PREVIEW_ACCOUNTNUMBER", "Account Number")
                        ' At 500 pixels the account number and company columns each get 160.
                        column.Width = width * 0.32
                        column.ReadOnly = True
                    Case GetResValue("WINUIREPTREE_PREVIEW_ACCOUNTDESC", "Account Description") '"Account Description"
                        column.Width = nonSizedColumn
                        ' AllCells sizing then sets the width from the cell contents, overriding
                        ' the width assigned just above.
                        column.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                        column.Resizable = DataGridViewTriState.True
                    Case GetResValue("WINUIREPTREE_PREVIEW_COMPANY", "Company") '"Company"
                        column.Width = width * 0.32
                    Case Else
                        column.Width = nonSizedColumn
                End Select
            Next
        Catch ex As Exception
            ucErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub ucPreviewFilteredData_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        Try
            UpdateColumnWidths()
        Catch ex As Exception
            ucErrorHandler(ex.Message)
        End Try
    End Sub

End Class
