' Shows an error heading and message in a panel that slides open upward and collapses downward,
' keeping its bottom edge fixed while its height changes. SlideOut records the current height and
' top before collapsing, and SlideIn grows back to that recorded height, so a panel that has never
' been slid out only becomes visible when slid in. Both animations pump the message loop between
' steps, and a flag stops a second SlideOut from starting while one is running. After sliding in,
' the text box gets a vertical scroll bar only if the wrapped message is too tall to fit.
Imports System.Runtime.InteropServices
Imports System.Threading
Friend Class MetroStyleErrorPanel
    <DllImport("user32.dll")> _
    Private Shared Function HideCaret(ByVal hWnd As IntPtr) As Boolean
    End Function

#Region "Methods"
    ''' <summary>
    ''' Calls the Win32 HideCaret on the text box's window handle so no blinking caret appears in
    ''' the message text.
    ''' </summary>
    Private Sub HideTheCaret()
        HideCaret(txtErrorText.Handle)
    End Sub

#End Region 'Methods

#Region "Properties"
    ''' <summary>
    ''' Starts as 0, which is neither enum value, so the first SlideIn or SlideOut is not skipped by
    ''' its early-exit check.
    ''' </summary>
    Private Property SlideState() As SlideStates
    Private mblnSlidingOut As Boolean

    Friend Function GetSlideState() As SlideStates
        Return SlideState
    End Function

    ''' <summary>
    ''' -1 until the first SlideOut records a real height; a SlideIn before then runs no growth
    ''' steps, because no height is less than -1.
    ''' </summary>
    Private Property OrigHeight() As Integer = -1
    ''' <summary>
    ''' Written only by SlideOut, together with OrigHeight.
    ''' </summary>
    Friend Property OrigTop() As Integer = -1
    Public Property ErrorHeading() As String
        Get
            Return lblErrorHeading.Text
        End Get
        Set(value As String)
            lblErrorHeading.Text = value
        End Set
    End Property

    '************************************
    Public Property ErrorText() As String
        Get
            Return txtErrorText.Text
        End Get
        Set(value As String)
            txtErrorText.Text = value
        End Set
    End Property
#End Region 'Properties

    ''' <summary>
    ''' The text is measured wrapped to the box width minus an allowance for the border (14 pixels
    ''' for Fixed3D, 10 otherwise). A vertical scroll bar is shown when the rounded-up height
    ''' reaches the box height minus that allowance. Example: a Fixed3D box 100 high gives a
    ''' threshold of 86, so a measured height of 85.2 rounds up to 86 and shows the bar.
    ''' </summary>
    Private Sub SetScrollbars()
        Dim FUDGE_FACTOR As Integer = If(txtErrorText.BorderStyle = BorderStyle.Fixed3D, 14, 10)
        Dim strText As String = txtErrorText.Text
        Using g As Graphics = txtErrorText.CreateGraphics()
            Dim s As SizeF = g.MeasureString(txtErrorText.Text, txtErrorText.Font, txtErrorText.Bounds.Width - FUDGE_FACTOR)
            'we need to test the last character of the text being null since it messes up the text box's height when displaying it (the last line of text is cut off)...
            If strText.EndsWith(Environment.NewLine) Then s.Height += g.MeasureString("A", txtErrorText.Font).Height
            Dim bScrollBarNeeded As Boolean = (Math.Ceiling(CDbl(s.Height)) >= txtErrorText.Height - FUDGE_FACTOR)
            txtErrorText.ScrollBars = If(bScrollBarNeeded, ScrollBars.Vertical, ScrollBars.None)
        End Using
    End Sub
#Region "Methods"

    ''' <summary>
    ''' Grows 10 pixels every 25 ms and moves Top up by the same amount. The last partial step grows
    ''' and moves Top by the remainder; from 0 to 132 that is 13 full steps, then one step to 132.
    ''' </summary>
    Public Sub SlideIn()
        ' Already open: the panel is left as it is.
        If SlideState = SlideStates.SlidedIn Then
            Exit Sub
        End If
        Me.Visible = True
        Me.BringToFront()

        Do While Me.Height < OrigHeight
            If Me.Height + 10 > OrigHeight Then
                Me.Top -= OrigHeight - Me.Height
                Me.Height = OrigHeight
            Else
                Me.Height += 10
                Me.Top -= 10
            End If
            ' DoEvents lets each step repaint before the 25 ms pause.
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(25)
        Loop
        ' Runs after the final height is reached, because the scroll bar decision depends on the
        ' text box's final size.
        SetScrollbars()
        SlideState = SlideStates.SlidedIn
    End Sub

    Public Sub SlideOut(Optional noDoEvents As Boolean = False)
        ' The flag matters because DoEvents inside the loop can deliver another close click while
        ' the collapse is still running.
        If SlideState = SlideStates.SlidedOut OrElse mblnSlidingOut Then
            Exit Sub
        End If
        mblnSlidingOut = True
        ' Captured before shrinking so SlideIn can restore exactly this height.
        OrigHeight = Me.Height
        OrigTop = Me.Top
        Do While Me.Height > 0
            ' Moving Top down by the amount removed keeps the bottom edge fixed. Example: from
            ' height 25 the steps give 15 and 5, then 10 + (5 - 10) = 5 is added to Top and the
            ' height becomes 0.
            If Me.Height - 10 < 0 Then
                Me.Top += 10 + (Me.Height - 10)
                Me.Height = 0
            Else
                Me.Height -= 10
                Me.Top += 10
            End If
            ' With noDoEvents the panel collapses at once, with no repaint or pause between steps.
            If Not noDoEvents Then
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(25)
            End If
        Loop
        SlideState = SlideStates.SlidedOut
        mblnSlidingOut = False
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        SlideOut()
    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles pbX.Click 'close button removed - use the X instead.
        SlideOut()
    End Sub

#End Region 'Methods


    Friend Enum SlideStates
        SlidedIn = 1
        SlidedOut = 2
    End Enum
#Region "Constructors"
    Public Sub New()
        InitializeComponent()
    End Sub

#End Region 'Constructors


    Private Sub txtErrorText_GotFocus(sender As Object, e As EventArgs) Handles txtErrorText.GotFocus
        Me.HideTheCaret()
    End Sub


    Private Sub pbX_MouseEnter(sender As Object, e As EventArgs) Handles pbX.MouseEnter
        Dim imgOld As Image = pbX.Image
        ' The replaced image is disposed only after the new one has been assigned, so the picture
        ' box never shows a disposed image.
        pbX.Image = My.Resources.greyX
        If imgOld IsNot Nothing Then imgOld.Dispose()
    End Sub

    Private Sub pbX_MouseLeave(sender As Object, e As EventArgs) Handles pbX.MouseLeave
        Dim imgOld As Image = pbX.Image
        pbX.Image = My.Resources.lightGreyX
        If imgOld IsNot Nothing Then imgOld.Dispose()
    End Sub
End Class 'MetroStyleErrorPanel
