' A WPF user control that lays out what-if sliders over a cWhatIf object taken from the
' DataContext of gridData. It starts that object's engine only once the UI is idle. A group slider
' calls AnalyzeGroup and then UpdateChildValues while gBlnUpdatingChildren is set, so child
' sliders moved by that push skip their own AnalyzeGroupColumn call. The data list drives
' scrolling: the header and group lists follow its offsets and undo any scrolling of their own,
' and the inner lists never keep a selection.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports ZenlaLin.Evdavia.Engines

Partial Public Class WhatIfResource
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' True only while sliderMain_ValueChanged pushes a group value to its children;
    ''' sliderChild_ValueChanged checks it so those pushed changes are not analysed again per
    ''' column.
    ''' </summary>
    Private gBlnUpdatingChildren As Boolean
    ''' <summary>
    ''' Reads the DataContext of gridData rather than of the control, so every handler below needs
    ''' gridData to hold a cWhatIf before it runs.
    ''' </summary>
    Public ReadOnly Property DataSource() As cWhatIf
        Get
            Return gridData.GetValue(FrameworkElement.DataContextProperty)
        End Get
    End Property

    Sub New()
        Me.InitializeComponent()

        If Globals.ThisAddIn.ThemeLoaded Then
            Call LoadTheme(Me)          ' Loading theme
        End If
    End Sub

    Private Sub WhatIfResource_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Queued at ApplicationIdle so the control renders and shows the localized loading text,
        ' set below, before the engine starts.
        Dim rowLoader As New TheDelegate(AddressOf Me.InitDataSourceDispatcher)
        Me.Dispatcher.BeginInvoke(rowLoader, Windows.Threading.DispatcherPriority.ApplicationIdle)

        Me.btnReset.Content = GetResValue("RESET_WHATIFRESOURCE", "Reset")
        Me.textBlock1.Text = GetResValue("SLIDE_TO_VIEW_WHATIFRESOURCE", "Slide to view")
        Me.tbLoading.Text = GetResValue("LOADING_WHATIFRESOURCE", "Loading...")
    End Sub
    Private Sub InitDataSourceDispatcher()
        ' The result of InitEngine decides whether the loading text is hidden or replaced by a
        ' no-document message.
        Dim blnLoadSuccess As Boolean = DataSource.InitEngine

        If blnLoadSuccess Then
            Me.tbLoading.Visibility = Windows.Visibility.Collapsed
        Else
            ' Just show the empty control until a proper xl doc is opened
            Me.tbLoading.Text = GetResValue("NO_DOCUMENT_LOADED_WHATIFRESOURCE_INITDATASOURCEDISPATCHER", "No Document Loaded")
            ' Shrinks the message to two thirds, for example a size of 24 becomes 16.
            Me.tbLoading.FontSize = Me.tbLoading.FontSize / 1.5
        End If

        Me.Cursor = Cursors.Arrow
    End Sub

    Private Sub Slider_Changed(ByRef sender As Object)
    End Sub

    Private Sub InnerSlider_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        With DirectCast(sender, Slider)
            ' Each inner slider's Tag holds the Label that shows its value, so a value of 25 is
            ' shown as "25%".
            Dim oLabel As Label = .Tag
            oLabel.Content = .Value & "%"
        End With

    End Sub
    Private Sub Inner_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' Clearing the selection as soon as it changes keeps the inner list from ever showing a
        ' selected item.
        DirectCast(sender, ListBox).SelectedIndex = -1
    End Sub

    Private Sub grid_PreviewMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
    End Sub

    Private Sub svMain_ScrollChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.ScrollChangedEventArgs)
        Dim dblHoriz As Double = e.HorizontalOffset
        ' Thickness is a structure, so the copy is changed and written back to the resource;
        ' lookups of BigDescThickness then get a left margin equal to the horizontal scroll
        ' offset.
        Dim oldThickness As Thickness = Me.Resources("BigDescThickness")
        oldThickness.Left = dblHoriz
        Me.Resources("BigDescThickness") = oldThickness
    End Sub

    Private Sub lstInner_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        DirectCast(sender, ListBox).SelectedIndex = -1
    End Sub

    Private Sub ColumnData_Scrolled(ByVal sender As Object, ByVal e As System.Windows.Controls.ScrollChangedEventArgs)
        Dim oBorder As Border
        Dim oScroller As ScrollViewer
        ' Horizontal scrolling of the data list moves the column headers and vertical scrolling
        ' moves the groups; both lookups assume the list's first visual child is a Border that
        ' wraps its ScrollViewer.
        If e.HorizontalChange Then
            oBorder = VisualTreeHelper.GetChild(lstColumnHeaders, 0)
            oScroller = oBorder.Child
            oScroller.ScrollToHorizontalOffset(e.HorizontalOffset)
        End If

        If e.VerticalChange Then
            oBorder = VisualTreeHelper.GetChild(lstGroups, 0)
            oScroller = oBorder.Child
            oScroller.ScrollToVerticalOffset(e.VerticalOffset)
        End If
    End Sub

    Private Sub ListboxInner_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim oList As ListBox = sender
        oList.SelectedIndex = -1
    End Sub

    Public Delegate Sub TheDelegate()

    Private Sub CancelScroll(ByVal sender As Object, ByVal e As System.Windows.Controls.ScrollChangedEventArgs)
        ' Don't let the inner listbox control its own scrolling 
        Dim oBorder As Border = VisualTreeHelper.GetChild(lstColumnData, 0)
        ' Setting this viewer back to the data list's offsets undoes any scrolling it does on its
        ' own right away.
        Dim oDataScroll As ScrollViewer = oBorder.Child
        Dim oScroll As ScrollViewer = sender
        If e.VerticalChange Then
            oScroll.ScrollToVerticalOffset(oDataScroll.VerticalOffset)
        End If

        If e.HorizontalChange Then
            oScroll.ScrollToHorizontalOffset(oDataScroll.HorizontalOffset)
        End If
    End Sub

    Private Sub gridItem_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' The sender's Tag must hold the row index; hovering selects that row in both the group
        ' list and the data list so the row is highlighted in each.
        Dim iSelect As Integer = sender.Tag
        Me.lstGroups.SelectedIndex = iSelect
        Me.lstColumnData.SelectedIndex = iSelect
        Me.lstColumnData.Focus()
    End Sub

    Private Sub gridItem_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Me.lstColumnData.Focus()
    End Sub

    Private Sub sliderMain_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The group slider's Tag identifies the group it changes.
        Dim iTag As Integer = sender.Tag
        Dim dblVal As Double = sender.Value
        Me.gBlnUpdatingChildren = True
        Me.DataSource.AnalyzeGroup(iTag, dblVal)
        Me.DataSource.UpdateChildValues(iTag, dblVal)
        Me.gBlnUpdatingChildren = False
    End Sub

    Private Sub sliderChild_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.gBlnUpdatingChildren Then Exit Sub
        Dim iGroupTag As Integer = sender.Tag
        ' A child slider carries its group in Tag and its column in the attached tag.
        Dim iTag As Integer = AttachedTag.GetObjectTag(sender)
        Dim dblVal As Double = sender.Value
        Me.DataSource.AnalyzeGroupColumn(iGroupTag, iTag, dblVal)
    End Sub

    Private Sub btnReset_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnReset.Click
        DataSource.ResetValues()
    End Sub

    Private Sub Group_EnterValue(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim oMen As MenuItem = sender
        Dim oCont As ContextMenu = oMen.Parent
        Dim oGrid As Grid = oCont.PlacementTarget
        ' The slider is expected as the second child of the Grid that opened the context menu;
        ' setting it to 0 raises its ValueChanged as if the user had moved it.
        Dim oSlider As Slider = oGrid.Children(1)
        If oSlider IsNot Nothing Then
            oSlider.Value = 0
        End If
    End Sub
End Class
