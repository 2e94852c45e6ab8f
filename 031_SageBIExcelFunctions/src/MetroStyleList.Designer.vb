<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MetroStyleList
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
        Me.pnlScrollBar = New System.Windows.Forms.Panel()
        Me.VerticalScrollBar1 = New Global.Sage.BI.ExcelFunctions.MetroStyleVerticalScrollBar()
        Me.pnlContainer = New Global.Sage.BI.ExcelFunctions.MetroStylePanel()
        Me.pnlScrollBar.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlScrollBar
        '
        Me.pnlScrollBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlScrollBar.BackColor = System.Drawing.Color.White
        Me.pnlScrollBar.Controls.Add(Me.VerticalScrollBar1)
        Me.pnlScrollBar.Location = New System.Drawing.Point(223, 0)
        Me.pnlScrollBar.Name = "pnlScrollBar"
        Me.pnlScrollBar.Size = New System.Drawing.Size(18, 197)
        Me.pnlScrollBar.TabIndex = 5
        Me.pnlScrollBar.Visible = False
        '
        'VerticalScrollBar1
        '
        Me.VerticalScrollBar1.BackColor = System.Drawing.Color.White
        Me.VerticalScrollBar1.Location = New System.Drawing.Point(2, 0)
        Me.VerticalScrollBar1.Name = "VerticalScrollBar1"
        Me.VerticalScrollBar1.ScrollBarColor = System.Drawing.Color.Empty
        Me.VerticalScrollBar1.Size = New System.Drawing.Size(14, 37)
        Me.VerticalScrollBar1.TabIndex = 0
        '
        'pnlContainer
        '
        Me.pnlContainer.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlContainer.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.pnlContainer.Location = New System.Drawing.Point(0, 0)
        Me.pnlContainer.Name = "pnlContainer"
        Me.pnlContainer.NoBorder = False
        Me.pnlContainer.Size = New System.Drawing.Size(239, 197)
        Me.pnlContainer.TabIndex = 1
        '
        'MetroStyleList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.pnlScrollBar)
        Me.Controls.Add(Me.pnlContainer)
        Me.Name = "MetroStyleList"
        Me.Size = New System.Drawing.Size(242, 197)
        Me.pnlScrollBar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlContainer As MetroStylePanel
    Friend WithEvents pnlScrollBar As System.Windows.Forms.Panel
    Friend WithEvents VerticalScrollBar1 As MetroStyleVerticalScrollBar
End Class
