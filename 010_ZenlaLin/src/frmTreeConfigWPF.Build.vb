Imports System.IO
Imports System.Windows.Forms.Integration

Partial Public Class frmTreeConfigWPF

    ''' <summary>
    ''' Fills the window: the reporting tree of the trees folder (a new one under the given name, or
    ''' the stored one) hosted in the frame, its button cells handled here, and the frame's buttons.
    ''' </summary>
    Public Sub Build()
        AddHandler reportingTreeBase.btnSave.Click, AddressOf btnSave_Click
        AddHandler reportingTreeBase.btnClose.Click, AddressOf btnClose_Click
        AddHandler reportingTreeBase.btnApply.Click, AddressOf btnApply_Click

        Dim strRepTreeFilePath As String = GetReportingTreesPath()
        If Not String.IsNullOrEmpty(strRepTreeFilePath) Then
            If Not Directory.Exists(strRepTreeFilePath) Then Directory.CreateDirectory(strRepTreeFilePath)
            mstrTreeFileName = mstrTreeFileName.Replace(strRepTreeFilePath, "")
        End If

        If mblnCreateNewTree Then
            mucReportingTree = New Global.Evdavia.NET.WinUI.ReportingTrees.ucReportingTree(Nothing, strRepTreeFilePath,
                New Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity(mstrTreeFileName, mstrTreeFileName), True, False)
        Else
            mucReportingTree = New Global.Evdavia.NET.WinUI.ReportingTrees.ucReportingTree(strRepTreeFilePath, mstrTreeFileName, True, False)
        End If
        AddHandler mucReportingTree.ButtonCellClicked, AddressOf btnCell_Click

        treeHost.Child = mucReportingTree
        reportingTreeBase.gridTree.Children.Add(treeHost)
        AssignBitmapToFormIcon(My.Resources.reportTree, Me)
    End Sub

End Class
