Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmReportTreeCreateOrModify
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
        Me.radCreateNew = New System.Windows.Forms.RadioButton()
        Me.radEditExisting = New System.Windows.Forms.RadioButton()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.cboReportTrees = New System.Windows.Forms.ComboBox()
        Me.txtTreeName = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'radCreateNew
        '
        Me.radCreateNew.AutoSize = True
        Me.radCreateNew.Location = New System.Drawing.Point(12, 65)
        Me.radCreateNew.Name = "radCreateNew"
        Me.radCreateNew.Size = New System.Drawing.Size(141, 17)
        Me.radCreateNew.TabIndex = 0
        Me.radCreateNew.TabStop = True
        Me.radCreateNew.Text = "Create New Report Tree"
        Me.radCreateNew.UseVisualStyleBackColor = True
        '
        'radEditExisting
        '
        Me.radEditExisting.AutoSize = True
        Me.radEditExisting.Location = New System.Drawing.Point(11, 6)
        Me.radEditExisting.Name = "radEditExisting"
        Me.radEditExisting.Size = New System.Drawing.Size(142, 17)
        Me.radEditExisting.TabIndex = 1
        Me.radEditExisting.TabStop = True
        Me.radEditExisting.Text = "Edit Existing Report Tree"
        Me.radEditExisting.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(98, 141)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 9
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(183, 141)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'cboReportTrees
        '
        Me.cboReportTrees.FormattingEnabled = True
        Me.cboReportTrees.Location = New System.Drawing.Point(12, 29)
        Me.cboReportTrees.Name = "cboReportTrees"
        Me.cboReportTrees.Size = New System.Drawing.Size(246, 21)
        Me.cboReportTrees.TabIndex = 10
        Me.cboReportTrees.Visible = False
        '
        'txtTreeName
        '
        Me.txtTreeName.Location = New System.Drawing.Point(12, 88)
        Me.txtTreeName.Name = "txtTreeName"
        Me.txtTreeName.Size = New System.Drawing.Size(246, 20)
        Me.txtTreeName.TabIndex = 11
        Me.txtTreeName.Visible = False
        '
        'frmReportTreeCreateOrModify
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 190)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtTreeName)
        Me.Controls.Add(Me.cboReportTrees)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.radEditExisting)
        Me.Controls.Add(Me.radCreateNew)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmReportTreeCreateOrModify"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Choose option"
        Me.ResumeLayout(False)
        Me.PerformLayout()

	End Sub
	Friend WithEvents radCreateNew As System.Windows.Forms.RadioButton
	Friend WithEvents radEditExisting As System.Windows.Forms.RadioButton
	Friend WithEvents btnOK As System.Windows.Forms.Button
	Friend WithEvents btnCancel As System.Windows.Forms.Button
	Friend WithEvents cboReportTrees As System.Windows.Forms.ComboBox
	Friend WithEvents txtTreeName As System.Windows.Forms.TextBox
End Class
