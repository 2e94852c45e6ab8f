' A sliding error panel collapses downward to zero height and grows back upward, keeping its
' bottom edge fixed. SlideOut records the full height and top before collapsing, and SlideIn grows
' back to that recorded height, so SlideIn only animates after a SlideOut has run. Both animations
' pump the message loop between 10-pixel steps. After growing, the message box shows a scrollbar
' only when its text would not fit.
Imports System.Runtime.InteropServices

Friend Class MetroStyleNotificationPanel

    Inherits UserControl

    Friend Enum SlideStates
        SlidedIn = 1
        SlidedOut = 2
    End Enum

    Private Declare Function HideCaret Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean

    ''' <summary>
    ''' -1 means no height has been recorded yet; SlideIn's loop condition Height &lt; -1 is then
    ''' false, so the panel is only made visible.
    ''' </summary>
    Private mintOrigHeight As Integer = -1
    Private mintOrigTop As Integer = -1
    ''' <summary>
    ''' Starts at 0, which is neither enum member, so the first call of either slide method passes
    ''' its state check.
    ''' </summary>
    Private _SlideState As SlideStates
    Private mblnSlidingOut As Boolean = False

    Private Sub HideTheCaret()
        ' Hide the text input caret
        HideCaret(txtErrorText.Handle)

    End Sub

    Private Property SlideState As SlideStates
        Get
            Return _SlideState
        End Get
        Set(value As SlideStates)
            _SlideState = value
        End Set
    End Property

    Friend Function GetSlideState() As SlideStates
        Return SlideState

    End Function

    Private Property OrigHeight As Integer
        Get
            Return mintOrigHeight
        End Get
        Set(value As Integer)
            mintOrigHeight = value
        End Set
    End Property

    Friend Property OrigTop As Integer
        Get
            Return mintOrigTop
        End Get
        Set(value As Integer)
            mintOrigTop = value
        End Set
    End Property

    Public Property ErrorHeading As String
        Get
            Return lblErrorHeading.Text
        End Get
        Set(value As String)
            lblErrorHeading.Text = value
        End Set
    End Property

    Public Property ErrorText As String
        Get
            Return txtErrorText.Text
        End Get
        Set(value As String)
            txtErrorText.Text = value
        End Set
    End Property

    Private Sub SetScrollbars()
        Dim intHeight As Integer
        Dim blnNeedScrollbars As Boolean = False

        ' intHeight is the padding taken off width and height: 14 pixels with a 3D border, 10
        ' otherwise.
        If txtErrorText.BorderStyle = BorderStyle.Fixed3D Then intHeight = 14 Else intHeight = 10

        Using g As Graphics = txtErrorText.CreateGraphics
            Dim sizf As SizeF = g.MeasureString(txtErrorText.Text, txtErrorText.Font, txtErrorText.Bounds.Width - intHeight)
            If txtErrorText.Text.EndsWith(Environment.NewLine) Then ' MeasureString does not consider the blank line at the end
                sizf.Height += g.MeasureString("A", txtErrorText.Font).Height
            End If

            ' Example: a measured height of 60.2 rounds up to 61; in a 70-pixel box with a 3D
            ' border the limit is 56, so a vertical scrollbar is shown.
            blnNeedScrollbars = Math.Ceiling(sizf.Height) >= (txtErrorText.Height - intHeight)

            txtErrorText.ScrollBars = If(blnNeedScrollbars, ScrollBars.Vertical, ScrollBars.None)
        End Using

    End Sub

    Public Sub SlideIn()
        If SlideState <> SlideStates.SlidedIn Then

            Me.Visible = True
            Me.BringToFront()

            Do While Me.Height < OrigHeight
                ' Slide me in by 10 pixels
                If Me.Height + 10 > OrigHeight Then
                    ' Example: growing from 0 to 45 steps through 10, 20, 30, 40, then this branch
                    ' moves the top up by the last 5 and sets 45.
                    Me.Top = Me.Top - (OrigHeight - Me.Height)
                    Me.Height = OrigHeight
                Else
                    Me.Height = Me.Height + 10
                    Me.Top = Me.Top - 10
                End If

                Application.DoEvents()
                Threading.Thread.Sleep(25)
            Loop

            SetScrollbars()

            SlideState = SlideStates.SlidedIn
        End If

    End Sub

    Public Sub SlideOut(Optional ByVal noDoEvents As Boolean = False)
        ' mblnSlidingOut blocks re-entry while DoEvents lets a second close click run during the
        ' animation.
        If SlideState <> SlideStates.SlidedOut AndAlso Not mblnSlidingOut Then
            mblnSlidingOut = True

            OrigHeight = Me.Height
            OrigTop = Me.Top

            Do While Me.Height > 0
                ' Slide me out by 10 pixels
                If Me.Height - 10 < 0 Then
                    ' The top moves down by the remaining height, so the total top shift equals
                    ' the starting height; from 45 the steps are 35, 25, 15, 5, then 0.
                    Me.Top = Me.Top + (10 + (Me.Height - 10))
                    Me.Height = 0
                Else
                    Me.Height = Me.Height - 10
                    Me.Top = Me.Top + 10
                End If

                ' With noDoEvents the collapse runs without pauses or repaints in between.
                If Not noDoEvents Then
                    Application.DoEvents()
                    Threading.Thread.Sleep(25)
                End If
            Loop

            SlideState = SlideStates.SlidedOut
            mblnSlidingOut = False
        End If


    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        SlideOut()

    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles pbX.Click
        SlideOut()
    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub txtErrorText_GotFocus(sender As Object, e As EventArgs) Handles txtErrorText.GotFocus
        ' The caret is hidden each time the message box gains focus.
        HideTheCaret()

    End Sub

    Private Sub pbX_MouseEnter(sender As Object, e As EventArgs) Handles pbX.MouseEnter
        ' Set this to the darker X
        Dim imgOld As Image = pbX.Image
        pbX.Image = My.Resources.greyX
        ' The replaced image is disposed after the swap, releasing the previous bitmap on each
        ' hover change.
        If imgOld IsNot Nothing Then imgOld.Dispose()
    End Sub

    Private Sub pbX_MouseLeave(sender As Object, e As EventArgs) Handles pbX.MouseLeave
        ' Set this to the lighter X
        Dim imgOld As Image = pbX.Image
        pbX.Image = My.Resources.lightGreyX
        If imgOld IsNot Nothing Then imgOld.Dispose()
    End Sub

End Class
