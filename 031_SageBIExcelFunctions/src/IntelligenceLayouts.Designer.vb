<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IntelligenceLayouts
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
        Me.metlstLayouts = New MetroStyleList
        Me.SuspendLayout()
        '
        'metlstLayouts
        '
        Me.metlstLayouts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.metlstLayouts.AutoScroll = True
        Me.metlstLayouts.BackColor = System.Drawing.Color.White
        Me.metlstLayouts.BorderColor = System.Drawing.Color.Empty
        Me.metlstLayouts.GridLines = False
        Me.metlstLayouts.Location = New System.Drawing.Point(3, 3)
        Me.metlstLayouts.Name = "metlstLayouts"
        Me.metlstLayouts.NoBorder = False
        Me.metlstLayouts.RowBackgroundColor = System.Drawing.Color.White
        Me.metlstLayouts.RowBorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.metlstLayouts.RowCount = 0
        Me.metlstLayouts.RowCursor = Nothing
        Me.metlstLayouts.RowHeight = 30
        Me.metlstLayouts.RowMouseHoverColor = System.Drawing.Color.White
        Me.metlstLayouts.RowTextColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.metlstLayouts.ScrollBarColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.metlstLayouts.Size = New System.Drawing.Size(226, 455)
        Me.metlstLayouts.TabIndex = 7
        '
        'IntelligenceLayouts
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.metlstLayouts)
        Me.Name = "IntelligenceLayouts"
        Me.Size = New System.Drawing.Size(234, 457)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents metlstLayouts As MetroStyleList

End Class
