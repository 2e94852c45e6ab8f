''' <summary>
''' Picks distribution instructions for a reporting tree unit: every instruction of the
''' instructions folder, those the unit has already ticked.
''' </summary>
Public Class frmInputCheckTest
    Inherits System.Windows.Forms.Form

    Private ReadOnly lstInput As New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True}

    ''' <param name="Values">The instructions the unit has now.</param>
    Public Sub New(ByVal Values() As String, ByVal Description As String)
        Dim lblDescription As New Label With {.Text = Description, .Dock = DockStyle.Top}
        Dim btnOK As New Button With {.Text = GetResValue("ZENLALIN_OK", "OK"), .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        Controls.AddRange({lstInput, lblDescription, btnOK})
        AcceptButton = btnOK
        Text = GetResValue("SELECT_A_VALUE_FRMINPUTCHECKTEST", "Select a Value")
        Dim dir As String = GetPublishingDirectivePath()
        If IO.Directory.Exists(dir) Then
            For Each strFile As String In IO.Directory.GetFiles(dir, "*.rul")
                Dim strName As String = IO.Path.GetFileNameWithoutExtension(strFile)
                lstInput.Items.Add(strName, Values IsNot Nothing AndAlso Values.Any(Function(v) v.Trim.Equals(strName, StringComparison.OrdinalIgnoreCase)))
            Next
        End If
    End Sub

    ''' <summary>The ticked instructions as the unit keeps them ("A; B").</summary>
    Public Function GetDirectivesToUse() As String
        Return String.Join("; ", lstInput.CheckedItems.Cast(Of String))
    End Function
End Class
