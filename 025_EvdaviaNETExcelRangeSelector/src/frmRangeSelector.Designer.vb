<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRangeSelector
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.txtRange = New System.Windows.Forms.RichTextBox()
        Me.cmdActive = New System.Windows.Forms.Button()
        Me.btnSelectionComplete = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtRange
        '
        Me.txtRange.Location = New System.Drawing.Point(3, 2)
        Me.txtRange.Name = "txtRange"
        Me.txtRange.Size = New System.Drawing.Size(252, 20)
        Me.txtRange.TabIndex = 0
        Me.txtRange.Text = ""
        '
        'cmdActive
        '
        Me.cmdActive.Location = New System.Drawing.Point(159, 53)
        Me.cmdActive.Name = "cmdActive"
        Me.cmdActive.Size = New System.Drawing.Size(24, 20)
        Me.cmdActive.TabIndex = 1
        Me.cmdActive.Text = "..."
        Me.cmdActive.UseVisualStyleBackColor = True
        '
        'btnSelectionComplete
        '
        Me.btnSelectionComplete.BackgroundImage = Global.Evdavia.NET.ExcelRangeSelector.My.Resources.Resources.ExcelInsert
        Me.btnSelectionComplete.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnSelectionComplete.Location = New System.Drawing.Point(251, 1)
        Me.btnSelectionComplete.Name = "btnSelectionComplete"
        Me.btnSelectionComplete.Size = New System.Drawing.Size(25, 22)
        Me.btnSelectionComplete.TabIndex = 2
        Me.btnSelectionComplete.UseVisualStyleBackColor = True
        '
        'frmRangeSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(276, 26)
        Me.Controls.Add(Me.btnSelectionComplete)
        Me.Controls.Add(Me.cmdActive)
        Me.Controls.Add(Me.txtRange)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRangeSelector"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.Text = "Select a Cell"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtRange As System.Windows.Forms.RichTextBox
    Friend WithEvents cmdActive As System.Windows.Forms.Button
    Friend WithEvents btnSelectionComplete As System.Windows.Forms.Button
End Class
