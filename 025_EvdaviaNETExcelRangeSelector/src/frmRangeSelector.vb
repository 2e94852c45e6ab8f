' Lets the user pick a cell range in an Excel workbook and reports it back to the caller through
' events. While the form is Active, each selection change in the workbook is turned into an
' address. The plain address goes into the text box Tag and the display version into its Text, and
' Changed is raised. The toggle button flips Active, which raises Activated or DeActivated. The
' completion button raises SelectionMade with both addresses, and closing the form raises
' UserCancelled.
Option Explicit On

Public Class frmRangeSelector
    Public Cancelled As Boolean
    ''' <summary>
    ''' Declared WithEvents so that SheetSelectionChange reaches the handler below; assigning a new
    ''' workbook through the constructor or TheWorkBook moves that handler to the new workbook.
    ''' </summary>
    Private WithEvents moBook As Microsoft.Office.Interop.Excel.Workbook
    ''' <summary>
    ''' A non-empty name limits selection to that sheet and is prefixed to both addresses; empty or
    ''' Nothing accepts any sheet and adds no prefix.
    ''' </summary>
    Private mstrSheetName As String

    Public Parent As System.Windows.Forms.Form
    Public ParentTextBox As System.Windows.Forms.TextBox

    Private meRangeSelectType As eRangeSelectType
    Private mblnDisplayFriendlyNames As Boolean
    ''' <summary>
    ''' True only while this form itself calls Select, so the selection event that call raises is
    ''' skipped instead of handled again.
    ''' </summary>
    Private mblnBypassExcelSelectEvent As Boolean

    Private mblnActive          As Boolean

    Private mblnLocked          As Boolean

    Public Event Changed()
    Public Event Activated()
    Public Event DeActivated()
    Public Event UserCancelled()
    Public Event SelectionMade(ByVal SheetName As String, ByVal RangeName As String, ByVal RangeFriendlyName As String)

    Public Property Locked() As Boolean
        Get
            Return mblnLocked
        End Get
        Set(ByVal value As Boolean)
            Dim oExtender As Object
            mblnLocked = value
            If oExtender IsNot Nothing Then oExtender.Locked = mblnLocked
        End Set
    End Property

    ''' <summary>
    ''' The setter raises Activated or DeActivated on every assignment, even when the value does not
    ''' change.
    ''' </summary>
    Public Property Active() As Boolean
        Get
            Return mblnActive
        End Get
        Set(ByVal value As Boolean)
            mblnActive = value
            If mblnActive Then
                RaiseEvent Activated()
            Else
                RaiseEvent DeActivated()
            End If
        End Set
    End Property

    Public Property SelectRangeType() As eRangeSelectType
        Get
            Return meRangeSelectType
        End Get
        Set(ByVal value As eRangeSelectType)
            meRangeSelectType = value
        End Set
    End Property

    Public WriteOnly Property DisplayFriendlyNames() As Boolean
        Set(ByVal value As Boolean)
            mblnDisplayFriendlyNames = value
        End Set
    End Property

    Public Property TheWorkBook() As Microsoft.Office.Interop.Excel.Workbook
        Get
            Return moBook
        End Get
        Set(ByVal value As Microsoft.Office.Interop.Excel.Workbook)
            moBook = value
        End Set
    End Property

    Public Property WorkSheetName() As String
        Get
            Return mstrSheetName
        End Get
        Set(ByVal value As String)
            mstrSheetName = value
        End Set
    End Property

    ''' <summary>
    ''' The plain address lives in the text box Tag, while the display form lives in its Text;
    ''' setting RangeAddressFriendly also raises Changed through TextChanged.
    ''' </summary>
    Public Property RangeAddress() As String
        Get
            Return txtRange.Tag
        End Get
        Set(ByVal value As String)
            txtRange.Tag = value
        End Set
    End Property


    Public Property RangeAddressFriendly() As String
        Get
            Return txtRange.Text
        End Get
        Set(ByVal value As String)
            txtRange.Text = value
        End Set
    End Property

    Private Sub UserControl_Initialize()
        Dim oExtender As Object
        Dim oContainer As Object
        Active = True
        Locked = True
        oExtender.Left = 0
        oContainer.Left = oExtender.Width
    End Sub

    ''' <summary>
    ''' Runs for every selection change in any sheet of the workbook, but does work only when the
    ''' form is Active and the bypass flag is off.
    ''' </summary>
    Private Sub moBook_SheetSelectionChange1(ByVal Sh As Object, ByVal Target As Microsoft.Office.Interop.Excel.Range) Handles moBook.SheetSelectionChange
        Dim mblnContainsSpaces As Boolean
        Dim mstrRangeAddress As String
        Dim mstrRangeAddressFriendly As String
        Dim msrtSheetName As Object
        Dim mrngTargetRange As Microsoft.Office.Interop.Excel.Range

        On Error GoTo FuncInstruction_Error

        If Not mblnBypassExcelSelectEvent And (mblnActive = True) Then
            If mstrSheetName <> "" AndAlso mstrSheetName <> Sh.Name Then
                MsgBox(String.Format(modLangResource.GetResValue("MSGBOX_SELECTWARNING_MSG", "Select a range from the correct sheet ({0})"), mstrSheetName), MsgBoxStyle.Exclamation, modLangResource.GetResValue("MSGBOX_SELECTWARNING_TITLE", "Select Range"))
                Exit Sub
            End If

            ' Called twice: with False for the address kept in Tag, and with the friendly-names
            ' flag for the text shown to the user.
            mstrRangeAddress = modExcelProcs.GetTypedRangeAddress(Target, meRangeSelectType, False)
            mstrRangeAddressFriendly = modExcelProcs.GetTypedRangeAddress(Target, meRangeSelectType, mblnDisplayFriendlyNames)

            ' In VB, a Nothing string compares equal to "", so this test skips both empty and
            ' unset sheet names.
            If mstrSheetName > "" Then
                ' The Like pattern matches when at least one character is outside letters, digits
                ' and underscore.
                mblnContainsSpaces = (mstrSheetName Like "*[!A-Za-z0-9_]*")

                ' Any character other than a letter, digit or underscore triggers quoting, with
                ' apostrophes doubled. For example, "My Sheet" and A1 become 'My
                ' Sheet'!A1, while "Data" and A1 become Data!A1.
                mstrRangeAddress = IIf(mblnContainsSpaces, "'" & Replace(mstrSheetName, "'", "''") & "'", mstrSheetName) & "!" & mstrRangeAddress
                mstrRangeAddressFriendly = IIf(mblnContainsSpaces, "'" & Replace(mstrSheetName, "'", "''") & "'", mstrSheetName) & "!" & mstrRangeAddressFriendly
            End If

            ' Tag is written before Text because the Text assignment raises Changed through
            ' TextChanged, and listeners should already see the new address then. Changed is
            ' raised again below, so one selection can raise it twice.
            txtRange.Tag = mstrRangeAddress
            txtRange.Text = mstrRangeAddressFriendly

            ' Selecting this range raises SheetSelectionChange again; the bypass flag set around
            ' the call makes that nested event do nothing.
            mrngTargetRange = modExcelProcs.GetTypedRange(Target, meRangeSelectType)
            mblnBypassExcelSelectEvent = True
            mrngTargetRange.Select()
            mblnBypassExcelSelectEvent = False
            mrngTargetRange = Nothing

            RaiseEvent Changed()
        End If

        Exit Sub

' Any error in the handler ends up here and is shown as a message box.
FuncInstruction_Error:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation, msrtSheetName)
    End Sub

    Private Sub RangeSelector_Activated() Handles Me.Activated

    End Sub

    ''' <summary>
    ''' Raised on every close, however the form is closed, including after a selection was
    ''' completed.
    ''' </summary>
    Private Sub frmRangeSelector_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        RaiseEvent UserCancelled()
    End Sub

    ''' <summary>
    ''' Setting Active here raises Activated once the form has loaded.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            AssignBitmapToFormIcon(My.Resources.rangeSelector, Me)
            Me.Active = True
        Catch ex As Exception
            MessageBox.Show("Form_load Error : " & ex.Message)
        End Try
    End Sub

    Private Sub cmdActive_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdActive.Click
        Try
            Me.Active = Not Me.Active
        Catch ex As Exception
            MessageBox.Show("cmdActive_Click Error : " & ex.Message)
        End Try
    End Sub

    Private Sub txtRange_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRange.TextChanged
        Try
            RaiseEvent Changed()
        Catch ex As Exception
            MessageBox.Show("txtRange_TextChanged Error : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The icon is built from a handle taken from the bitmap and then set on the given form.
    ''' </summary>
    Public Sub AssignBitmapToFormIcon(ByVal bmp As Bitmap, ByRef theForm As Form)
        '1) get Hicon from bitmap and create icon
        Dim ico As Icon = Icon.FromHandle(bmp.GetHicon)
        '2) assign the icon to the form icon
        theForm.Icon = ico
        '3) dispose of icon
        ico.Dispose()
        ico = Nothing
    End Sub

    ''' <summary>
    ''' The sheet name comes from the workbook's active sheet at the moment of the click, not from
    ''' WorkSheetName.
    ''' </summary>
    Private Sub btnSelectionComplete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectionComplete.Click
        Dim sheetName As String
        Try
            sheetName = ""
            sheetName = TheWorkBook.ActiveSheet.Name()
            RaiseEvent SelectionMade(sheetName, RangeAddress, RangeAddressFriendly)
            ' Lets pending window messages run after the SelectionMade handlers return.
            Application.DoEvents()
        Catch ex As Exception
            MessageBox.Show("btnSelectionComplete Error : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' InitializeComponent must run first so that txtRange exists before any selection event can
    ''' use it; assigning moBook then connects the selection handler.
    ''' </summary>
    Public Sub New(ByRef TheBook As Microsoft.Office.Interop.Excel.Workbook)
        Me.InitializeComponent()
        Me.moBook = TheBook
    End Sub
End Class
