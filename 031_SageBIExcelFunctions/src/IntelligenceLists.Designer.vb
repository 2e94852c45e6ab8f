<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IntelligenceLists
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
        Me.metlstLists = New MetroStyleList
        Me.SuspendLayout()
        '
        'metlstLists
        '
        Me.metlstLists.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.metlstLists.AutoScroll = True
        Me.metlstLists.BackColor = System.Drawing.Color.White
        Me.metlstLists.BorderColor = System.Drawing.Color.Empty
        Me.metlstLists.GridLines = False
        Me.metlstLists.Location = New System.Drawing.Point(3, 3)
        Me.metlstLists.Name = "metlstLists"
        Me.metlstLists.NoBorder = False
        Me.metlstLists.RowBackgroundColor = System.Drawing.Color.White
        Me.metlstLists.RowBorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.metlstLists.RowCount = 0
        Me.metlstLists.RowCursor = Nothing
        Me.metlstLists.RowHeight = 30
        Me.metlstLists.RowMouseHoverColor = System.Drawing.Color.White
        Me.metlstLists.RowTextColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.metlstLists.ScrollBarColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.metlstLists.Size = New System.Drawing.Size(226, 455)
        Me.metlstLists.TabIndex = 7
        '
        'IntelligenceLists
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.metlstLists)
        Me.Name = "IntelligenceLists"
        Me.Size = New System.Drawing.Size(234, 457)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents metlstLists As MetroStyleList
End Class
