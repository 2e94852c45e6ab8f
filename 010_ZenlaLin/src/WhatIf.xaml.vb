' A WPF user control that shows a what-if analysis, with its engine object taken from gridData's
' data context. On Loaded it plays an intro storyboard. When the intro finishes it posts engine
' initialisation at idle priority. After that, slider moves pass straight into the engine's
' analysis methods. Dragging the header reports the press point to the host through ControlMoved,
' both on mouse move and on a 50 ms timer that keeps firing while the drag is held. Closing plays
' an outro storyboard before raising CloseClick.
#Region "Imports"

Imports ZenlaLin.Evdavia.Engines
Imports System
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports ALXLBISDK

#End Region

Partial Public Class WhatIf
    Inherits System.Windows.Controls.UserControl

#Region "Events"

    Public Event CloseClick()
    Public Event MinimizeClick()
    Public Event ControlMoved(ByVal ClickPosition As Point)

#End Region

#Region "Dep Props"
    ''' <summary>
    ''' Reads DataContext from gridData rather than from the control itself, so the engine object
    ''' must be set on, or inherited by, that grid before any slider, reset or init handler runs.
    ''' </summary>
    Public ReadOnly Property DataSource() As Evdavia.Engines.cWhatIf
        Get
            Return gridData.GetValue(FrameworkElement.DataContextProperty)
        End Get
    End Property

#End Region

#Region "Constructor"
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        If modCommon.IsEvo() Or modCommon.IsPartner Then Call modCommon.MakeEvo(Me)

    End Sub

#End Region

#Region "Intro Outro"

    ''' <summary>
    ''' The timer is created here because the header press handler starts it, so no drag can begin
    ''' before Loaded. The captions fall back to the English text when no resource value is found.
    ''' </summary>
    Private Sub WhatIf_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim lSb As Storyboard
        lSb = Resources("IntroMe")
        ' Removing the handler before adding it keeps exactly one Completed handler on the shared
        ' storyboard resource if Loaded fires again, so engine initialisation is not queued twice.
        RemoveHandler lSb.Completed, AddressOf IntroMe_Completed
        AddHandler lSb.Completed, AddressOf IntroMe_Completed
        lSb.Begin(Me)
        textBlock.Text = GetResValue("WHAT_IF_ANALYZER_WHATIF", "What-If-Analyzer")
        btnReset.Content = GetResValue("RESET_WHATIF", "Reset")
        textBlock1.Text = GetResValue("SLIDE_TO_VIEW_WHATIF", "Slide to view")
        tbLoading.Text = GetResValue("LOADING_WHATIF", "Loading...")
        gDTTimer = New System.Windows.Threading.DispatcherTimer()
        gDTTimer.Interval = TimeSpan.FromMilliseconds(50)
        AddHandler gDTTimer.Tick, AddressOf gDTTimer_Tick
    End Sub


    ''' <summary>
    ''' Posting at ApplicationIdle lets the finished intro render and settle before the possibly
    ''' slow InitEngine call blocks the UI thread.
    ''' </summary>
    Private Sub IntroMe_Completed()
        Dim lDelegate As New TheDelegate(AddressOf InitDataSourceDispatcher)
        Dispatcher.BeginInvoke(lDelegate, System.Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub


    ''' <summary>
    ''' The loading text and cursor are reset only after InitEngine returns, so the user sees the
    ''' loading state for the whole initialisation.
    ''' </summary>
    Private Sub InitDataSourceDispatcher()
        DataSource.InitEngine()

        tbLoading.Visibility = Visibility.Collapsed
        Cursor = Cursors.Arrow
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim lSb As Storyboard
        lSb = Resources("OutroMe")
        ' Removing before adding keeps exactly one Completed handler on the outro storyboard,
        ' however many times Close is pressed.
        RemoveHandler lSb.Completed, AddressOf OutroMe_Completed
        AddHandler lSb.Completed, AddressOf OutroMe_Completed
        lSb.Begin(Me)
    End Sub

    ''' <summary>
    ''' Raised only after the outro ends, so the host can remove the control without cutting the
    ''' animation short.
    ''' </summary>
    Private Sub OutroMe_Completed()

        RaiseEvent CloseClick()
    End Sub

#End Region

#Region "Props..."

    Private Sub Slider_Changed(ByRef sender As Object)
        lstMain.SelectedItem = sender
    End Sub

    ''' <summary>
    ''' The slider's Tag must hold the Label to update; a value of 12.5 shows as "12.5%", formatted
    ''' with the current culture.
    ''' </summary>
    Private Sub InnerSlider_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim lSlider As Slider = sender
        Dim lLabel As Label = lSlider.Tag

        lLabel.Content = lSlider.Value & "%"
    End Sub

    ''' <summary>
    ''' Clearing the selection straight away means inner lists never keep a highlighted item.
    ''' </summary>
    Private Sub Inner_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim lLst As ListBox = sender
        lLst.SelectedIndex = -1
    End Sub

    Private Sub grid_PreviewMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
    End Sub

    ''' <summary>
    ''' Thickness is a structure, so the changed copy must be written back to the resource. A
    ''' horizontal offset of 120 sets Left to 120 and leaves the other sides as they were.
    ''' </summary>
    Private Sub svMain_ScrollChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.ScrollChangedEventArgs)
        Dim lNewLeft As Double
        lNewLeft = e.HorizontalOffset
        Dim lThk As Thickness = Resources("BigDescThickness")
        lThk.Left = lNewLeft

        Resources("BigDescThickness") = lThk

    End Sub


    Private Sub lstInner_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim lLst As ListBox = sender
        lLst.SelectedIndex = -1
    End Sub

#End Region

#Region "Resizing..."

    ''' <summary>
    ''' gridHeader.Tag doubles as drag state: it holds the press point relative to the header while
    ''' dragging and Nothing otherwise. A press while Tag is already set ends the drag instead of
    ''' starting a new one.
    ''' </summary>
    Private Sub gridHeader_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gridHeader.PreviewMouseLeftButtonDown
        If gridHeader.Tag Is Nothing Then
            gridHeader.Tag = New Point(e.GetPosition(sender).X, e.GetPosition(sender).Y)
            gDTTimer.Start()
            Return
        End If
        gridHeader.Tag = Nothing

    End Sub

    Dim gDTTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' The tick stops the timer and restarts it only while a drag is active. ControlMoved therefore
    ''' repeats about every 50 ms even when the mouse is still, and the timer stays stopped once Tag
    ''' is cleared.
    ''' </summary>
    Private Sub gDTTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        sender.Stop()
        If Not gridHeader.Tag Is Nothing Then
            RaiseEvent ControlMoved(gridHeader.Tag)
            sender.Start()
        End If


    End Sub

    Private Sub gridHeader_PreviewMouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gridHeader.PreviewMouseLeftButtonUp
        gridHeader.Tag = Nothing
    End Sub

    Private Sub gridHeader_PreviewMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles gridHeader.PreviewMouseMove
        If Not gridHeader.Tag Is Nothing Then
            RaiseEvent ControlMoved(gridHeader.Tag)
        End If
    End Sub

    ''' <summary>
    ''' Clearing Tag here leaves no pending drag for the timer or the move handler when one of the
    ''' header buttons is pressed.
    ''' </summary>
    Private Sub Button_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles btnClose.PreviewMouseLeftButtonDown, btnMinimize.PreviewMouseLeftButtonDown, btnReset.PreviewMouseLeftButtonDown
        gridHeader.Tag = Nothing
    End Sub

    ''' <summary>
    ''' Mirrors the data list's scrolling onto the headers horizontally and onto the groups
    ''' vertically. It reaches each list's ScrollViewer through a template whose first visual child
    ''' must be a Border wrapping it. A nonzero change converts to True.
    ''' </summary>
    Private Sub ColumnData_Scrolled(ByVal sender As Object, ByVal e As System.Windows.Controls.ScrollChangedEventArgs)
        Dim lBorder As Border
        Dim lScrlVwr As ScrollViewer
        If e.HorizontalChange Then
            lBorder = VisualTreeHelper.GetChild(lstColumnHeaders, 0)
            lScrlVwr = lBorder.Child
            lScrlVwr.ScrollToHorizontalOffset(e.HorizontalOffset)
        End If


        If e.VerticalChange Then
            lBorder = VisualTreeHelper.GetChild(lstGroups, 0)
            lScrlVwr = lBorder.Child
            lScrlVwr.ScrollToVerticalOffset(e.VerticalOffset)
        End If

    End Sub

    Private Sub ListboxInner_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim lLst As ListBox = sender
        lLst.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Snaps the outer viewer back to the inner data list's offsets, so scrolling is driven only by
    ''' lstColumnData's own viewer.
    ''' </summary>
    Private Sub CancelScroll(ByVal sender As Object, ByVal e As System.Windows.Controls.ScrollChangedEventArgs)
        Dim lBorder As Border
        lBorder = VisualTreeHelper.GetChild(lstColumnData, 0)

        Dim lScrlVwrInner, lScrlVwrOuter As ScrollViewer
        lScrlVwrInner = lBorder.Child
        lScrlVwrOuter = sender

        If e.VerticalChange <> 0 Then
            lScrlVwrOuter.ScrollToVerticalOffset(lScrlVwrInner.VerticalOffset)
        End If
        If e.HorizontalChange <> 0 Then
            lScrlVwrOuter.ScrollToHorizontalOffset(lScrlVwrInner.HorizontalOffset)
        End If

    End Sub

    ''' <summary>
    ''' The row index comes from the element's Tag and is selected in both lists, so the group row
    ''' and the data row highlight together.
    ''' </summary>
    Private Sub gridItem_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim lIndex As Integer
        lIndex = sender.Tag
        lstGroups.SelectedIndex = lIndex
        lstColumnData.SelectedIndex = lIndex

        lstColumnData.Focus()
    End Sub

    Private Sub gridItem_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        lstColumnData.Focus()
    End Sub

    ''' <summary>
    ''' Set while a group slider pushes values to its child sliders, so those programmatic changes
    ''' are not analysed again column by column.
    ''' </summary>
    Dim gBlnUpdatingChildren As Boolean

    ''' <summary>
    ''' The group is analysed first, then its children are updated. The flag wraps both calls so
    ''' child ValueChanged events raised meanwhile return early.
    ''' </summary>
    Private Sub sliderMain_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim lIndex As Integer
        Dim lValue As Double
        lIndex = sender.Tag
        lValue = sender.Value

        gBlnUpdatingChildren = True
        DataSource.AnalyzeGroup(lIndex, lValue)
        DataSource.UpdateChildValues(lIndex, lValue)
        gBlnUpdatingChildren = False

    End Sub


    ''' <summary>
    ''' Tag holds the column index and the attached tag holds the group number; both are passed to
    ''' AnalyzeGroupColumn.
    ''' </summary>
    Private Sub sliderChild_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If gBlnUpdatingChildren Then Return
        Dim lIndex As Integer
        Dim lGroupNum As Integer
        Dim lValue As Double
        lIndex = sender.Tag
        lGroupNum = AttachedTag.GetObjectTag(sender)
        lValue = sender.Value

        DataSource.AnalyzeGroupColumn(lIndex, lGroupNum, lValue)

    End Sub


    Private Sub btnReset_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnReset.Click
        DataSource.ResetValues()
    End Sub

    Private Sub btnMinimize_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        RaiseEvent MinimizeClick()
    End Sub


    ''' <summary>
    ''' The menu's placement target must be a Grid whose second child is the slider. Setting the
    ''' value to 0 goes through that slider's ValueChanged handler whenever the value actually
    ''' changes.
    ''' </summary>
    Private Sub Group_EnterValue(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim lMnuItem As MenuItem = sender
        Dim lCntxtMenu As ContextMenu = lMnuItem.Parent
        Dim lGrid As Grid = lCntxtMenu.PlacementTarget
        Dim lSlider As Slider = lGrid.Children(1)
        If Not lSlider Is Nothing Then
            lSlider.Value = 0

        End If

    End Sub
#End Region

#Region "Delegates"
    ''' <summary>
    ''' Parameterless delegate used to hand InitDataSourceDispatcher to Dispatcher.BeginInvoke.
    ''' </summary>
    Delegate Sub TheDelegate()
#End Region

End Class
