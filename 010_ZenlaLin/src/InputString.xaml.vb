' Shows the single-value input dialog and, on load, fills its prompt and OK/Cancel captions from
' resource lookups with English fallbacks.
Partial Public Class InputString

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        lblDescription.Content = GetResValue("ENTER_A_VALUE_INPUTSTRING", "Enter a Value")  'Enter a Value 
        btnOK.Content = GetResValue("OK_INPUTSTRING", "OK") 'OK
        btnCancel.Content = GetResValue("CANCEL_INPUTSTRING", "Cancel") 'Cancel
    End Sub

End Class
