' WPF control code-behind that sets its label and OK/Cancel captions from localized resource text
' with English defaults once loaded, and exposes its data context as a cInputCheckTest.
Imports System.Windows.Controls

Partial Public Class InputCheckTest
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property DataSource() As cInputCheckTest
        Get
            ' CType fails if the layout root's data context holds another type; an unset data
            ' context yields Nothing.
            Return CType(LayoutRoot.DataContext, cInputCheckTest)
        End Get
    End Property

    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles UserControl.Loaded



        Me.lblDescription.Content = modLangResource.GetResValue("SELECT_A_VALUE_INPUTCHECKTEST", "Select a Value")
        Me.btnOK.Content = modLangResource.GetResValue("OK_INPUTCHECKTEST", "OK")
        Me.btnCancel.Content = modLangResource.GetResValue("CANCEL_INPUTCHECKTEST", "Cancel")
    End Sub


End Class
