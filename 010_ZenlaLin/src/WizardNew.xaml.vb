' Menu panel for starting a new layout, where each of its five buttons raises the single
' iMenuChild ButtonClicked event with a fixed command key and an empty custom value, leaving the
' listener to act on the key. On Loaded, the heading and every button label are filled through
' GetResValue, which is given a resource key and an English text.
Imports System.Windows
Imports System.Windows.Controls

Public Class WizardNew
    Implements iMenuChild

    ' Define Interface Event
    Event ButtonClicked(ByVal buttonName As String, ByVal customValue As String) Implements iMenuChild.ButtonClicked

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        ' Listeners tell the buttons apart only by these string literals, so the spelling must
        ' match exactly, for example "CLOSE" in capitals unlike the other keys.
        RaiseEvent ButtonClicked("CLOSE", "")
    End Sub

    Private Sub btnRowColPage_Click(sender As Object, e As RoutedEventArgs) Handles btnRowColPage.Click
        RaiseEvent ButtonClicked("RowColPage", "")
    End Sub

    Private Sub btnSettings_Click(sender As Object, e As RoutedEventArgs) Handles btnSettings.Click
        RaiseEvent ButtonClicked("Settings", "")
    End Sub

    Private Sub btnLayout_Click(sender As Object, e As RoutedEventArgs) Handles btnLayout.Click
        RaiseEvent ButtonClicked("ReportLayout", "")
    End Sub

    Private Sub btnRun_Click(sender As Object, e As RoutedEventArgs) Handles btnRun.Click
        RaiseEvent ButtonClicked("RunReport", "")
    End Sub

    ' Initialisation Event for Interface Implementation, not currently used by this control
    Private Sub InitMenuChild() Implements iMenuChild.InitMenuChild

    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Labels are assigned here on Loaded, replacing whatever text the markup gave them; note
        ' the Run button's text reads Generate Layout.
        tbNewLayout.Text = GetResValue("NEW_LAYOUT_WIZARDNEW", "New Layout")

        btnSettings.Content = GetResValue("GENERAL_SETTINGS_WIZARDNEW", "General Settings")

        btnRowColPage.Content = GetResValue("ROW__COLUMN_PAGE_SETUP_WIZARDNEW", "Row, Column and Page Setup")

        btnLayout.Content = GetResValue("DESIGN_LAYOUT_WIZARDNEW", "Design Layout")

        btnClose.Content = GetResValue("BACK_WIZARDNEW", "Back")

        btnRun.Content = GetResValue("RUN_WIZARDNEW", "Generate Layout")
    End Sub

End Class
