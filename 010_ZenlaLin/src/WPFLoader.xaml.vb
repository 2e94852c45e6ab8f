' On load, fills the loading label from the resource string, with "Loading..." as the default.
Imports System.Windows

Partial Public Class WPFLoader
    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        lblLoading.Content = modResource.GetResValue("LOADING_WPFLOADER", "Loading...")
    End Sub
End Class
