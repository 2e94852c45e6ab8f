' Runs a WPF what-if panel whose grid is bound to an Evdavia.Engines.cWhatIf engine, read from
' gridData's DataContext. On load it initialises the engine and labels the reset button. Group
' sliders and per-column child sliders send their amounts to the engine. A shared flag mutes the
' child handlers while a group change pushes values down. Scroll handlers keep the header and
' group lists aligned with the data list, and close and minimize clicks are raised as events for
' the host.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

Public Class WhatIfForms

    Public Event CloseClick()
    Public Event MinimizeClick()
    Public Event ControlMoved(ClickPosition As Windows.Point)
    ''' <summary>
    ''' True only while a group slider pushes its amount into the child sliders, so
    ''' sliderChild_ValueChanged skips those programmatic changes instead of analysing every column
    ''' again.
    ''' </summary>
    Dim gBlnUpdatingChildren As Boolean

    Public ReadOnly Property DataSource() As Evdavia.Engines.cWhatIf
        Get
            ' The engine must already be in gridData's DataContext before Loaded, otherwise the
            ' calls on DataSource hit Nothing.
            Return gridData.GetValue(FrameworkElement.DataContextProperty)
        End Get
    End Property

    Sub New()
        InitializeComponent()

        If IsEvo() Or IsPartner() Then
            MakeEvo(Me)
        End If
    End Sub

    Private Sub WhatIf_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        DataSource.InitEngine()
        btnReset.Content = GetResValue("RESET_WHATIFFORMS", "Reset")

    End Sub

#Region "Header"

    Private Sub btnClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        RaiseEvent CloseClick()
    End Sub

    Private Sub Inner_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Clears any selection at once, so inner list items act as display only and stay
        ' unhighlighted.
        CType(sender, ListBox).SelectedIndex = -1
    End Sub

    Private Sub lstInner_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        CType(sender, ListBox).SelectedIndex = -1

    End Sub

#End Region

#Region "Data"

    Private Sub ColumnData_Scrolled(sender As System.Object, e As System.Windows.Controls.ScrollChangedEventArgs)

        If e.HorizontalChange <> 0 Then
            ' Expects the list's first visual child to be a Border wrapping its ScrollViewer. The
            ' headers follow only horizontal movement and the groups only vertical, each matching
            ' the data list on one axis.
            Dim lstBorder As Border = CType(VisualTreeHelper.GetChild(lstColumnHeaders, 0), Border)
            Dim lstScroll As ScrollViewer = CType(lstBorder.Child, ScrollViewer)
            lstScroll.ScrollToHorizontalOffset(e.HorizontalOffset)
        End If
        If e.VerticalChange <> 0 Then
            Dim lstBorder As Border = CType(VisualTreeHelper.GetChild(lstGroups, 0), Border)
            Dim lstScroll As ScrollViewer = CType(lstBorder.Child, ScrollViewer)
            lstScroll.ScrollToVerticalOffset(e.VerticalOffset)
        End If

    End Sub

    Private Sub ListboxInner_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        CType(sender, ListBox).SelectedIndex = -1
    End Sub
    Private Sub CancelScroll(sender As System.Object, e As System.Windows.Controls.ScrollChangedEventArgs)
        ' Pushes the sender's ScrollViewer back to lstColumnData's current offsets, so it follows
        ' the data list rather than scrolling on its own.
        Dim lstBorder As Border = CType(VisualTreeHelper.GetChild(lstColumnData, 0), Border)
        Dim lstScroll As ScrollViewer = CType(lstBorder.Child, ScrollViewer)
        Dim parentScroll As ScrollViewer = CType(sender, ScrollViewer)

        If e.VerticalChange <> 0 Then
            parentScroll.ScrollToVerticalOffset(lstScroll.VerticalOffset)
        End If
        If e.HorizontalChange <> 0 Then
            parentScroll.ScrollToHorizontalOffset(lstScroll.HorizontalOffset)
        End If

    End Sub
#End Region

#Region "Group Row"

    Private Sub gridItem_MouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        ' Tag holds the row index, and selecting it in both lists highlights the group row and its
        ' data row together.
        Dim index As Integer = sender.Tag
        lstGroups.SelectedIndex = index
        lstColumnData.SelectedIndex = index
        lstColumnData.Focus()
    End Sub

    Private Sub gridItem_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        'Using a mouse down event, as the slider will grab the focus right there
        lstColumnData.Focus()
    End Sub

    Private Sub sliderMain_ValueChanged(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim groupIndex As Integer = sender.Tag
        Dim amount As Double = sender.Value

        gBlnUpdatingChildren = True

        ' The flag stays set across both calls, so children updated here do not trigger their own
        ' column analysis.
        DataSource.AnalyzeGroup(groupIndex, amount)
        DataSource.UpdateChildValues(groupIndex, amount)

        gBlnUpdatingChildren = False
    End Sub
#End Region

#Region "Group Column Rows"
    Private Sub sliderChild_ValueChanged(sender As System.Object, e As System.Windows.RoutedEventArgs)

        If Not gBlnUpdatingChildren Then
            Dim groupIndex As Integer = sender.Tag
            ' The group index comes from Tag and the column index from the attached tag, giving
            ' one cell per child slider.
            Dim colIndex As Integer = AttachedTag.GetObjectTag(sender)
            Dim amount As Double = sender.Value
            DataSource.AnalyzeGroupColumn(groupIndex, colIndex, amount)
        End If


    End Sub

#End Region

    Private Sub btnReset_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnReset.Click
        DataSource.ResetValues()
    End Sub

    Private Sub btnMinimize_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        RaiseEvent MinimizeClick()
    End Sub


End Class
