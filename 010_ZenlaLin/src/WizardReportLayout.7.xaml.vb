' Handles panel removal from the drag-and-drop host. Both handlers first close any open grouping
' borders. They then uncheck the toggle button that matches each removed panel and pass it to
' ClickToggleButton, and finally clear the info text. Spacer panels have no matching button, so
' they are removed from the host directly.
Imports Sage.BI.Data.BI.Interfaces.Interfaces
Imports Sage.BI.Common.Extensions
Imports System.Windows.Threading
Imports System.Windows.Controls.Primitives
Imports Evdavia.NET.Integration.Interfaces

Partial Public Class WizardReportLayout
    Inherits System.Windows.Controls.UserControl
    Implements iMenuChild

#Region "D&D"

    Private Sub ddcvHostRows_PanelRemoved(ByRef Panel As dragPanelHoriz)

        If Me.btnGrouping.Tag <> "" Then
            CloseBorderGrouping()
        End If

        If Me.btnQuarters.Tag <> "" Then
            CloseBorderGroupingQ()
        End If

        Dim PanelName = Panel.Name
        Dim ToggleButtonType As String = Panel.Tag

        If PanelName.Contains("ddPanelSp___Spacer") Then
            'this doesn't have a matching group, it's a spacer

            Me.ddcHost.RemovePanel(PanelName)

        Else

            ' The panel's Tag names the toggle-button type, which selects both the list box to
            ' scan and how the button is found in each item. A button matches when its Tag equals
            ' the panel Name, and the scan stops at the first match.
            For Each DPHItem In GetListBox(ToggleButtonType).Items
                Dim tb As ToggleButton = GetToggleButton(DPHItem, ToggleButtonType)
                If Not IsNothing(tb) Then
                    If CStr(tb.Tag) = PanelName Then
                        tb.IsChecked = False
                        ClickToggleButton(tb, ToggleButtonType)
                        Exit For
                    End If
                End If
            Next

        End If

        Me.txtInfo.Text = ""

    End Sub

    Private Sub ddcvHostRows_RemoveAllPanels()

        If Me.btnGrouping.Tag <> "" Then
            CloseBorderGrouping()
        End If

        If Me.btnQuarters.Tag <> "" Then
            CloseBorderGroupingQ()
        End If

        ' Only checked buttons in the row data and row custom lists are unchecked and passed to
        ' ClickToggleButton.
        For Each DPHItem In lstRowDataItems.Items
            Dim tb As ToggleButton = GetToggleButton(DPHItem, "RowGroup")
            If Not IsNothing(tb) Then
                If tb.IsChecked Then
                    tb.IsChecked = False
                    ClickToggleButton(tb, "RowGroup")
                End If
            End If
        Next

        For Each DPHItem In lstRowCustomItems.Items
            Dim tb As ToggleButton = GetToggleButton(DPHItem, "RowGroupCustom")
            If Not IsNothing(tb) Then
                If tb.IsChecked Then
                    tb.IsChecked = False
                    ClickToggleButton(tb, "RowGroupCustom")
                End If
            End If
        Next

        Me.txtInfo.Text = ""

    End Sub


#End Region

End Class
