' InputSelectMultiple keeps each list entry's CheckBox and its ListBoxItem selection in step in
' both directions. Checking or unchecking a box climbs the visual tree to the item's container and
' sets IsSelected. A selection change writes IsSelected back onto the chkItem box. Because the
' value is already equal on the return trip, the two handlers do not keep toggling each other.
' DataSource exposes the list's DataContext as InputSelectMultipleData, which seeds five site
' entries.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class InputSelectMultiple

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' CType throws if DataContext holds some other type; a missing DataContext comes back as
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property DataSource() As InputSelectMultipleData
        Get
            Return CType(lstInput.DataContext, InputSelectMultipleData)
        End Get
    End Property

    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        lblDescription.Content = GetResValue("SELECT_A_VALUE_INPUTSELECT", "Select a Value")  'Select a Value 
        btnOK.Content = GetResValue("OK_INPUTSELECT", "OK") 'OK
        btnCancel.Content = GetResValue("CANCEL_INPUTSELECT", "Cancel") 'Cancel

        'deselect filtered item if you switch from 1 tab then go back
        lstInput.SelectedIndex = -1
    End Sub

    Private Sub chkItem_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim ck As CheckBox = CType(e.OriginalSource, CheckBox)
        Dim obj As DependencyObject = CType(ck, DependencyObject)
        ' Walks up from the CheckBox through the item template's visual parents until it reaches
        ' the generated ListBoxItem that contains it.
        While (Not TypeOf obj Is ListBoxItem)
            obj = VisualTreeHelper.GetParent(obj)
        End While
        Dim lbi As ListBoxItem = CType(obj, ListBoxItem)
        ' Setting IsSelected raises lstInput's SelectionChanged, which sets IsChecked to True
        ' again; the box is already checked, so Checked does not fire a second time.
        lbi.IsSelected = True
    End Sub

    Private Sub chkItem_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim ck As CheckBox = CType(e.OriginalSource, CheckBox)
        Dim obj As DependencyObject = CType(ck, DependencyObject)
        While (Not TypeOf obj Is ListBoxItem)
            obj = VisualTreeHelper.GetParent(obj)
        End While
        Dim lbi As ListBoxItem = CType(obj, ListBoxItem)
        lbi.IsSelected = False
    End Sub

    Private Sub lstInput_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Dim lbi As ListBoxItem = CType(lstInput.SelectedItem, ListBoxItem)
        Dim ck As CheckBox = CType(lbi.FindName("chkItem"), CheckBox)
        ' The item's chkItem box is located by name within the selected ListBoxItem, then its
        ' IsChecked is set to match IsSelected.
        If (lbi.IsSelected = True) Then
            ck.IsChecked = True
        Else
            ck.IsChecked = False
        End If
    End Sub

    Private Sub lstInput_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Marking a Border click handled in the preview phase stops it from reaching the ListBox's
        ' own selection handling, so such clicks do not change the selection.
        If TypeOf e.OriginalSource Is Border Then
            e.Handled = True
        End If
    End Sub

End Class

Public Class InputSelectMultipleData
    Public Property Data() As ObservableCollection(Of InputSelectMultipleDataItem)
    Public Sub New()
        ' The constructor fills the backing field directly; codes 105 and 106 start with Selected
        ' True, the other three with False.
        _Data = New ObservableCollection(Of InputSelectMultipleDataItem)
        _Data.Add(New InputSelectMultipleDataItem("West Site", "102", False))
        _Data.Add(New InputSelectMultipleDataItem("South Site", "103", False))
        _Data.Add(New InputSelectMultipleDataItem("East Site", "104", False))
        _Data.Add(New InputSelectMultipleDataItem("Northern Site", "105", True))
        _Data.Add(New InputSelectMultipleDataItem("Central Site", "106", True))
    End Sub
End Class

Public Class InputSelectMultipleDataItem
    Public Property Description() As String
    Public Property Value() As String
    Public Property Selected() As Boolean

    Public Sub New(ByVal description As String, ByVal value As String, ByVal selected As Boolean)
        _Description = description
        _Value = value
        _Selected = selected
    End Sub
End Class
