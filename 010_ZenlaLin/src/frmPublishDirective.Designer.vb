<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPublishDirective
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
        Catch 'Need to try catch this because the form may have been closed.
        End Try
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
        Me.eleHostRepTreeBase = New System.Windows.Forms.Integration.ElementHost()
        Me.publishingDirectivesBase = New ZenlaLin.PublishingDirectives()
        Me.SuspendLayout()
        '
        'eleHostRepTreeBase
        '
        Me.eleHostRepTreeBase.Dock = System.Windows.Forms.DockStyle.Fill
        Me.eleHostRepTreeBase.Location = New System.Drawing.Point(0, 0)
        Me.eleHostRepTreeBase.MinimumSize = New System.Drawing.Size(240, 120)
        Me.eleHostRepTreeBase.Name = "eleHostRepTreeBase"
        Me.eleHostRepTreeBase.Size = New System.Drawing.Size(800, 590)
        Me.eleHostRepTreeBase.TabIndex = 0
        Me.eleHostRepTreeBase.Text = "ElementHost1"
        Me.eleHostRepTreeBase.Child = Me.publishingDirectivesBase
        '
        'frmPublishDirective
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 590)
        Me.Controls.Add(Me.eleHostRepTreeBase)
        Me.Name = "frmPublishDirective"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Publishing"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents eleHostRepTreeBase As System.Windows.Forms.Integration.ElementHost
    Friend publishingDirectivesBase As ZenlaLin.PublishingDirectives
End Class
