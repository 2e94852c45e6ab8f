' Shows a read-only, checkbox-enabled reporting tree loaded from a given tree file, and passes the
' checked units back to the caller. The constructor only stores the file name. The tree control is
' built in Load, so UserSelections can be read only after the form has been shown. Both buttons
' just hide the form, which keeps the tree alive for the caller to query.
Imports System.ComponentModel
Imports Evdavia.NET.WinUI.ReportingTrees

Public Class frmSelectReportTreeItems

    Dim mstrTreeFileName As String = ""
    Dim mucReportingTree As ucReportingTree

    Public Sub New(ByVal TreeFileName As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mstrTreeFileName = TreeFileName

    End Sub


    ''' <summary>
    ''' ''' UI-EXCEPTION :
    ''' defined at UI level handling centeralized
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="hlpevent"></param>
    ''' <remarks></remarks>
    Private Sub frmSelectReportTreeItems_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelpFile()
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Text = GetResValue("ZENLALIN_FRMSELECTTREEUNITS_TITLE", "Select Reporting Tree Units")
        btnOK.Text = GetResValue("ZENLALIN_FRMSELECTTREEUNITS_OK", "OK")
        btnCancel.Text = GetResValue("ZENLALIN_FRMSELECTTREEUNITS_CANCEL", "Cancel")

        ' The tree comes from the reporting-trees folder and the stored file name. The two Boolean
        ' arguments are passed exactly as shown.
        mucReportingTree = New ucReportingTree(GetReportingTreesPath(), mstrTreeFileName, False, True)
        Me.pnlRepTree.Controls.Add(mucReportingTree)
        mucReportingTree.Visible = True
        mucReportingTree.AllowReArrange = False
        mucReportingTree.CheckBoxes = True
        mucReportingTree.AllowEdits = False
    End Sub

    Public ReadOnly Property UserSelections() As ArrayList
        Get
            ' mucReportingTree is assigned only in Load, so reading this before the form loads
            ' throws NullReferenceException.
            Return mucReportingTree.UserSelections
        End Get
    End Property

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Hide rather than Close keeps the form and its tree control in place, so UserSelections
        ' stays readable after the dialog returns.
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Hide()
    End Sub

End Class
