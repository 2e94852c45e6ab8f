Imports System.Collections.ObjectModel

''' <summary>
''' A check list of the distribution instructions with OK and Cancel, for frmDirectivesSelect.
''' </summary>
Partial Public Class InputCheckboxSelect

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property DataSource() As Global.icsBackend.InputCheckboxSelectData
        Get
            Return CType(LayoutRoot.DataContext, Global.icsBackend.InputCheckboxSelectData)
        End Get
    End Property

    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        btnOK.Content = GetResValue("OK_INPUTCHECKBOXSELECT", "OK")
        btnCancel.Content = GetResValue("CANCEL_INPUTCHECKBOXSELECT", "Cancel")
    End Sub

End Class

Namespace Global.icsBackend

    ''' <summary>The instructions of the instructions folder (.rul files), each ticked or not.</summary>
    Public Class InputCheckboxSelectData
        Public ReadOnly Property Items As New ObservableCollection(Of CheckedListboxItem)

        ''' <summary>Lists the instructions, ticking those named in SelectedValues (" Monthly" ticks Monthly).</summary>
        Public Sub SetSelectedValues(ByVal SelectedValues() As String)
            Items.Clear()
            Dim dir As String = Global.ZenlaLin.GetPublishingDirectivePath()
            If Not IO.Directory.Exists(dir) Then Exit Sub
            For Each strFile As String In IO.Directory.GetFiles(dir, "*.rul")
                Dim strName As String = IO.Path.GetFileNameWithoutExtension(strFile)
                Items.Add(New CheckedListboxItem(strName, SelectedValues IsNot Nothing AndAlso SelectedValues.Any(Function(v) v.Trim.Equals(strName, StringComparison.OrdinalIgnoreCase))))
            Next
        End Sub
    End Class

    Public Class CheckedListboxItem
        Public Sub New(ByVal Name As String, ByVal Checked As Boolean)
            Me.Name = Name
            Me.Checked = Checked
        End Sub

        Public Property Name As String
        Public Property Checked As Boolean
    End Class

End Namespace
