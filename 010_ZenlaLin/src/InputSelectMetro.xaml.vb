Imports System.Windows.Markup

Partial Public Class InputSelectMetro

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Captions are localised on Load, with the XAML texts as fallbacks.
        lblDescription.Content = GetResValue("SELECT_A_VALUE_INPUTSELECT", "Select a Value")
        btnOK.Content = GetResValue("OK_INPUTSELECT", "OK")
        btnCancel.Content = GetResValue("CANCEL_INPUTSELECT", "Cancel")

    End Sub

End Class
