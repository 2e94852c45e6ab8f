Imports ALXLBIRNDR

Public Class fmWhatIFNew

    ''' <summary>
    ''' True from Load until the first Activated, so the reveal below happens once.
    ''' </summary>
    Private gBlnLoading As Boolean


    Private Sub fmWhatIF_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' The panel is hidden during load and shown on first activation only. Later activations
        ' change nothing.
        If gBlnLoading = True Then
            gBlnLoading = False
            'show the user control in the elementhost
            ElementHost1.Visible = True
            TopMost = True

        End If
    End Sub

    Private Sub fmWhatIF_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Text = ZenlaLin.GetResValue("ZENLALIN_WHATIFANALYZER_TITLE", "What If Analyzer")

        gBlnLoading = True
        'set the visibility to false
        ElementHost1.Visible = False

        'wire the events
        With DirectCast(ElementHost1.Child, WhatIfForms)
            ' The panel's own close, minimize and drag events drive the form, alongside its tool
            ' window border.
            AddHandler .CloseClick, AddressOf wiMain_CloseClick
            AddHandler .MinimizeClick, AddressOf wiMain_MinimizeClick
            AddHandler .ControlMoved, AddressOf wiMain_ControlMoved
        End With

    End Sub

    Private Sub wiMain_CloseClick()
        'Close the form when we click on close btn on the usercontrol
        Me.Close()
    End Sub

    Private Sub wiMain_MinimizeClick()
        'minimize the form when we click on minimize btn on the usercontrol
        Me.WindowState = Windows.Forms.FormWindowState.Minimized
    End Sub

    ''' <summary>
    ''' The grab point stays under the cursor. With the mouse at 500,300 and a grab at 20,10, the
    ''' form goes to 480,290.
    ''' </summary>
    Private Sub wiMain_ControlMoved(ByVal ClickPosition As System.Windows.Point)
        'move the form when we move the usercontrol
        Me.Left = CInt(System.Windows.Forms.Control.MousePosition.X - ClickPosition.X)
        Me.Top = CInt(System.Windows.Forms.Control.MousePosition.Y - ClickPosition.Y)

    End Sub
End Class
