' Plays storyboards from the control's resources. The "HoverCube" storyboard is looked up once
' when the control is built, and its Completed handler restarts it, so once it has begun it
' repeats. A mouse press on the control plays "ToPurple" at double speed.
Imports System.ComponentModel
Imports System.Windows.Media.Animation
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Public Class CubeLogo
    Implements INotifyPropertyChanged
    Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private gSBHoverCube As Storyboard
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' FindResource throws if the key is missing. The storyboard is kept in a field so that the
        ' Completed handler restarts this same instance.
        gSBHoverCube = Me.FindResource("HoverCube")
        AddHandler gSBHoverCube.Completed, AddressOf gSBHoverCube_Completed

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Private Sub CubeButton_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown

        Dim sb As Storyboard = Me.FindResource("ToPurple")
        ' A SpeedRatio of 2 halves the playing time, so a 1-second timeline ends after 0.5
        ' seconds.
        sb.SpeedRatio = 2
        sb.Begin(Me)

        Exit Sub
    End Sub
    ''' <summary>
    ''' Starting the storyboard again each time it completes makes it loop.
    ''' </summary>
    Private Sub gSBHoverCube_Completed()
        gSBHoverCube.Begin(Me)
    End Sub
    Private Sub CubeButton_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter

    End Sub
    Private Sub CubeButton_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave

    End Sub

End Class
