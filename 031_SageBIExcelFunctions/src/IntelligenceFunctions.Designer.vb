<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IntelligenceFunctions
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
        Me.metlstFunctions = New MetroStyleList
        Me.SuspendLayout()
        '
        'metlstFunctions
        '
        Me.metlstFunctions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.metlstFunctions.AutoScroll = True
        Me.metlstFunctions.BackColor = System.Drawing.Color.White
        Me.metlstFunctions.BorderColor = System.Drawing.Color.Empty
        Me.metlstFunctions.GridLines = False
        Me.metlstFunctions.Location = New System.Drawing.Point(2, 3)
        Me.metlstFunctions.Name = "metlstFunctions"
        Me.metlstFunctions.NoBorder = False
        Me.metlstFunctions.RowBackgroundColor = System.Drawing.Color.White
        Me.metlstFunctions.RowBorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.metlstFunctions.RowCount = 0
        Me.metlstFunctions.RowCursor = Nothing
        Me.metlstFunctions.RowHeight = 30
        Me.metlstFunctions.RowMouseHoverColor = System.Drawing.Color.White
        Me.metlstFunctions.RowTextColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.metlstFunctions.ScrollBarColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.metlstFunctions.Size = New System.Drawing.Size(227, 455)
        Me.metlstFunctions.TabIndex = 8
        '
        'IntelligenceFunctions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.metlstFunctions)
        Me.Name = "IntelligenceFunctions"
        Me.Size = New System.Drawing.Size(234, 457)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents metlstFunctions As MetroStyleList
End Class
