' Collapses and re-expands a progress panel by animating its height in 10-pixel steps while moving
' its top by the same amount, so the bottom edge stays put and the panel appears to slide down out
' of view and back up. SlideOut records the current height and top before shrinking to zero, and
' SlideIn grows back to that recorded height, so SlideOut must run before SlideIn can show
' anything. The public properties pass straight through to the heading label, status label and
' progress bar.
Imports System.Threading

Friend Class MetroStyleProgressPanel

#Region " Members "   '------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' -1 marks that no height has been recorded yet; a SlideIn before any SlideOut finds Height
    ''' &lt; -1 false, skips the loop and just marks the state as slid in.
    ''' </summary>
    Private mintOrigHeight As Integer = -1

    Friend Enum SlideStates
        SlidedIn = 1
        SlidedOut = 2
    End Enum

#End Region  '--------------------------------------------------------------------------------------------------------------

#Region " Slide State "   '------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Starts at 0, which matches neither enum value, so the first call to either slide method
    ''' always runs.
    ''' </summary>
    Private _SlideState As SlideStates
    Private Property SlideState() As SlideStates
        Get
            Return _SlideState
        End Get
        Set(ByVal Value As SlideStates)
            _SlideState = Value
        End Set
    End Property

    Friend Function GetSlideState() As SlideStates
        Return SlideState
    End Function

    Private Property OrigHeight() As Integer
        Get
            Return mintOrigHeight
        End Get
        Set(ByVal Value As Integer)
            mintOrigHeight = Value
        End Set
    End Property
    Private mintOrigTop As Integer = -1
    Friend Property OrigTop() As Integer
        Get
            Return mintOrigTop
        End Get
        Set(ByVal Value As Integer)
            mintOrigTop = Value
        End Set
    End Property
#End Region  '--------------------------------------------------------------------------------------------------------------

#Region " Properties "   '--------------------------------------------------------------------------------------------------
    Public Property ProgressHeader() As String
        Get
            Return Me.lblProgressHeading.Text
        End Get
        Set(ByVal value As String)
            Me.lblProgressHeading.Text = value
        End Set
    End Property

    Public Property ProgressHeaderTextColor() As Color
        Get
            Return Me.lblProgressHeading.ForeColor
        End Get
        Set(ByVal value As Color)
            Me.lblProgressHeading.ForeColor = value
        End Set
    End Property

    Public Property ProgressPercent() As Integer
        Get
            Return Me.pgbProgress.Value
        End Get
        Set(ByVal value As Integer)
            ' Clamps before assigning: 150 stores 100 and -5 stores 0.
            If value < 0 Then
                Me.pgbProgress.Value = 0
            ElseIf value > 100 Then
                Me.pgbProgress.Value = 100
            Else
                Me.pgbProgress.Value = value
            End If
        End Set
    End Property

    Public Property ProgressStatus() As String
        Get
            Return Me.lblProgressStatus.Text
        End Get
        Set(ByVal value As String)
            Me.lblProgressStatus.Text = value
        End Set
    End Property

    Public Property ProgressStatusTextColor() As Color
        Get
            Return Me.lblProgressStatus.ForeColor
        End Get
        Set(ByVal value As Color)
            Me.lblProgressStatus.ForeColor = value
        End Set
    End Property

    Public Property ProgressStyle() As ProgressBarStyle
        Get
            Return Me.pgbProgress.Style()
        End Get
        Set(ByVal value As ProgressBarStyle)
            Me.pgbProgress.Style = value
        End Set
    End Property
#End Region  '--------------------------------------------------------------------------------------------------------------

#Region " Methods "   '-------------------------------------------------------------------------------------------------
    Public Sub SlideIn()
        If SlideState = SlideStates.SlidedIn Then
            Exit Sub
        End If

        ' Each step pumps messages and sleeps 25 ms on the calling thread so the panel repaints
        ' between steps. From 0 to an original 25: heights 10, then 20, then 20 + 10 > 25, so the
        ' top moves up 5 and the height becomes 25.
        While Me.Height < OrigHeight
            If Me.Height + 10 > OrigHeight Then
                Me.Top -= OrigHeight - Me.Height
                Me.Height = OrigHeight
            Else
                Me.Height += 10
                Me.Top -= 10
            End If
            Application.DoEvents()
            Thread.Sleep(25)
        End While

        SlideState = SlideStates.SlidedIn

    End Sub

    Public Sub SlideOut(Optional ByVal noDoEvents As Boolean = False)
        If SlideState = SlideStates.SlidedOut Then
            Exit Sub
        End If

        ' Recorded before shrinking, this is the height SlideIn later restores.
        OrigHeight = Me.Height
        OrigTop = Me.Top
        While Me.Height > 0
            If Me.Height - 10 < 0 Then
                ' Final partial step: from height 5, the top moves by 10 + (5 - 10) = 5, matching
                ' the height lost, so the total top shift equals the starting height.
                Me.Top += 10 + (Me.Height - 10)
                Me.Height = 0
            Else
                Me.Height -= 10
                Me.Top += 10
            End If
            ' With noDoEvents the whole collapse runs without pausing or repainting, so it takes
            ' effect at once.
            If Not noDoEvents Then
                Application.DoEvents()
                Thread.Sleep(25)
            End If
        End While

        SlideState = SlideStates.SlidedOut

    End Sub
#End Region

End Class
