<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MetroStyleDropDownPicker
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlSelected = New Global.Sage.BI.ExcelFunctions.MetroStylePanel()
        Me.lblSelectedText = New System.Windows.Forms.Label()
        Me.pnlSelected.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlSelected
        '
        Me.pnlSelected.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnlSelected.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.pnlSelected.Controls.Add(Me.lblSelectedText)
        Me.pnlSelected.Location = New System.Drawing.Point(0, 0)
        Me.pnlSelected.Name = "pnlSelected"
        Me.pnlSelected.NoBorder = False
        Me.pnlSelected.Size = New System.Drawing.Size(113, 30)
        Me.pnlSelected.TabIndex = 0
        '
        'lblSelectedText
        '
        Me.lblSelectedText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lblSelectedText.AutoEllipsis = True
        Me.lblSelectedText.Font = New System.Drawing.Font("Segoe UI", 10.2!)
        Me.lblSelectedText.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblSelectedText.Location = New System.Drawing.Point(4, 5)
        Me.lblSelectedText.Name = "lblSelectedText"
        Me.lblSelectedText.Size = New System.Drawing.Size(108, 20)
        Me.lblSelectedText.TabIndex = 4
        Me.lblSelectedText.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'MetroStyleDropDownPicker
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.pnlSelected)
        Me.Name = "MetroStyleDropDownPicker"
        Me.Size = New System.Drawing.Size(113, 30)
        Me.pnlSelected.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlSelected As Global.Sage.BI.ExcelFunctions.MetroStylePanel
    Friend WithEvents lblSelectedText As System.Windows.Forms.Label

End Class
