<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSetupDistReportingUnit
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
        Me.ElementHost2 = New System.Windows.Forms.Integration.ElementHost()
        Me.PublishingDirectives1 = New Global.ZenlaLin.PublishingDirectives()
        Me.SuspendLayout()
        '
        'ElementHost2
        '
        Me.ElementHost2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ElementHost2.Location = New System.Drawing.Point(0, 0)
        Me.ElementHost2.Name = "ElementHost2"
        Me.ElementHost2.Size = New System.Drawing.Size(480, 460)
        Me.ElementHost2.TabIndex = 1
        Me.ElementHost2.Text = "ElementHost2"
        Me.ElementHost2.Child = Me.PublishingDirectives1
        '
        'frmSetupDistReportingUnit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(480, 460)
        Me.Controls.Add(Me.ElementHost2)
        Me.Name = "frmSetupDistReportingUnit"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "allocate distributions for reporting unit"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ElementHost2 As System.Windows.Forms.Integration.ElementHost
    Friend PublishingDirectives1 As Global.ZenlaLin.PublishingDirectives
End Class
