Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation

''' <summary>
''' The front face shows ContentFront and the right face shows ContentSide. The Tag on
''' contentPresenter2 holds the state: empty or Nothing when idle, "SPUN" when hovered or released,
''' and "CLICKED" while spinning.
''' </summary>
Public Class CubeButton
    Implements System.ComponentModel.INotifyPropertyChanged

    Dim gStrContentFront As String
    Public Property ContentFront() As String
        Get
            Return gStrContentFront
        End Get
        Set(value As String)
            gStrContentFront = value
            ' This writes straight into the face presenter, so it must run after
            ' InitializeComponent. Before that call, contentPresenter2 is Nothing.
            contentPresenter2.Content = value
        End Set
    End Property

    Dim gStrContentSide As String
    Public Property ContentSide() As String
        Get
            Return gStrContentSide
        End Get
        Set(value As String)
            gStrContentSide = value
            contentPresenter5.Content = value
        End Set
    End Property

    Dim gSBHoverCube As Storyboard

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ContentFront = ""
        ContentSide = ""

        ' Completed is attached once here, so every run of HoverCube re-enters
        ' gSBHoverCube_Completed. That handler restarts the spin while the state is CLICKED.
        gSBHoverCube = CType(FindResource("HoverCube"), Storyboard)
        AddHandler gSBHoverCube.Completed, AddressOf gSBHoverCube_Completed
    End Sub

    Private Sub CubeButton_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown

        ' An unset Tag compares as an empty string, so the first click takes the Else branch. A
        ' second click sets the state to SPUN, which stops the spin restarting and lets MouseLeave
        ' turn the cube back.
        If contentPresenter2.Tag = "CLICKED" Then
            'set the pages back to blue background (because foreground is set... cant easily get it back if set to transparent)
            border1.Background = CType(Resources("CubeFaceBackground"), Brush)
            border2.Background = CType(Resources("CubeFaceBackground"), Brush)
            border3.Background = CType(Resources("CubeFaceBackground"), Brush)
            border4.Background = CType(Resources("CubeFaceBackground"), Brush)
            border5.Background = CType(Resources("CubeFaceBackground"), Brush)
            border6.Background = CType(Resources("CubeFaceBackground"), Brush)

            'hide the ellipseGlow
            ellipseGlow.Visibility = Windows.Visibility.Hidden

            'recoolor the text so that it pops out
            Dim BrushConverter As BrushConverter = New BrushConverter()
            Dim theBrush As Brush = CType(BrushConverter.ConvertFrom("#FF292929"), Brush)
            Foreground = theBrush

            'tag the object so it is known that the animation has happened
            contentPresenter2.Tag = "SPUN"

        Else

            'set the pages to a nicer darker version of the blue for better contrast
            border1.Background = CType(Resources("CubeFaceBackgroundBlue"), Brush)
            border2.Background = CType(Resources("CubeFaceBackgroundBlue"), Brush)
            border3.Background = CType(Resources("CubeFaceBackgroundBlue"), Brush)
            border4.Background = CType(Resources("CubeFaceBackgroundBlue"), Brush)
            border5.Background = CType(Resources("CubeFaceBackgroundBlue"), Brush)
            border6.Background = CType(Resources("CubeFaceBackgroundBlue"), Brush)

            'unhide using the ellipseGlow
            ellipseGlow.Visibility = Windows.Visibility.Visible

            'start the spin process
            gSBHoverCube.Begin(CType(Me, FrameworkElement))

            'recolor the text so that it WONT pop out (at least not enough to hide the glow, if it does it screws with the shape)
            Foreground = Brushes.WhiteSmoke

            'tag it so we know what its doing
            contentPresenter2.Tag = "CLICKED"
        End If
    End Sub

    ''' <summary>
    ''' a handler for when the spin effect has ended
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub gSBHoverCube_Completed()

        'basically, only step in here when the mouse is hovering over the object, and its not clicked
        If contentPresenter2.Tag = "CLICKED" Then
            'sneaky, but this effectively keeps it hovering spinning until clicked away from
            gSBHoverCube.Begin(CType(Me, FrameworkElement))

        End If

    End Sub

    ''' <summary>
    ''' While CLICKED, ToPurple is skipped so the spin keeps control of the rotation angle.
    ''' </summary>
    Private Sub CubeButton_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        'dont animate the web ones that are clicked
        If Not contentPresenter2.Tag = "CLICKED" Then
            'set the animation speed ratio to be twice the regular speed
            Dim oSB As Storyboard = CType(FindResource("ToPurple"), Storyboard)
            ' A speed ratio of 2 makes the 1-second ToPurple take 0.5 s. The rotation to -90
            ' degrees brings the side face to the front.
            oSB.SpeedRatio = 2
            oSB.Begin(CType(Me, FrameworkElement))
            'tag the object so it is known that the animation has happened
            contentPresenter2.Tag = "SPUN"
        End If
    End Sub

    Private Sub CubeButton_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        ' Only a hovered, unclicked cube turns back. A clicked cube keeps spinning after the
        ' pointer leaves, until it is clicked again.
        If contentPresenter2.Tag = "SPUN" Then
            'set the animation speed ratio to be one and a half times the regular speed
            Dim oSB As Storyboard = CType(FindResource("ToFrontQuick"), Storyboard)
            ' A speed ratio of 1.5 makes the 1-second ToFrontQuick take about 0.67 s.
            oSB.SpeedRatio = 1.5
            oSB.Begin(CType(Me, FrameworkElement))
            'tag the object so it is known that the animation has finished
            contentPresenter2.Tag = ""
        End If
    End Sub

#Region "INotifyPropertyChanged"

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

End Class
