Imports System.Windows

Public Class LoadingAnimation

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' The XAML trigger starts the progress storyboard on this same Loaded event.
    ''' </summary>
    Private Sub userControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtLoading.Text = GetResValue("LOADING_LOADINGANIMATION", "Loading...")
    End Sub
End Class
