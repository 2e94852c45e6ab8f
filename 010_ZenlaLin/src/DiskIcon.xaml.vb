' While ShowTooltip is true, a click adds a label at the pointer to LayoutRoot and grows its width
' from 0 to 205 over 0.5 s. When the growth ends, LabelShown starts a 1.5-second timer, and its
' tick fades the label out over 0.5 s. The timer's Tag "ON" blocks new clicks from the click until
' the tick. LayoutRoot.Tag holds the child index that the tick uses to find the label.
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows
Imports System.Windows.Controls

Public Class DiskIcon
    ''' <summary>
    ''' The timer is created lazily and its Tag serves as a busy flag. LabelShown replaces it with a
    ''' fresh timer.
    ''' </summary>
    Private dtCloser As System.Windows.Threading.DispatcherTimer

    Private Const LabelMessage As String = "Thank you for using Evdavia!"
    Private Const LabelWidth As Double = 205
    Private Const LabelShowHideTime As Double = 0.5
    Private Const LabelDisplayTime As Double = 1.5

    Private gBlnShowTooltip As Boolean

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        gBlnShowTooltip = True

    End Sub

    ''' <summary>
    ''' When this is False, clicks add no label. A label that is already showing still finishes its
    ''' cycle.
    ''' </summary>
    Public Property ShowTooltip() As Boolean
        Get
            Return gBlnShowTooltip
        End Get
        Set(value As Boolean)
            gBlnShowTooltip = value
        End Set
    End Property

    Private Sub DiskIcon_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If gBlnShowTooltip = False Then
            Exit Sub
        End If

        ' Tag "ON" means a message is growing or shown and has not started fading yet, so clicks
        ' are ignored until the tick clears it.
        If IsNothing(dtCloser) = False Then
            If dtCloser.Tag = "ON" Then
                Exit Sub
            End If
        End If
        ' On the first click this timer only carries the Tag. It is never started, and LabelShown
        ' replaces it.
        If IsNothing(dtCloser) Then dtCloser = New System.Windows.Threading.DispatcherTimer()
        dtCloser.Tag = "ON"

        Dim MouseAt As Point
        MouseAt = Mouse.GetPosition(Me)

        Dim lb As New Controls.Label()
        lb.Width = 0
        ' The label is placed 10 px right of the pointer. For example, a click at (40, 20) puts it
        ' at (50, 20).
        lb.SetValue(Canvas.LeftProperty, MouseAt.X + 10)
        lb.SetValue(Canvas.TopProperty, MouseAt.Y)

        lb.Content = LabelMessage

        Dim bordercolor As Color
        Dim backgroundcolor As Color

        lb.BorderThickness = New Thickness(1)

        backgroundcolor = Color.FromArgb(200, 3, 110, 165)
        bordercolor = Color.FromArgb(200, 89, 164, 201)

        lb.Background = New SolidColorBrush(backgroundcolor)
        lb.BorderBrush = New SolidColorBrush(bordercolor)

        lb.Foreground = Brushes.White
        lb.FontFamily = New System.Windows.Media.FontFamily("./Fonts/#Calibri")
        lb.FontSize = 14

        ' Children.Add returns the new child's index. Faded labels remain in Children, so later
        ' labels get higher indices.
        Me.LayoutRoot.Tag = Me.LayoutRoot.Children.Add(lb)

        ' With only a target value given, the animation starts from the label's current width of
        ' 0.
        Dim da As DoubleAnimation = New DoubleAnimation(LabelWidth, TimeSpan.FromSeconds(LabelShowHideTime))
        AddHandler da.Completed, AddressOf LabelShown

        lb.BeginAnimation(Controls.Label.WidthProperty, da)

    End Sub

    Private Sub LabelShown()
        ' A new timer replaces the old one. Its Tag is set again here, so clicks stay blocked.
        dtCloser = New System.Windows.Threading.DispatcherTimer()
        dtCloser.Interval = TimeSpan.FromSeconds(LabelDisplayTime)
        AddHandler dtCloser.Tick, AddressOf dtCloser_Tick
        dtCloser.Tag = "ON"
        dtCloser.Start()
    End Sub

    Private Sub dtCloser_Tick()
        ' Stopping the timer makes it tick only once. Clearing the Tag lets clicks through again
        ' as soon as the fade begins.
        dtCloser.Stop()
        dtCloser.Tag = ""


        Dim idx As Integer = Me.LayoutRoot.Tag
        Dim lb As Controls.Label = Me.LayoutRoot.Children(idx)
        Dim da As DoubleAnimation = New DoubleAnimation(0, TimeSpan.FromSeconds(LabelShowHideTime))
        ' The fade takes opacity to 0, but the label stays in LayoutRoot, unseen.
        lb.BeginAnimation(Controls.Label.OpacityProperty, da)
    End Sub

End Class
