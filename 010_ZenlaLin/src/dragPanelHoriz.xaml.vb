' Code-behind for a clickable panel user control with a hand cursor. Text, RawData, TextColor and
' BackgroundColor are dependency properties so XAML can bind and style them; their wrappers only
' forward to GetValue and SetValue. PanelSelected switches between a shadowed, black-bordered look
' and a plain gray one. MetroMode is read once, on Loaded, to square rectFill's corners.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class dragPanelHoriz

    Inherits System.Windows.Controls.UserControl

    Private _PanelSelected As Boolean
    Private _MetroMode As Boolean

    ''' <summary>
    ''' Registered without metadata, so each value starts as Nothing. Bindings and styles set values
    ''' through SetValue without calling the CLR wrappers below, so any code added to a wrapper
    ''' would not run for them.
    ''' </summary>
    Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.Register("Text",
                  GetType(String), GetType(dragPanelHoriz))

    Public Shared ReadOnly RawDataProperty As DependencyProperty = DependencyProperty.Register("RawData",
                  GetType(String), GetType(dragPanelHoriz))

    Public Shared ReadOnly TextColorProperty As DependencyProperty = DependencyProperty.Register("TextColor",
                  GetType(Brush), GetType(dragPanelHoriz))

    Public Shared ReadOnly BackgroundColorProperty As DependencyProperty = DependencyProperty.Register("BackgroundColor",
                  GetType(Brush), GetType(dragPanelHoriz))


    Public Property Text() As String
        Get
            Return Me.GetValue(TextProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(TextProperty, value)
        End Set
    End Property

    Public Property RawData() As String
        Get
            Return Me.GetValue(RawDataProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(RawDataProperty, value)
        End Set
    End Property

    Public Property TextColor() As Brush
        Get
            Return Me.GetValue(TextColorProperty)
        End Get
        Set(ByVal value As Brush)
            Me.SetValue(TextColorProperty, value)
        End Set
    End Property

    Public Property BackgroundColor() As Brush
        Get
            Return Me.GetValue(BackgroundColorProperty)
        End Get
        Set(ByVal value As Brush)
            Me.SetValue(BackgroundColorProperty, value)
        End Set
    End Property

    Public Property PanelSelected As Boolean
        Get
            Return Me._PanelSelected
        End Get
        Set(ByVal value As Boolean)
            ' The look is reapplied on every assignment, even when the value is unchanged.
            Me._PanelSelected = value
            ToggleSelected(value)
        End Set
    End Property

    Public Property MetroMode As Boolean
        Get
            Return Me._MetroMode
        End Get
        Set(ByVal value As Boolean)
            Me._MetroMode = value
        End Set
    End Property

    Private Sub ToggleSelected(Selected As Boolean)
        If Selected Then
            ' ShadowDepth 0 keeps the shadow centred, giving an 8-unit black glow on every side,
            ' so Direction has no visible effect.
            Dim efEffect As New System.Windows.Media.Effects.DropShadowEffect()
            efEffect.Direction = 0
            efEffect.ShadowDepth = 0
            efEffect.BlurRadius = 8
            efEffect.Color = System.Windows.Media.Colors.Black
            Me.Effect = efEffect
            Me.BorderBrush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black)
            Me.rectFill.StrokeThickness = 1.5
        Else
            ' Removing the effect and restoring the gray border and 1.0 stroke returns the panel
            ' to its unselected look.
            Me.Effect = Nothing
            Me.BorderBrush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Gray)
            Me.rectFill.StrokeThickness = 1.0
        End If
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Cursor = Windows.Input.Cursors.Hand

        ' Sets the default before XAML or callers change it; a True value must arrive before
        ' Loaded to take effect.
        Me.MetroMode = False

    End Sub

    Private Sub dragPanel_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' MetroMode is checked only here, so changing it after load does nothing, and False leaves
        ' rectFill's radii as set in XAML.
        If Me.MetroMode = True Then
            Me.rectFill.RadiusX = 0
            Me.rectFill.RadiusY = 0
        End If

    End Sub

End Class
