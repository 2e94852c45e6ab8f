' Metro-styled single-value input that sets its prompt and OK/Cancel captions on load; its prompt
' uses a differently ordered resource key.
Partial Public Class InputStringMetro

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        lblDescription.Content = GetResValue("INPUTSTRING_ENTER_A_VALUE", "Enter a Value")  'Enter a Value 
        btnOK.Content = GetResValue("OK_INPUTSTRING", "OK") 'OK
        btnCancel.Content = GetResValue("CANCEL_INPUTSTRING", "Cancel") 'Cancel
    End Sub

End Class
