<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MetroStyleTreeNode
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
        Me.lblNodeText = New System.Windows.Forms.Label()
        Me.pnlLeftBorder = New System.Windows.Forms.Panel()
        Me.picMinus = New System.Windows.Forms.PictureBox()
        Me.picPlus = New System.Windows.Forms.PictureBox()
        CType(Me.picMinus, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPlus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblNodeText
        '
        Me.lblNodeText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblNodeText.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNodeText.Location = New System.Drawing.Point(22, 3)
        Me.lblNodeText.Name = "lblNodeText"
        Me.lblNodeText.Size = New System.Drawing.Size(146, 22)
        Me.lblNodeText.TabIndex = 0
        Me.lblNodeText.Text = "Text goes here..."
        '
        'pnlLeftBorder
        '
        Me.pnlLeftBorder.BackColor = System.Drawing.Color.Black
        Me.pnlLeftBorder.Location = New System.Drawing.Point(0, 0)
        Me.pnlLeftBorder.Name = "pnlLeftBorder"
        Me.pnlLeftBorder.Size = New System.Drawing.Size(2, 29)
        Me.pnlLeftBorder.TabIndex = 1
        Me.pnlLeftBorder.Visible = False
        '
        'picMinus
        '
        Me.picMinus.Image = My.Resources.Resources.minus
        Me.picMinus.Location = New System.Drawing.Point(6, 7)
        Me.picMinus.Name = "picMinus"
        Me.picMinus.Size = New System.Drawing.Size(14, 14)
        Me.picMinus.TabIndex = 3
        Me.picMinus.TabStop = False
        '
        'picPlus
        '
        Me.picPlus.Image = My.Resources.Resources.plus
        Me.picPlus.Location = New System.Drawing.Point(6, 7)
        Me.picPlus.Name = "picPlus"
        Me.picPlus.Size = New System.Drawing.Size(14, 14)
        Me.picPlus.TabIndex = 2
        Me.picPlus.TabStop = False
        '
        'MetroStyleTreeNode
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.picPlus)
        Me.Controls.Add(Me.picMinus)
        Me.Controls.Add(Me.pnlLeftBorder)
        Me.Controls.Add(Me.lblNodeText)
        Me.Name = "MetroStyleTreeNode"
        Me.Size = New System.Drawing.Size(150, 29)
        CType(Me.picMinus, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPlus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblNodeText As System.Windows.Forms.Label
    Friend WithEvents pnlLeftBorder As System.Windows.Forms.Panel
    Friend WithEvents picPlus As System.Windows.Forms.PictureBox
    Friend WithEvents picMinus As System.Windows.Forms.PictureBox

End Class
