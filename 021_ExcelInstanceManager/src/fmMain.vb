' Lists the running Excel processes in a window, lets the user end a chosen one, and brings a lone
' hidden Excel instance into view. RefreshExcelProcesses resets the count and the process list,
' then LoadExcelProcesses fills the list box and ExcelProcesses side by side, so a list box index
' picks the matching Process. A refresh runs on load, on the Refresh button and after each kill.
' When exactly one Excel process is found, ActivateSingleExcelInstance attaches to the running
' Excel through COM, may offer to kill it, and then refreshes with activation turned off.
Imports System.IO

Public Class fmMain

#Region " Declaration "
#Region " Variables "
    ''' <summary>
    ''' Number of Excel processes found by the last scan; reset to zero before each scan starts
    ''' counting.
    ''' </summary>
    Private gIntExcelCount As Integer
    ''' <summary>
    ''' Holds Process objects in the same order as the entries of lstProcesses; the two must stay
    ''' aligned so EndSelectedExcelProcess kills the process the user picked.
    ''' </summary>
    Private gArrExcelProcesses As List(Of Process)
#End Region
#End Region

#Region " Properties "
    Public Property ExcelCount() As Integer
        Get
            Return gIntExcelCount
        End Get
        Set(value As Integer)
            gIntExcelCount = value
        End Set
    End Property
    Public Property ExcelProcesses() As List(Of Process)
        Get
            Return gArrExcelProcesses
        End Get
        Set(value As List(Of Process))
            gArrExcelProcesses = value
        End Set
    End Property
#End Region

#Region " Events "
    ''' <summary>
    ''' Sets the translated captions first, then runs the first scan, which may at once surface a
    ''' hidden Excel instance.
    ''' </summary>
    Private Sub fmMain_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        Me.Icon = My.Resources.ExcelInstanceManager

        Me.Text = LangResource.GetResValue("EXCELINSTANCEMANAGER_FMMAIN_EXCEL_INSTANCE_MANAGER", "Excel Instance Manager")
        Me.Label1.Text = LangResource.GetResValue("EXCELINSTANCEMANAGER_FMMAIN_CURRENT_EXCEL_PROCESSES", "Current Excel Processes")
        Me.lblCount.Text = LangResource.GetResValue("EXCELINSTANCEMANAGER_FMMAIN_COUNT", "Count")
        Me.btnRefresh.Text = LangResource.GetResValue("EXCELINSTANCEMANAGER_FMMAIN_REFRESH", "Refresh")
        Me.btnEndProcess.Text = LangResource.GetResValue("EXCELINSTANCEMANAGER_FMMAIN_END_PROCESS", "End Process")
        Me.btnClose.Text = LangResource.GetResValue("EXCELINSTANCEMANAGER_FMMAIN_CLOSE", "Close")
        Call RefreshExcelProcesses()
    End Sub
    Private Sub btnRefresh_Click(sender As System.Object, e As System.EventArgs) Handles btnRefresh.Click
        Call RefreshExcelProcesses()
    End Sub
    Private Sub btnClose_Click(sender As System.Object, e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
    Private Sub btnEndProcess_Click(sender As System.Object, e As System.EventArgs) Handles btnEndProcess.Click
        Dim lResult As MsgBoxResult

        ' EndSelectedExcelProcess checks for a selection itself, so a Yes answer with nothing
        ' selected does nothing.
        lResult = MsgBox(String.Format(LangResource.GetResValue("ENCELINSTANCEMANAGER_FMMAIN_END_PROCESS_TITLED", "Are you sure you want to end the process titled '{0}'?"), Me.lstProcesses.SelectedItem), MsgBoxStyle.Question Or MsgBoxStyle.YesNo)
        If lResult = MsgBoxResult.Yes Then
            Call EndSelectedExcelProcess()
        End If
    End Sub
#End Region

#Region " Methods "
    Private Sub EndSelectedExcelProcess()
        Dim lProcess As Process

        Try
            If Me.lstProcesses.SelectedIndex >= 0 Then
                ' The list box index is used directly on ExcelProcesses, relying on both being
                ' filled together in LoadExcelProcesses.
                lProcess = Me.ExcelProcesses.Item(Me.lstProcesses.SelectedIndex)
                If lProcess IsNot Nothing Then
                    lProcess.Kill()
                    ' Waiting for exit before refreshing keeps the ending process out of the new
                    ' scan.
                    lProcess.WaitForExit()
                    Call RefreshExcelProcesses()
                End If
            End If
        Catch ex As Exception
            Call HandleError(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Passing False stops this refresh from calling ActivateSingleExcelInstance again, which would
    ''' otherwise re-enter it right after its own kill.
    ''' </summary>
    Private Sub RefreshExcelProcesses(Optional ByVal ActivateSingle As Boolean = True)
        Try
            Me.ExcelCount = 0
            Me.ExcelProcesses = New List(Of Process)
            Call LoadExcelProcesses()
            ' For example, with two Excel processes found the label reads "Count: 2".
            Me.lblCount.Text = LangResource.GetResValue("EXCELINSTANCEMANAGER_FMMAIN_COUNT", "Count") & ": " & Me.ExcelCount
            If ActivateSingle Then
                If Me.ExcelCount = 1 Then Call ActivateSingleExcelInstance()
            End If
        Catch ex As Exception
            Call HandleError(ex.Message)
        End Try
    End Sub
    Private Function ActivateSingleExcelInstance() As Boolean
        Dim lExcel As Object
        Dim lChanges As Boolean = False
        Dim lMsgBox As MsgBoxResult
        Dim lMsg As String
        Dim lProcess As Process

        'The purpose of this function is to find and bring forward a hidden instance of Excel.
        Try
            ' GetObject with no path attaches to an Excel already running and registered for COM;
            ' if none is available it throws and the catch shows the message.
            lExcel = GetObject(, "Excel.Application")
            If lExcel IsNot Nothing Then
                If Not lExcel.Visible Then
                    lChanges = True
                    lExcel.Visible = True
                    lExcel.ScreenUpdating = True
                    lExcel.Interactive = True
                End If
                ' Restores the window to normal size whether or not it had been hidden.
                lExcel.WindowState = -4143 'xlNormal
            End If
            lExcel = Nothing

        Catch ex As Exception
            Call HandleError(ex.Message)
        End Try

        'If adjustment to visible state have been made, prompt to close instance. 
        If lChanges Then
            'Create a message with instruction
            lMsg = LangResource.GetResValue("EXCELINSTANCEMANAGER_FMMAIN_CLOSE_HIDDEN_EXCEL", "One hidden instance of Microsoft Office Excel has been detected (now visible). " & Chr(13) & Chr(10) & _
                                            "Would you like to close this instance?")
            lMsgBox = MsgBox(lMsg, MsgBoxStyle.Question Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.YesNo)
            If lMsgBox = MsgBoxResult.Yes Then
                'First we need to find the first excel process
                Try
                    ' Only one Excel process was counted before this prompt, so the first one
                    ' found in a fresh listing is taken as the instance just made visible.
                    lProcess = GetFirstExcelProcess()
                    lProcess.Kill()
                    lProcess.WaitForExit()
                    GC.Collect()
                    Call RefreshExcelProcesses(False)
                Catch ex As Exception
                    Call HandleError(ex.Message)
                End Try
            End If
        End If
    End Function
    Private Sub LoadExcelProcesses()
        Dim lIntCount As Integer
        Dim lProcesses As Process()

        ' Clearing first keeps the list entries aligned with the newly created ExcelProcesses
        ' list.
        Me.lstProcesses.Items.Clear()
        lProcesses = Process.GetProcesses()
        For lIntCount = 0 To lProcesses.Length - 1
            If Not IsSystemProcess(lProcesses(lIntCount)) Then
                If IsExcelProcess(lProcesses(lIntCount)) Then
                    Me.ExcelCount = Me.ExcelCount + 1
                    Me.ExcelProcesses.Add(lProcesses(lIntCount))
                    ' The main window title is shown, which is empty for an Excel process that has
                    ' no main window.
                    Me.lstProcesses.Items.Add(lProcesses(lIntCount).MainWindowTitle)
                End If
            End If
        Next lIntCount
        If Me.lstProcesses.Items.Count > 0 Then
            ' Selecting the first entry gives End Process a target whenever it is enabled.
            Me.lstProcesses.SelectedIndex = 0
            Me.btnEndProcess.Enabled = True
        Else
            Me.btnEndProcess.Enabled = False
        End If
    End Sub
    Private Function GetFirstExcelProcess() As Process
        Dim lProcess As Process = Nothing
        Dim lProcesses As Process()

        lProcesses = Process.GetProcesses()
        For Each lProcess In lProcesses
            If (Not IsSystemProcess(lProcess)) Then
                If IsExcelProcess(lProcess) Then
                    Return lProcess
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Reading MainModule can throw for processes the current user cannot inspect or that have
    ''' already exited; those are treated as not Excel.
    ''' </summary>
    Private Function IsExcelProcess(ByRef Process As Process) As Boolean
        Dim lResult As Boolean = False

        Try
            ' Upper-casing makes the file name match case-insensitive, so "excel.exe" and
            ' "Excel.exe" both count.
            If Path.GetFileName(Process.MainModule.FileName).ToUpper = "EXCEL.EXE" Then
                lResult = True
            End If
        Catch ex As Exception
            'Do Nothing
        End Try
        Return lResult
    End Function
    ''' <summary>
    ''' Filters out the System and Idle entries by name before IsExcelProcess reads a process's main
    ''' module.
    ''' </summary>
    Private Function IsSystemProcess(ByRef Process As Process) As Boolean
        Dim lResult As Boolean = False

        Try
            Select Case Process.ProcessName.ToUpper
                Case "SYSTEM"
                    lResult = True
                Case "IDLE"
                    lResult = True
            End Select
        Catch ex As Exception
            ' Under Mono the name of a process that ended during the listing can no longer be read;
            ' such a process is passed over like a system one.
            lResult = True
        End Try
        Return lResult
    End Function
    ''' <summary>
    ''' Every caught error is shown as a critical message box with only the exception message.
    ''' </summary>
    Private Sub HandleError(ByVal Message As String)
        MsgBox(Message, MsgBoxStyle.Critical)
    End Sub
#End Region
End Class
