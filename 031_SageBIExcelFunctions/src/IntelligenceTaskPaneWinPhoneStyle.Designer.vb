<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IntelligenceTaskPaneWinPhoneStyle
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
        Me.lblListsTab = New System.Windows.Forms.Label()
        Me.lblFunctionsTab = New System.Windows.Forms.Label()
        Me.lblReportingTreesTab = New System.Windows.Forms.Label()
        Me.lblToolsTab = New System.Windows.Forms.Label()
        Me.lblLayoutsTab = New System.Windows.Forms.Label()
        Me.lblEllipsisTab = New System.Windows.Forms.Label()
        Me.lbEllipsisListBox = New System.Windows.Forms.ListBox()
        Me.cmdManageTrees = New System.Windows.Forms.Button()
        Me.cmdManageLayouts = New System.Windows.Forms.Button()
        Me.lblFinancialsHeading = New System.Windows.Forms.Label()
        Me.metcboCompanies = New Global.Sage.BI.ExcelFunctions.MetroStyleDropDownPicker()
        Me.meterrError = New Global.Sage.BI.ExcelFunctions.MetroStyleErrorPanel()
        Me.metnotMissingAccounts = New Global.Sage.BI.ExcelFunctions.MetroStyleNotificationPanel()
        Me.ReportingTrees = New Global.Sage.BI.ExcelFunctions.IntelligenceReportingTrees()
        Me.Functions = New Global.Sage.BI.ExcelFunctions.IntelligenceFunctions()
        Me.Lists = New Global.Sage.BI.ExcelFunctions.IntelligenceLists()
        Me.Layouts = New Global.Sage.BI.ExcelFunctions.IntelligenceLayouts()
        Me.metpgbProgress = New Global.Sage.BI.ExcelFunctions.MetroStyleProgressPanel()
        Me.metddlMissingAccountsQueryType = New Global.Sage.BI.ExcelFunctions.MetroStyleDropDownPicker()
        Me.lblMissingAccountsHeading = New System.Windows.Forms.Label()
        Me.cmdCurrentSheet = New System.Windows.Forms.Button()
        Me.cmdAllSheets = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblLayoutsTab
        '
        Me.lblLayoutsTab.AutoSize = True
        Me.lblLayoutsTab.Font = New System.Drawing.Font("Segoe UI", 21.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLayoutsTab.Location = New System.Drawing.Point(1, 20)
        Me.lblLayoutsTab.Name = "lblLayoutsTab"
        Me.lblLayoutsTab.Size = New System.Drawing.Size(65, 40)
        Me.lblLayoutsTab.TabIndex = 29
        Me.lblLayoutsTab.Text = "layouts"
        '
        'lblListsTab
        '
        Me.lblListsTab.AutoSize = True
        Me.lblListsTab.Font = New System.Drawing.Font("Segoe UI", 21.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblListsTab.Location = New System.Drawing.Point(1, 20)
        Me.lblListsTab.Name = "lblListsTab"
        Me.lblListsTab.Size = New System.Drawing.Size(65, 40)
        Me.lblListsTab.TabIndex = 10
        Me.lblListsTab.Text = "lists"
        '
        'lblFunctionsTab
        '
        Me.lblFunctionsTab.AutoSize = True
        Me.lblFunctionsTab.Font = New System.Drawing.Font("Segoe UI", 21.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFunctionsTab.Location = New System.Drawing.Point(57, 20)
        Me.lblFunctionsTab.Name = "lblFunctionsTab"
        Me.lblFunctionsTab.Size = New System.Drawing.Size(128, 40)
        Me.lblFunctionsTab.TabIndex = 11
        Me.lblFunctionsTab.Text = "formulas"
        '
        'lblReportingTreesTab
        '
        Me.lblReportingTreesTab.AutoSize = True
        Me.lblReportingTreesTab.Font = New System.Drawing.Font("Segoe UI", 21.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReportingTreesTab.Location = New System.Drawing.Point(174, 20)
        Me.lblReportingTreesTab.Name = "lblReportingTreesTab"
        Me.lblReportingTreesTab.Size = New System.Drawing.Size(79, 40)
        Me.lblReportingTreesTab.TabIndex = 12
        Me.lblReportingTreesTab.Text = "trees"
        '
        'lblToolsTab
        '
        Me.lblToolsTab.AutoSize = True
        Me.lblToolsTab.Font = New System.Drawing.Font("Segoe UI", 21.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblToolsTab.Location = New System.Drawing.Point(220, 20)
        Me.lblToolsTab.Name = "lblToolsTab"
        Me.lblToolsTab.Size = New System.Drawing.Size(80, 40)
        Me.lblToolsTab.TabIndex = 20
        Me.lblToolsTab.Text = "tools"
        '
        'lblEllipsisTab
        '
        Me.lblEllipsisTab.AutoSize = False
        Me.lblEllipsisTab.Font = New System.Drawing.Font("Segoe UI", 21.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEllipsisTab.Location = New System.Drawing.Point(20, 20)
        Me.lblEllipsisTab.Name = "lblEllipsisTab"
        Me.lblEllipsisTab.Size = New System.Drawing.Size(10000, 40)
        Me.lblEllipsisTab.TabIndex = 27
        Me.lblEllipsisTab.Text = "..."
        Me.lblEllipsisTab.Visible = False
        Me.lblEllipsisTab.BringToFront()
        '
        'lbEllipsisListBox
        '
        Me.lbEllipsisListBox.AutoSize = False
        Me.lbEllipsisListBox.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbEllipsisListBox.Location = New System.Drawing.Point(120, 60)
        Me.lbEllipsisListBox.Name = "lbEllipsisListBox"
        Me.lbEllipsisListBox.Size = New System.Drawing.Size(50, 20)
        Me.lbEllipsisListBox.TabIndex = 28
        Me.lbEllipsisListBox.Text = "..."
        Me.lbEllipsisListBox.Visible = False
        Me.lbEllipsisListBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(231, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lbEllipsisListBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lbEllipsisListBox.BringToFront()
        Me.lbEllipsisListBox.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
        '
        'cmdManageTrees
        '
        Me.cmdManageTrees.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdManageTrees.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Black
        Me.cmdManageTrees.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdManageTrees.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdManageTrees.Location = New System.Drawing.Point(148, 69)
        Me.cmdManageTrees.Name = "cmdManageTrees"
        Me.cmdManageTrees.Size = New System.Drawing.Size(70, 28)
        Me.cmdManageTrees.TabIndex = 18
        Me.cmdManageTrees.Text = "Manage"
        Me.cmdManageTrees.UseVisualStyleBackColor = True
        '
        'cmdManageLayouts
        '
        Me.cmdManageLayouts.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdManageLayouts.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Black
        Me.cmdManageLayouts.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdManageLayouts.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdManageLayouts.Location = New System.Drawing.Point(148, 69)
        Me.cmdManageLayouts.Name = "cmdManageLayouts"
        Me.cmdManageLayouts.Size = New System.Drawing.Size(70, 28)
        Me.cmdManageLayouts.TabIndex = 30
        Me.cmdManageLayouts.Text = "Manage"
        Me.cmdManageLayouts.UseVisualStyleBackColor = True
        '
        'lblFinancialsHeading
        '
        Me.lblFinancialsHeading.AutoSize = True
        Me.lblFinancialsHeading.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFinancialsHeading.Location = New System.Drawing.Point(6, 8)
        Me.lblFinancialsHeading.Name = "lblFinancialsHeading"
        Me.lblFinancialsHeading.Size = New System.Drawing.Size(73, 15)
        Me.lblFinancialsHeading.TabIndex = 19
        Me.lblFinancialsHeading.Text = "FINANCIALS"
        '
        'metcboCompanies
        '
        Me.metcboCompanies.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.metcboCompanies.BackColor = System.Drawing.Color.White
        Me.metcboCompanies.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(190, Byte), Integer), CType(CType(27, Byte), Integer))
        Me.metcboCompanies.HoverColor = System.Drawing.Color.Empty
        Me.metcboCompanies.ListHeaderText = "Select a GL Company"
        Me.metcboCompanies.Location = New System.Drawing.Point(148, 69)
        Me.metcboCompanies.Name = "metcboCompanies"
        Me.metcboCompanies.SelectedText = ""
        Me.metcboCompanies.Size = New System.Drawing.Size(70, 28)
        Me.metcboCompanies.TabIndex = 9
        Me.metcboCompanies.TextColor = System.Drawing.Color.FromArgb(CType(CType(61, Byte), Integer), CType(CType(151, Byte), Integer), CType(CType(47, Byte), Integer))
        '
        'meterrError
        '
        Me.meterrError.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.meterrError.AutoScroll = True
        Me.meterrError.BackColor = System.Drawing.Color.FromArgb(CType(CType(231, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.meterrError.ErrorHeading = "Error Heading..."
        Me.meterrError.ErrorText = "Error Text" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Goes here"
        Me.meterrError.Location = New System.Drawing.Point(0, 0)
        Me.meterrError.Name = "meterrError"
        Me.meterrError.Size = New System.Drawing.Size(223, 132)
        Me.meterrError.TabIndex = 16
        '
        'metnotMissingAccounts
        '
        Me.metnotMissingAccounts.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.metnotMissingAccounts.AutoScroll = True
        Me.metnotMissingAccounts.BackColor = System.Drawing.Color.FromArgb(CType(CType(231, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.metnotMissingAccounts.ErrorHeading = "Error Heading..."
        Me.metnotMissingAccounts.ErrorText = "Error Text" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Goes here"
        Me.metnotMissingAccounts.Location = New System.Drawing.Point(0, 0)
        Me.metnotMissingAccounts.Name = "metnotMissingAccounts"
        Me.metnotMissingAccounts.Size = New System.Drawing.Size(223, 132)
        Me.metnotMissingAccounts.TabIndex = 26
        '
        'ReportingTrees
        '
        Me.ReportingTrees.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ReportingTrees.BackColor = System.Drawing.Color.White
        Me.ReportingTrees.Location = New System.Drawing.Point(-1, 111)
        Me.ReportingTrees.Name = "ReportingTrees"
        Me.ReportingTrees.Size = New System.Drawing.Size(268, 455)
        Me.ReportingTrees.TabIndex = 15
        '
        'Functions
        '
        Me.Functions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Functions.BackColor = System.Drawing.Color.White
        Me.Functions.Location = New System.Drawing.Point(0, 69)
        Me.Functions.Name = "Functions"
        Me.Functions.Size = New System.Drawing.Size(268, 455)
        Me.Functions.TabIndex = 14
        '
        'Lists
        '
        Me.Lists.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Lists.BackColor = System.Drawing.Color.White
        Me.Lists.Location = New System.Drawing.Point(0, 111)
        Me.Lists.Name = "Lists"
        Me.Lists.Size = New System.Drawing.Size(268, 455)
        Me.Lists.TabIndex = 13
        '
        'Layouts
        '
        Me.Layouts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Layouts.BackColor = System.Drawing.Color.White
        Me.Layouts.Location = New System.Drawing.Point(0, 111)
        Me.Layouts.Name = "Layouts"
        Me.Layouts.Size = New System.Drawing.Size(268, 455)
        Me.Layouts.TabIndex = 31
        '
        'metpgbProgress
        '
        Me.metpgbProgress.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.metpgbProgress.BackColor = System.Drawing.Color.Gainsboro
        Me.metpgbProgress.Location = New System.Drawing.Point(0, 0)
        Me.metpgbProgress.Name = "metpgbProgress"
        Me.metpgbProgress.ProgressHeader = "Loading..."
        Me.metpgbProgress.ProgressHeaderTextColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(75, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.metpgbProgress.ProgressPercent = 0
        Me.metpgbProgress.ProgressStatus = "Loading..."
        Me.metpgbProgress.ProgressStatusTextColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(75, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.metpgbProgress.ProgressStyle = System.Windows.Forms.ProgressBarStyle.Blocks
        Me.metpgbProgress.Size = New System.Drawing.Size(223, 132)
        Me.metpgbProgress.TabIndex = 17
        Me.metpgbProgress.Visible = False
        '
        'metddlMissingAccountsQueryType
        '
        Me.metddlMissingAccountsQueryType.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.metddlMissingAccountsQueryType.BackColor = System.Drawing.Color.White
        Me.metddlMissingAccountsQueryType.BorderColor = System.Drawing.Color.Black
        Me.metddlMissingAccountsQueryType.HoverColor = System.Drawing.Color.Black
        Me.metddlMissingAccountsQueryType.DisableListHeader = True
        Me.metddlMissingAccountsQueryType.Location = New System.Drawing.Point(148, 89)
        Me.metddlMissingAccountsQueryType.Name = "metddlMissingAccountsQueryType"
        Me.metddlMissingAccountsQueryType.SelectedText = "View"
        Me.metddlMissingAccountsQueryType.Size = New System.Drawing.Size(70, 28)
        Me.metddlMissingAccountsQueryType.TabIndex = 25
        Me.metddlMissingAccountsQueryType.TextColor = System.Drawing.Color.Black
        Me.metddlMissingAccountsQueryType.UseCustomWidth = True
        '
        'lblMissingAccountsHeading
        '
        Me.lblMissingAccountsHeading.AutoSize = True
        Me.lblMissingAccountsHeading.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMissingAccountsHeading.Location = New System.Drawing.Point(8, 93)
        Me.lblMissingAccountsHeading.Name = "lblMissingAccountsHeading"
        Me.lblMissingAccountsHeading.Size = New System.Drawing.Size(70, 28)
        Me.lblMissingAccountsHeading.TabIndex = 23
        Me.lblMissingAccountsHeading.Text = "Missing Accounts"
        '
        'cmdCurrentSheet
        '
        Me.cmdCurrentSheet.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCurrentSheet.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Black
        Me.cmdCurrentSheet.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCurrentSheet.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCurrentSheet.Location = New System.Drawing.Point(37, 69)
        Me.cmdCurrentSheet.Name = "cmdCurrentSheet"
        Me.cmdCurrentSheet.Size = New System.Drawing.Size(104, 28)
        Me.cmdCurrentSheet.TabIndex = 21
        Me.cmdCurrentSheet.Text = "Current Sheet"
        Me.cmdCurrentSheet.UseVisualStyleBackColor = True
        '
        'cmdAllSheets
        '
        Me.cmdAllSheets.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAllSheets.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Black
        Me.cmdAllSheets.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAllSheets.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAllSheets.Location = New System.Drawing.Point(37, 103)
        Me.cmdAllSheets.Name = "cmdAllSheets"
        Me.cmdAllSheets.Size = New System.Drawing.Size(104, 28)
        Me.cmdAllSheets.TabIndex = 22
        Me.cmdAllSheets.Text = "All Sheets"
        Me.cmdAllSheets.UseVisualStyleBackColor = True
        '
        'IntelligenceTaskPaneWinPhoneStyle
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.lblMissingAccountsHeading)
        Me.Controls.Add(Me.metddlMissingAccountsQueryType)
        Me.Controls.Add(Me.lblFinancialsHeading)
        Me.Controls.Add(Me.cmdManageTrees)
        Me.Controls.Add(Me.cmdManageLayouts)
        Me.Controls.Add(Me.metcboCompanies)
        Me.Controls.Add(Me.meterrError)
        Me.Controls.Add(Me.metnotMissingAccounts)
        Me.Controls.Add(Me.ReportingTrees)
        Me.Controls.Add(Me.Functions)
        Me.Controls.Add(Me.Lists)
        Me.Controls.Add(Me.Layouts)
        Me.Controls.Add(Me.lblToolsTab)
        Me.Controls.Add(Me.lblReportingTreesTab)
        Me.Controls.Add(Me.lblFunctionsTab)
        Me.Controls.Add(Me.lblListsTab)
        Me.Controls.Add(Me.lblLayoutsTab)
        Me.Controls.Add(Me.lblEllipsisTab)
        Me.Controls.Add(Me.metpgbProgress)
        Me.Controls.Add(Me.lbEllipsisListBox)
        Me.Name = "IntelligenceTaskPaneWinPhoneStyle"
        Me.Size = New System.Drawing.Size(223, 546)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents metcboCompanies As Global.Sage.BI.ExcelFunctions.MetroStyleDropDownPicker
    Friend WithEvents lblLayoutsTab As System.Windows.Forms.Label
    Friend WithEvents lblListsTab As System.Windows.Forms.Label
    Friend WithEvents lblFunctionsTab As System.Windows.Forms.Label
    Friend WithEvents lblReportingTreesTab As System.Windows.Forms.Label
    Friend WithEvents lblToolsTab As System.Windows.Forms.Label
    Friend WithEvents lblEllipsisTab As System.Windows.Forms.Label
    Friend WithEvents lbEllipsisListBox As System.Windows.Forms.ListBox
    Friend WithEvents Layouts As Global.Sage.BI.ExcelFunctions.IntelligenceLayouts
    Friend WithEvents Lists As Global.Sage.BI.ExcelFunctions.IntelligenceLists
    Friend WithEvents Functions As Global.Sage.BI.ExcelFunctions.IntelligenceFunctions
    Friend WithEvents ReportingTrees As Global.Sage.BI.ExcelFunctions.IntelligenceReportingTrees
    Friend WithEvents meterrError As Global.Sage.BI.ExcelFunctions.MetroStyleErrorPanel
    Friend WithEvents metpgbProgress As Global.Sage.BI.ExcelFunctions.MetroStyleProgressPanel
    Friend WithEvents metnotMissingAccounts As Global.Sage.BI.ExcelFunctions.MetroStyleNotificationPanel
    Friend WithEvents cmdManageTrees As System.Windows.Forms.Button
    Friend WithEvents cmdManageLayouts As System.Windows.Forms.Button
    Friend WithEvents lblFinancialsHeading As System.Windows.Forms.Label
    Friend WithEvents lblMissingAccountsHeading As System.Windows.Forms.Label
    Friend WithEvents metddlMissingAccountsQueryType As Global.Sage.BI.ExcelFunctions.MetroStyleDropDownPicker
    Friend WithEvents cmdCurrentSheet As System.Windows.Forms.Button
    Friend WithEvents cmdAllSheets As System.Windows.Forms.Button
End Class
