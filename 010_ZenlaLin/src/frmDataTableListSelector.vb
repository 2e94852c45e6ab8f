' Shows a WPF list filled from a DataTable inside a dialog and returns the chosen row indices. The
' constructor sets up the control and preselects rows. Load connects the control's OK, Cancel and
' item-selected events to this form. OK and the item-selected event share one check: the dialog
' closes with DialogResult OK only when at least one row is selected, and callers then read
' InputIndices.
Imports System.Data
Imports System.Windows.Threading
Imports System.ComponentModel

Public Class frmDataTableListSelector

    Private mDescription As String

    Public Sub New(ByVal checkBoxes As Boolean, ByVal dt As DataTable, ByVal selectedIndexes As List(Of Integer), ByVal Description As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Setup errors go to AppErrorHandler instead of failing construction, so the form can
        ' still open with a partly filled list.
        Try
            mDescription = Description
            Me.Text = Description
            inputString.CheckBoxes = checkBoxes

            ' Add any initialization after the InitializeComponent() call.
            inputString.SetDataTable(dt)
            inputString.SelectIndexes(selectedIndexes)
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Public ReadOnly Property InputIndices() As Generic.List(Of Integer)
        Get
            ' Read from the control each time, so the result is the current selection rather than
            ' a copy taken when OK was clicked.
            Return inputString.GetSelectedIndices()
        End Get
    End Property

    Private Sub frmDataTableListSelector_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Try
            inputString.UpdateLayout()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub frmDataTableListSelector_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            If String.IsNullOrEmpty(mDescription) Then
                ' Used only when the caller passed an empty or missing description.
                Me.Text = GetResValue("ZENLALIN_DATALISTSELECTFORM_TITLE", "Select Value")
            End If

            ' The WPF control's buttons and its item-selected event are routed to this form's
            ' handlers.
            AddHandler inputString.btnOK.Click, AddressOf btnOK_Click
            AddHandler inputString.btnCancel.Click, AddressOf btnCancel_Click
            AddHandler inputString.LookupItemSelected, AddressOf lstInput_MouseDoubleClick

            inputString.lstInput.Focus()
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub lstInput_MouseDoubleClick()
        HandleSelectLookItem()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        HandleSelectLookItem()
    End Sub

    Private Sub HandleSelectLookItem()
        Try

            ' With nothing selected, both list modes show the same message and the dialog stays
            ' open.
            If inputString.GetSelectedIndices.Count = 0 Then
                If inputString.CheckBoxes Then
                    MessageBox.Show(GetResValue("PLEASE_SELECT_A_VALUE_FRMINPUTSELECT_BTNOK_CLICK", "Please select a value!"), GetResValue("ENTER_NAME_FRMINPUTSELECT_BTNOK_CLICK", "Enter Name"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show(GetResValue("PLEASE_SELECT_A_VALUE_FRMINPUTSELECT_BTNOK_CLICK", "Please select a value!"), GetResValue("ENTER_NAME_FRMINPUTSELECT_BTNOK_CLICK", "Enter Name"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Exit Sub
            End If
            DialogResult = System.Windows.Forms.DialogResult.OK

            Me.Close()
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Closes without setting DialogResult to OK, so callers can tell a cancel from a confirmed
        ' choice.
        Me.Close()
    End Sub

End Class
