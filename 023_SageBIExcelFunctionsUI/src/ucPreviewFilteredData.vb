Option Explicit On

Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports Sage.BI.ExcelFunctions
Imports System.Linq

Imports Evdavia.NET.ReportTreeInterfaces

''' <summary>
''' Represents a control that allows a user to preview the account filtering 
''' that results from their selected reporting tree node selection.
''' </summary>
''' <remarks></remarks>
Friend Class ucPreviewFilteredData
    Private WithEvents mucReportTree As ucReportingTree
    Private _Controller As ReportingTreeUIController

    ''' <summary>
    ''' Instantiates a new instance of the control.
    ''' </summary>
    ''' <param name="controller">The controller that will populate the control with records.</param>
    ''' <param name="ucReportTree">The ucReportingTree control that will be the basis for which accounts will be
    ''' selected for display/
    ''' </param>
    ''' <remarks></remarks>
    Public Sub New(ByVal controller As ReportingTreeUIController, ByRef ucReportTree As ucReportingTree)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Assigning the WithEvents field is what connects the RuleChange and TreeEntitySelected
        ' handlers.
        mucReportTree = ucReportTree
        _Controller = controller

    End Sub

    ''' <summary>
    ''' Ensure that we display only the required fields we are interested in
    ''' at selection design time
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmPreviewData_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            grdPreview.Font = GetSmallerGridFont(grdPreview.Font)
            grdPreview.RowHeadersWidth = grdPreview.RowHeadersWidth / 1.5

            ' Removes the designer columns so only the columns generated from the bound data
            ' remain.
            grdPreview.Columns.Clear()

            UpdateColumnWidths()
        Catch ex As Exception
            ucErrorHandler(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' EventHandler that triggers the reload of the account filter preview.
    ''' </summary>
    ''' <param name="Entity"></param>
    ''' <remarks></remarks>
    Private Sub mucReportTree_RuleChange(ByRef Entity As ReportTreeEntity) Handles mucReportTree.RuleChange
        Try
            LoadGridMatchFinder(Entity)
            UpdateColumnWidths()
        Catch ex As Exception
            ucErrorHandler(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    Private Sub LoadGridMatchFinder(ByRef Entity As ReportTreeEntity)
        ' Unbinding first means a missing entity or empty preview leaves the grid empty rather
        ' than showing the previous node.
        grdPreview.DataSource = Nothing

        If Entity Is Nothing Then Exit Sub

        'get back filtered accounts
        If Not _Controller.IsDimensionalReportingTree Then
            Entity.SimpleFilterValue = Entity.CompanyCode
            Dim SelectedAccounts As List(Of Account) = ReportingTreeUnitMatcher.GetAccountsMatchingReportingUnit(Entity, _Controller.Accounts)

            Dim bind As New BindingSource
            ' The projection fixes the column order used by the Columns(0) to Columns(2) headers
            ' below.
            bind.DataSource = (From acc In SelectedAccounts Select acc.Company, acc.AccountNumber, acc.AccountDescription).ToList

            grdPreview.DataSource = bind

            grdPreview.Columns(0).HeaderText = GetResValue("WINUIREPTREE_PREVIEW_COMPANY", "Company")
            grdPreview.Columns(1).HeaderText = GetResValue("WINUIREPTREE_PREVIEW_ACCOUNTNUMBER", "Account Number")
            grdPreview.Columns(2).HeaderText = GetResValue("WINUIREPTREE_PREVIEW_ACCOUNTDESC", "Account Description")
        Else
            Entity.SimpleFilterValue = Entity.CompanyCode

            'get back filtered accounts
            Dim dt As DataTable = _Controller.GetDimensionalReportTreeUnitPreview(Entity)
            If dt Is Nothing Then
                grdPreview.DataSource = Nothing
                Exit Sub
            End If

            Dim bind As New BindingSource
            bind.DataSource = dt
            grdPreview.DataSource = bind
        End If
    End Sub

    Private Sub mucReportTree_TreeEntitySelected(ByRef Entity As ReportTreeEntity) Handles mucReportTree.TreeEntitySelected
        Try
            ' A dimensional tree keeps its last preview when no node is selected.
            If Entity Is Nothing Then
                If Not _Controller.IsDimensionalReportingTree Then
                    grdPreview.DataSource = Nothing
                    ' DataSource must be cleared first, because Rows.Clear throws while the grid
                    ' is data-bound.
                    grdPreview.Rows.Clear()
                End If

            Else

                LoadGridMatchFinder(Entity)
            End If
            UpdateColumnWidths()
        Catch ex As Exception
            ucErrorHandler(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    Public Sub UpdateColumnWidths()
        ' InitializeComponent sets Size before the constructor assigns _Controller, so SizeChanged
        ' can reach this method while it is still Nothing.
        If _Controller Is Nothing Then Exit Sub
        ' Dimensional preview tables keep their own column widths.
        If _Controller.IsDimensionalReportingTree Then Exit Sub
        'Get the required with required for each column
        Dim TotalAvailableWidth As Double = grdPreview.Width - 14
        Dim ColumnCount As Integer = grdPreview.Columns.Count

        'Solve a simple equation to get the required width (and ensure a min value)
        Dim RequiredWidth As Double = 0
        ' With no columns the share stays 0 and is raised to 100 below, rather than dividing by
        ' zero.
        If (ColumnCount > 0) Then RequiredWidth = TotalAvailableWidth / ColumnCount

        If RequiredWidth < 100 Then
            RequiredWidth = 100
        End If

        'Now set the column width appropriately...
        For Each col As DataGridViewColumn In grdPreview.Columns
            ' Widths are picked by header text, so the strings here must match what GetResValue
            ' returned when the headers were set; a header that matches none gets the even share.
            Select Case col.HeaderText
                Case GetResValue("WINUIREPTREE_PREVIEW_ACCOUNTNUMBER", "Account Number")
                    col.Width = TotalAvailableWidth * 0.32
                    col.ReadOnly = True
                Case GetResValue("WINUIREPTREE_PREVIEW_ACCOUNTDESC", "Account Description")
                    col.Width = RequiredWidth
                    ' AllCells sizing follows the content, so the width set above only holds until
                    ' the grid autosizes.
                    col.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                    col.Resizable = DataGridViewTriState.True
                Case GetResValue("WINUIREPTREE_PREVIEW_COMPANY", "Company")
                    col.Width = TotalAvailableWidth * 0.32
                Case Else
                    col.Width = RequiredWidth
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Ensure that the column widths are always expanded to fit on form resize
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ucPreviewFilteredData_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        Try
            UpdateColumnWidths()
        Catch ex As Exception
            ucErrorHandler(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub
End Class
