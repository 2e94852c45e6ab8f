Public Class frmScrollableMsgBox
	Public Sub New(title As String, message As String, Optional ByVal OKText As String = "OK", Optional ByVal CANCELText As String = "Cancel", Optional ByVal topText As String = "", Optional ByVal bottomText As String = "", Optional ByVal OKOnly As Boolean = False)
		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Me.Text = title
		Me.txtText.Text = message
		Me.cmdOK.Text = OKText
		Me.cmdCancel.Text = CANCELText
		' With only OK shown, it takes Cancel's place at the right edge.
		If OKOnly Then
			Me.cmdOK.Left = Me.cmdCancel.Left
			Me.cmdCancel.Visible = False
		End If
		Me.lblTopText.Text = topText
		Me.lblBottomText.Text = bottomText
	End Sub

End Class
