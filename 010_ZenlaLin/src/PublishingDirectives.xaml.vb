''' <summary>
''' Provides a WPF user control whose captions are set when it loads: the instruction text and the
''' Test, OK and Cancel buttons each come from GetResValue with a key and an English text.
''' </summary>
Public Class PublishingDirectives

    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click

    End Sub

    Private Sub UserControl_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        txtSendSelectedInstructions.Text = GetResValue("SEND_SEL_DIST_INSTR_PUBLISHINGDIRECTIVES", "Send all selected distribution instructions when this workbook is automatically scheduled using a scheduler command.")
        btnTest.Content = GetResValue("TEST_PUBLISHINGDIRECTIVES", "Test")
        btnOK.Content = GetResValue("OK_PUBLISHINGDIRECTIVES", "OK")
        btnCancel.Content = GetResValue("CANCEL_PUBLISHINGDIRECTIVES", "Cancel")
    End Sub

End Class
