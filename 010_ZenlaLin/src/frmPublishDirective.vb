Imports Evdavia.NET.Publishing
Imports Evdavia.NET.WpfUi.Publishing
Imports Microsoft.Office.Interop
Imports Evdavia.NET.ExcelRangeSelector
Imports System.ComponentModel
Imports System.IO

Public Class frmPublishDirective

    Dim WithEvents rangeSel As RangeSelector

    Private ucPublishDirective As Global.Evdavia.NET.WpfUi.Publishing.ucPublishingDirective

    Private mblnCreateNew As Boolean
    Private mstrPublishFileName As String 'What publish file should we open?
    Private mblnAlreadyClosing As Boolean '// our "flag"

    Private pd As PublishingDirective
    Private _mapi As MapiWrapperBridge.MapiWrap


    Public Sub New(ByVal PublishFileName As String, ByVal CreateNew As Boolean)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' One MAPI wrapper per form. It is passed to the e-mail directive together with this
        ' form's handle.
        _mapi = New MapiWrapperBridge.MapiWrap

        mblnCreateNew = CreateNew
        mstrPublishFileName = PublishFileName

        ' Add any initialization after the InitializeComponent() call. 
        mblnAlreadyClosing = False '//Set the "flag" to false.

        ' Overrides the designer's 240x120 host minimum for the window as a whole.
        Me.MinimumSize = New Drawing.Size(484, 490)

    End Sub


    Private Sub frmPublishDirective_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        publishingDirectivesBase.UpdateLayout()
        If Not eleHostRepTreeBase Is Nothing Then
            eleHostRepTreeBase.Refresh()
        End If
        Me.Focus()
    End Sub

    '10:55 AM 4/12/2011 - Updating Publishing Messaging, tables are created by cell locations directives.
    Private Sub frmPublishDirective_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) _
    Handles Me.FormClosing

        Dim FinalResult As Boolean = True
        ' Save and Close set this flag beforehand, so closing from those buttons skips the prompt.
        If mblnAlreadyClosing = False Then
            ' OkCancel (1) plus AbortRetryIgnore (2) gives 3, which is YesNoCancel, so the result
            ' can be vbYes, vbNo or vbCancel. Yes saves, No closes without saving, Cancel keeps
            ' the form open.
            Dim ResultSaving As MsgBoxResult = MsgBox(GetResValue("SAVE_CHANGES_FMWIZARD_FORMCLOSING_1", "Would you like to save your layout changes?"), MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.Question, GetResValue("SAVE_CHANGES_FMWIZARD_FORMCLOSING_2", "Save Changes"))

            If ResultSaving = vbYes Then 'Save and Exit 

                Dim blnSaveResult As Boolean
                Try
                    blnSaveResult = ucPublishDirective.Save

                Catch ex As Exception
                    AppErrorHandler(ex.Message)
                End Try
                ' If Save threw, blnSaveResult is still False, so the form stays open.
                If blnSaveResult = False Then
                    FinalResult = False 'Don't close yet.
                End If
            ElseIf ResultSaving <> vbNo Then
                FinalResult = False 'Don't close yet.
            End If
        End If

        ' Reset here so that a cancelled close prompts again next time.
        mblnAlreadyClosing = False
        If FinalResult = True Then 'Accepted, Clear To Close...

            ' Tells the add-in the editor is closed. The WPF child is detached from the host
            ' before Dispose.
            Globals.ThisAddIn.EditInstructionsOpen = False
            Globals.ThisAddIn.EditInstructionsHwnd = Nothing
            eleHostRepTreeBase.Child = Nothing
            eleHostRepTreeBase = Nothing

            Me.Dispose()
            '// Don't set Cancel to anything, since it was never True, 
            '// leave as is and let Windows cascade down the default.
        Else 'Do what ever the user was going to do before they wanted to close this form.
            e.Cancel = True
        End If
    End Sub

    Private Sub frmPublishDirective_HelpRequested(ByVal sender As System.Object, _
                                                  ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelpFile()
    End Sub

    Private Sub frmPublishDirective_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' Hidden, but its Click handler is still attached below.
            publishingDirectivesBase.btnTest.Visibility = Windows.Visibility.Hidden
            AddHandler publishingDirectivesBase.btnOK.Click, AddressOf btnSave_Click
            AddHandler publishingDirectivesBase.btnCancel.Click, AddressOf btnClose_Click
            AddHandler publishingDirectivesBase.btnTest.Click, AddressOf btnTest_Click

            '9:51 AM 4/18/2011 - Pulling out Direct_Path Usage as well as ALX_DATA usage
            Dim strPublishingFolder As String = GetPublishingDirectivePath()
            If Not Directory.Exists(strPublishingFolder) Then Directory.CreateDirectory(strPublishingFolder)
            ' Trailing separator is needed because the file name is appended directly below.
            strPublishingFolder = strPublishingFolder & "\"

            Dim appRef = GetExcelApplication("")
            Dim wbCurrent As Excel.Workbook = appRef.ActiveWorkbook

            ' An existing file in the publishing folder is opened by full path. Otherwise the name
            ' is passed through as given.
            If File.Exists(strPublishingFolder & mstrPublishFileName) = True Then
                ucPublishDirective = New ucPublishingDirective(strPublishingFolder & mstrPublishFileName)
                ucPublishDirective.EmailDirective.rtwtBodyPublic.ExcelBook = wbCurrent
                ucPublishDirective.EmailDirective.ExcelBook = wbCurrent
                ucPublishDirective.EmailDirective.rtwtBodyPublic.setMainForm(Me)
                ucPublishDirective.EmailDirective.SetExtendedMAPI(_mapi, Me.Handle)
            Else
                ucPublishDirective = New ucPublishingDirective(mstrPublishFileName)
                ucPublishDirective.EmailDirective.rtwtBodyPublic.ExcelBook = wbCurrent
                ucPublishDirective.EmailDirective.ExcelBook = wbCurrent
                ucPublishDirective.EmailDirective.rtwtBodyPublic.setMainForm(Me)
                ucPublishDirective.EmailDirective.SetExtendedMAPI(_mapi, Me.Handle)
            End If

            Dim strDistributionInstruction As String = GetResValue("DISTRIBUTION_INSTRUCTION_FRMPUBLISHINGDIRECTIVE_LOAD", "Distribution Instruction - ")
            Dim strFilePath As String = GetFileNameFromPath(mstrPublishFileName)
            ' Cuts at the first ".rul" (case-sensitive), so "Sales.rul" becomes "Sales" and
            ' "a.rul.rul" becomes "a".
            If strFilePath.Contains(".rul") Then
                strFilePath = strFilePath.Substring(0, strFilePath.IndexOf(".rul"))
            End If
            Me.Text = strDistributionInstruction & strFilePath

            ' Both the body textbox and the e-mail directive raise picker events. The body's
            ' opens the cell picker; the form minimises while a cell is being picked and is
            ' restored afterwards.
            AddHandler ucPublishDirective.EmailDirective.rtwtBodyPublic.CellRangeSelectorActivated, Sub() btnInsertCellRef_Click(Me, EventArgs.Empty)
            AddHandler ucPublishDirective.EmailDirective.rtwtBodyPublic.CellRangeSelectorDeActivated, AddressOf CellRangeSelectorDeActivated_Handler
            AddHandler ucPublishDirective.EmailDirective.CellRangeSelectorActivated, AddressOf CellRangeSelectorActivated_Handler
            AddHandler ucPublishDirective.EmailDirective.CellRangeSelectorDeActivated, AddressOf CellRangeSelectorDeActivated_Handler

            publishingDirectivesBase.gridMain.Children.Add(ucPublishDirective)
            ucPublishDirective.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            ucPublishDirective.VerticalAlignment = Windows.VerticalAlignment.Stretch

            ' Star sizes 0.9 and 0.1 split the grid's height 90/10, about 531 and 59 of 590.
            publishingDirectivesBase.LayoutRoot.RowDefinitions(0).Height = New System.Windows.GridLength(0.9, Windows.GridUnitType.Star)
            publishingDirectivesBase.LayoutRoot.RowDefinitions(1).Height = New System.Windows.GridLength(0.1, Windows.GridUnitType.Star)

            '8:29 AM 4/15/2011 - Participant noted that the V'Icon here should have the compass icon (navigation icon).
            AssignBitmapToFormIcon(My.Resources.directives, Me)

            BringFormToFront()
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub BringFormToFront()
        ' Topmost only for one second, long enough to rise above Excel. The timer then clears it
        ' so the form doesn't stay pinned.
        Me.TopMost = True 'Set the form to be the very top form
        Dim tTopMost As Timer = New Timer()
        tTopMost.Interval = 1000
        AddHandler tTopMost.Tick, AddressOf tTopMost_Tick
        tTopMost.Enabled = True
    End Sub
    Private Sub tTopMost_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Disabling the timer makes it fire once.
        CType(sender, Timer).Enabled = False
        Me.TopMost = False
        sender = Nothing
    End Sub

    '10:35 AM 4/13/2011 - Add this Sub to raise the cell picker...
    Private Sub btnInsertCellRef_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim appRef = GetExcelApplication("")
            Dim wbCurrent As Excel.Workbook = appRef.ActiveWorkbook
            ' A new selector is made for each pick and discarded after SelectionMade or
            ' UserCancelled.
            rangeSel = New RangeSelector '// Make sure thatwe instantiate it every time we need it.
            '// this will kill a stale reference.  Whenever the object instantiates
            '// it wires up events by declaring the individual handler for each guy.
            rangeSel.UserSelectRange(wbCurrent)
            Me.Visible = False
            appRef = Nothing
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim RetVal As Boolean = ucPublishDirective.Save
            If RetVal = True Then
                mblnAlreadyClosing = True '//We will be closing it.
                Me.Close()
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        mblnAlreadyClosing = True '//We will be closing it.
        Me.Close()
    End Sub

    Private Sub btnTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim appRef = GetExcelApplication("")
            Dim wbCurrent As Excel.Workbook = appRef.ActiveWorkbook
            rangeSel = New RangeSelector '// Make sure thatwe instantiate it every time we need it.
            '// this will kill a stale reference.  Whenever the object instantiates
            '// it wires up events by declaring the individual handler for each guy.
            rangeSel.UserSelectRange(wbCurrent)
            Me.Hide()
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub CellRangeSelectorActivated_Handler()
        Me.WindowState = FormWindowState.Minimized
    End Sub

    Private Sub CellRangeSelectorDeActivated_Handler()
        Me.WindowState = FormWindowState.Normal
    End Sub

    '3:44 PM 4/13/2011 - Convert to relative references 
    Private Sub rangeSel_SelectionMade(ByVal SheetName As String, _
                                       ByVal RangeName As String, _
                                       ByVal RangeFriendlyName As String) Handles rangeSel.SelectionMade

        Try
            ' Sheet "Sales" and friendly name "B2" give "[CELLVALUE(Sales!B2)]".
            Dim TotalName As String = "[CELLVALUE(" & SheetName & "!" & RangeFriendlyName & ")]"

            ' Set to Nothing so that the next pick builds a fresh selector.
            rangeSel.ReleaseForm()
            rangeSel.Dispose()
            rangeSel = Nothing
            ' SelectionMade may arrive off the UI thread, so showing the form runs through Invoke.
            Me.Invoke(New ShowFormThreadSafe(AddressOf ShowForm))
            'We now update the rtwt with an image to represent this.
            ucPublishDirective.EmailDirective.rtwtBodyPublic.InjectTextAtCursorLocationThreadSafe(TotalName) 'Add our little reference to the textbox.
            Application.DoEvents()
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Public Delegate Sub ShowFormThreadSafe()


    Private Sub ShowForm() 'Used for thread safe injection of text into rich textbox.
        Me.Show()
    End Sub

    Private Sub rangeSel_UserCancelled() Handles rangeSel.UserCancelled
        Try
            rangeSel.ReleaseForm()
            rangeSel.Dispose()
            rangeSel = Nothing
            ' Reopens the form modally, so this handler does not return until the form is closed.
            Me.ShowDialog()
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

End Class
'//Originally ported 10:21 AM 8/31/2010
