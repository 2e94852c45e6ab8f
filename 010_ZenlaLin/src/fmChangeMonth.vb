' A dialog that lists the months or periods of the active Excel workbook and sets the selected one
' as the workbook's current month. A ChangeMonth object is built from the workbook on Load and
' supplies both the list and the current value. Apply writes the combo text back through the same
' object. Closing drops it. Two handlers share the Load event: one localizes captions and the
' other fills the combo. Each handler ends by applying period wording when the add-in is set to
' use periods.
Imports Evdavia.XLBI

Public Class fmChangeMonth
    ''' <summary>
    ''' Created on Load and written to on Apply, so Apply needs Load to have succeeded. It is
    ''' released on FormClosing.
    ''' </summary>
    Private mobjChangeMonth As ChangeMonth

    Private Sub fmChangeMonth_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        Try
            ' Clears the reference and forces a full collection with pending finalizers, so
            ' objects reached through it are released when the form closes.
            mobjChangeMonth = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.WaitForFullGCComplete()
        Catch ex As Exception
            AppErrorHandler(ex.Message, GetResValue("CHNG_MNTH_CLS", "Change Month Close"))
        End Try

    End Sub

    Private Sub frmChangeMonth_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            Dim objWb = GetWB()

            ' Both the month list and the current month come from this object, which wraps the
            ' active workbook.
            Me.mobjChangeMonth = New ChangeMonth(objWb)
            ''get the months in the workbook
            For Each str As String In mobjChangeMonth.Months
                Me.cbMonths.Items.Add(str)
            Next

            'set cbmonth to current month in workbook
            Me.cbMonths.Text = Me.mobjChangeMonth.CurrentMonth

            If Globals.ThisAddIn.UsePeriodInsteadOfMonth = True Then
                SkinFormForPeriods()
            End If

            objWb = Nothing

        Catch ex As Exception
            AppErrorHandler(ex.Message, GetResValue("CHNG_MNTH_FRMCHANGEMONTH_LOAD", "Change Month"))
        End Try

    End Sub

    Private Sub SkinFormForPeriods()

        Me.Text = GetResValue("CHNG_PRD_SKINFORMFORPERIODS", "Change Period")
        ' Swaps only the month word inside the label's existing text, so it relies on the
        ' localized month word being present.
        Me.Label2.Text = Me.Label2.Text.Replace(GetResValue("TXTREPLACE_MONTH", "month"), GetResValue("TXTREPLACE_PERIOD", "period"))
        Label1.Text = GetResValue("CURRENT_PERIOD", "Current Period")

    End Sub

    ''' <summary>
    ''' Late-bound: it returns whatever workbook is active at load time.
    ''' </summary>
    Private Function GetWB()
        Dim objXL = GetExcelApplication("")

        Return objXL.ActiveWorkbook
    End Function

    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApply.Click
        'apply the month selected in combo.
        Try
            ' If setting the month throws, Close is skipped and the dialog stays open.
            Me.mobjChangeMonth.CurrentMonth = Me.cbMonths.Text
            Me.Close()
        Catch ex As Exception
            AppErrorHandler(ex.Message, GetResValue("CHNG_MNTH_BTNAPPLY_CLICK", "Change Month"))
        End Try


    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        'nothing to be done
        Me.Close()
    End Sub

    ''' <summary>
    ''' Resets the captions to their month wording, then reskins, so the period wording holds
    ''' whichever Load handler runs last.
    ''' </summary>
    Private Sub fmChangeMonth_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        btnCancel.Text = GetResValue("ZENLALIN_FMCHANGEMONTH_CANCEL", "Cancel")
        btnApply.Text = GetResValue("ZENLALIN_FMCHANGEMONTH_APPLY", "Apply")
        Label1.Text = GetResValue("ZENLALIN_FMCHANGEMONTH_CURRENT_MONTH", "Current Month")
        Label2.Text = GetResValue("ZENLALIN_FMCHANGEMONTH_CUMULATIVE_SNAPSHOT", "Select a month to get a cumulative snapshot up to that month:")
        Me.Text = GetResValue("ZENLALIN_FMCHANGEMONTH_CHANGE_MONTH_HEADER", "Change Month")

        If Globals.ThisAddIn.UsePeriodInsteadOfMonth = True Then
            SkinFormForPeriods()
        End If

    End Sub
End Class
