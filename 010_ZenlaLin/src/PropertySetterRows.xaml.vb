' Provides a simpler WPF user control that shows a title and a value with Set, Clear and Close
' buttons, each of which only raises an event for the host. It has no filter list. The host calls
' InitPropertySetter to fill the fields and can switch off Clear, then uses SetTextboxValue for
' later updates.
Imports System.Windows.Controls

Partial Public Class PropertySetterRows

    Public Event CloseClick()
    Public Event SetClick(ByVal sender As Object)
    Public Event ClearClick(ByVal sender As PropertySetterRows)

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub btnClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        RaiseEvent CloseClick()
    End Sub

    Public Sub InitPropertySetter(Title As String, InitialValue As String, Optional DisableClear As Boolean = False)
        lblTitle.Content = Title
        txtValue.Text = InitialValue
        ' A False argument leaves Clear in whatever state it already has; it is not enabled again
        ' here.
        If DisableClear Then
            btnClear.IsEnabled = False
        End If
    End Sub

    Public Sub SetTextboxValue(value As String)
        txtValue.Text = value
    End Sub

    Public Sub CloseMe()
        RaiseEvent CloseClick()
    End Sub

    Private Sub btnSet_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSet.Click
        ' Passing Me lets one handler tell apart several instances of this control.
        RaiseEvent SetClick(Me)
    End Sub

    Private Sub btnClear_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnClear.Click
        RaiseEvent ClearClick(Me)
    End Sub

    Private Sub UserControl_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        btnSet.Content = GetResValue("SELECT_PROPERTYSETTERROWS", "Select")
        btnClear.Content = GetResValue("CLEAR_PROPERTYSETTERROWS", "Clear")
    End Sub


End Class
