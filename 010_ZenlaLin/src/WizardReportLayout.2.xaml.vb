' Builds and removes the draggable tiles of the report layout designer. Checking a field toggle
' button adds a tile for it to one of several canvases, and unchecking it removes that tile again.
' A tag string ("DataColumn", "LeftColumn", "CalcColumn", "RowGroup", "RowGroupCustom") picks the
' canvas, the tile's look and the source list box. Each tile is named "ddPanel" plus the button's
' stripped caption, and that name is written back into the button's Tag, which is what the uncheck
' path later hands to RemovePanel. Spacer tiles take random-number names instead. When no tag is
' given, ClickToggleButton and GetListBox work out the target from the selected tab and from which
' context button is marked.
Imports Blacklight.Wpf.Controls
Imports Evdavia.NET.Integration.Interfaces
Imports Evdavia.NET.Integration.Interfaces.RelationshipManagement
Imports Sage.BI.Data
Imports Evdavia.NET.Integration.Base
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls
Imports Evdavia.Engines.Model.Report

Partial Public Class WizardReportLayout
    Inherits System.Windows.Controls.UserControl
    Implements iMenuChild

    ''' <summary>
    ''' One shared generator serves both spacer routines, so their names come from a single
    ''' sequence. Random objects created in quick succession can get the same time-based seed and
    ''' hand out the same numbers.
    ''' </summary>
    Private Shared ReadOnly objSpacerRandom As New Random

#Region "Reporting Methods"

#Region "Panel Routines"

    ''' <summary>
    ''' Builds a DragDockPanel for the toggle button passed as sender (the cast assumes it is one)
    ''' and places it on Host at Left/Top with the given size. The header is the button's caption,
    ''' and the body is its second content value.
    ''' </summary>
    Private Sub AddPanel(ByRef Host As Blacklight.Wpf.Controls.DragDockPanelHostCustom, _
                         ByVal Tag As String, _
                         ByVal Width As Double, ByVal Height As Double, _
                         ByVal Left As Double, ByVal Top As Double, _
                         ByVal sender As Object)

        Dim tbTemp As Primitives.ToggleButton = sender
        ' The panel name is built from the caption with illegal characters stripped. Two captions
        ' that strip to the same text therefore give panels with the same name.
        Dim strName As String = modCommon.StripIllegalChars(tbTemp.Content, False)
        Dim strContent As String = tbTemp.GetContentTwo

        Dim ddShadow As Media.Effects.DropShadowEffect = New Effects.DropShadowEffect
        ddShadow.Color = color.FromArgb(1, 180, 180, 180)
        ddShadow.Opacity = 0.8
        ddShadow.ShadowDepth = 4

        Dim ddpCreated As New DragDockPanel
        ddpCreated.Name = "ddPanel" & strName
        ddpCreated.ToolTip = AddRemoveMessage(tbTemp.ToolTip)
        ddpCreated.Header = tbTemp.Content
        ddpCreated.Content = strContent
        ddpCreated.Width = Width
        ddpCreated.Height = Height

        ' Row-group tiles take the row margin, and every other tag takes the column margin.
        If (Tag = "RowGroup" Or Tag = "RowGroupCustom") Then
            ddpCreated.Margin = thkRowPanelMargin
        Else
            ddpCreated.Margin = thkColumnPanelMargin
        End If

        ' A tag not listed here leaves the panel with its default Style.
        Select Case Tag
            Case "DataColumn"
                ddpCreated.Style = Me.Resources("ReportLayoutDragDockPanelStandardResource")
            Case "LeftColumn"
                ddpCreated.Style = Me.Resources("ReportLayoutDragDockPanelStandardResource")
            Case "CalcColumn"
                ddpCreated.Style = Me.Resources("ReportLayoutDragDockPanelCustomResource")
            Case "RowGroup"
                ddpCreated.Style = Me.Resources("ReportLayoutDragDockPanelStandardRowsResource")
            Case "RowGroupCustom"
                ddpCreated.Style = Me.Resources("ReportLayoutDragDockPanelCustomRowsResource")
        End Select

        ' The foreground comes from the root parent's resources, while the styles above come from
        ' this control's own resources.
        ddpCreated.Foreground = rootParent.Resources("ReportLayoutSelectionStandardForeground")
        ddpCreated.Effect = ddShadow
        ddpCreated.Opacity = 0.92

        ddpCreated.Tag = Tag

        ' Left click and right click go to the custom-panel handlers; the tooltip tells the user
        ' that right click removes the tile.
        AddHandler ddpCreated.Click, AddressOf CustomPanelClick
        AddHandler ddpCreated.RightClick, AddressOf CustomPanelRightClick

        Host.AddPanel(ddpCreated, Left, Top)
        ' Storing the panel name on the button lets a later uncheck find and remove this exact
        ' panel.
        tbTemp.Tag = ddpCreated.Name
    End Sub

    ''' <summary>
    ''' Does the same job as AddPanel for the canvas hosts. Position and size are left to the
    ''' canvas, and only the name, caption, tooltip, tag, brushes and content are passed. Only
    ''' dragPanelCanvas and dragPanelCanvasVert hosts get a tile. With any other host nothing is
    ''' added, but the button's Tag is still set at the end.
    ''' </summary>
    Private Sub AddPanelNew(ByRef Host As UIElement, _
                            ByVal Tag As String, _
                            ByVal sender As Object)

        Dim tbTemp As Primitives.ToggleButton = sender
        Dim strName As String = modCommon.StripIllegalChars(tbTemp.Content, False)
        Dim strContent As String = tbTemp.GetContentTwo

        Dim brBackground As Brush = rootParent.Resources("ReportLayoutSelectionStandardBackground")
        Dim fgForeground = rootParent.Resources("ReportLayoutSelectionStandardForeground")

        ' Standard data, left-column and row-group tiles keep the standard background they start
        ' with. Calculated columns and custom row groups switch to the custom background, and
        ' unknown tags keep the default.
        Select Case Tag
            Case "DataColumn" : brBackground = rootParent.Resources("ReportLayoutSelectionStandardBackground")
            Case "LeftColumn" : brBackground = rootParent.Resources("ReportLayoutSelectionStandardBackground")
            Case "RowGroup" : brBackground = rootParent.Resources("ReportLayoutSelectionStandardBackground")
            Case "CalcColumn" : brBackground = rootParent.Resources("ReportLayoutSelectionCustomBackground")
            Case "RowGroupCustom" : brBackground = rootParent.Resources("ReportLayoutSelectionCustomBackground")
        End Select

        If TypeOf Host Is Blacklight.Wpf.Controls.dragPanelCanvas Then
            ' The current layout-loading flag is passed through to the canvas along with the tile
            ' data.
            CType(Host, Blacklight.Wpf.Controls.dragPanelCanvas).AddDragPanel("ddPanel" & strName, _
                                                                              tbTemp.Content, _
                                                                              AddRemoveMessage(tbTemp.ToolTip), _
                                                                              Tag, _
                                                                              brBackground, _
                                                                              fgForeground, _
                                                                              strContent, gBlnLoadingLayout, Nothing)
        ElseIf TypeOf Host Is Blacklight.Wpf.Controls.dragPanelCanvasVert Then
            CType(Host, Blacklight.Wpf.Controls.dragPanelCanvasVert).AddDragPanel("ddPanel" & strName, _
                                                                              tbTemp.Content, _
                                                                              AddRemoveMessage(tbTemp.ToolTip), _
                                                                              Tag, _
                                                                              brBackground, _
                                                                              fgForeground, _
                                                                              strContent, gBlnLoadingLayout, Nothing)
        End If
        ' The name is built the same way as the one passed to AddDragPanel, so
        ' RemovePanel(tbTemp.Tag) later matches it.
        tbTemp.Tag = "ddPanel" & strName
    End Sub

    ''' <summary>
    ''' Does the spacer version of AddPanel. There is no source button, so Text supplies both the
    ''' header and the tooltip. No button Tag is written, and the tile gets the spacer click
    ''' handlers.
    ''' </summary>
    Private Sub AddSpacerPanel(ByRef Host As Blacklight.Wpf.Controls.DragDockPanelHostCustom, _
                               ByVal Tag As String, _
                               ByVal Width As Double, ByVal Height As Double, _
                               ByVal Left As Double, ByVal Top As Double, _
                               ByVal Text As String)

        Dim ddShadow As Media.Effects.DropShadowEffect = New Effects.DropShadowEffect
        ddShadow.Color = color.FromArgb(1, 180, 180, 180)
        ddShadow.Opacity = 0.8
        ddShadow.ShadowDepth = 4

        Dim objRandomControl As Random = objSpacerRandom
        Dim ddpCreated As New DragDockPanel
        ' The name is the spacer prefix plus a non-negative random integer, for example
        ' "ddPanelSp___Spacer" followed by the drawn number.
        ddpCreated.Name = "ddPanelSp___Spacer" & objRandomControl.Next.ToString
        ddpCreated.ToolTip = AddRemoveMessage(Text)
        ddpCreated.Header = Text
        ddpCreated.Width = Width
        ddpCreated.Height = Height

        ' Row tags choose both the row margin and the row spacer style, and all other tags choose
        ' the column ones.
        If (Tag = "RowGroup" Or Tag = "RowGroupCustom") Then
            ddpCreated.Margin = thkRowPanelMargin
            ddpCreated.Style = Me.Resources("ReportLayoutDragDockPanelRowSpacerResource")
        Else
            ddpCreated.Margin = thkColumnPanelMargin
            ddpCreated.Style = Me.Resources("ReportLayoutDragDockPanelColumnSpacerResource")
        End If

        ddpCreated.Effect = ddShadow
        ddpCreated.Opacity = 0.92

        ddpCreated.Tag = Tag

        AddHandler ddpCreated.Click, AddressOf SpacerPanelClick
        AddHandler ddpCreated.RightClick, AddressOf SpacerPanelRightClick

        Host.AddPanel(ddpCreated, Left, Top)
    End Sub

    ''' <summary>
    ''' Does the canvas-host version of AddSpacerPanel. It uses the spacer tile background and empty
    ''' content, and as in AddPanelNew, hosts of other types add nothing.
    ''' </summary>
    Private Sub AddSpacerPanelNew(ByRef Host As UIElement, _
                                  ByVal Tag As String, _
                                  ByVal Text As String)

        Dim objRandomControl As Random = objSpacerRandom

        Dim fgForeground As Object = rootParent.Resources("ReportLayoutSelectionStandardForeground")

        If TypeOf Host Is Blacklight.Wpf.Controls.dragPanelCanvas Then
            ' Each branch draws its own random number for the name, and only one branch runs per
            ' call.
            CType(Host, Blacklight.Wpf.Controls.dragPanelCanvas).AddDragPanel("ddPanelSp___Spacer" & objRandomControl.Next.ToString, _
                                                                              Text, _
                                                                              AddRemoveMessage(Text), _
                                                                              Tag, _
                                                                              rootParent.Resources("ReportLayoutSpacerTileBackground"), _
                                                                              fgForeground, _
                                                                              "", gBlnLoadingLayout, Nothing)
        ElseIf TypeOf Host Is Blacklight.Wpf.Controls.dragPanelCanvasVert Then
            CType(Host, Blacklight.Wpf.Controls.dragPanelCanvasVert).AddDragPanel("ddPanelSp___Spacer" & objRandomControl.Next.ToString, _
                                                                              Text, _
                                                                              AddRemoveMessage(Text), _
                                                                              Tag, _
                                                                              rootParent.Resources("ReportLayoutSpacerTileBackground"), _
                                                                              fgForeground, _
                                                                              "", gBlnLoadingLayout, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Appends a blank line and the localized right-click hint to the tooltip text. The English
    ''' wording is the fallback. For example, "Sales" becomes "Sales", a blank line, then "Right
    ''' Click to Remove".
    ''' </summary>
    Private Function AddRemoveMessage(source As String) As String
        Dim addMessage As String = modResource.GetResValue("RIGHTCLICK_TO_REMOVE_WIZARDREPORTLAYOUT", "Right Click to Remove")
        Return source & vbCrLf & vbCrLf & addMessage
    End Function

    ''' <summary>
    ''' Puts the size sliders back to their defaults. Width may range from dblMinItemWidth to 100
    ''' and starts at 100. Height has both minimum and maximum at 30, so it is fixed at 30. The four
    ''' size resources are set to the same values.
    ''' </summary>
    Private Sub ResetSizeChanges()
        Me.sliderItemSize.Minimum = dblMinItemWidth
        Me.sliderItemSize.Maximum = 100
        Me.sliderItemSizeHeight.Minimum = 30
        Me.sliderItemSizeHeight.Maximum = 30

        Me.sliderItemSize.Value = 100
        Me.sliderItemSizeHeight.Value = 30

        ' The values are written as Double literals, so anything reading these resources gets
        ' Double values rather than Integer ones.
        Me.Resources("ColumnTBWidth") = 100.0
        Me.Resources("RowTBWidth") = 100.0
        Me.Resources("ColumnTBHeight") = 30.0
        Me.Resources("RowTBHeight") = 30.0
    End Sub

    Private Sub RemoveSpacer(ByVal Name As String, _
                             ByVal Tag As String)

        ResizePanel(Tag)

        GetDDPHost(Tag).RemovePanel(GetPanel(GetDDPHost(Tag), Name))
    End Sub

#End Region

#Region "ToggleButton Routines"

    ''' <summary>
    ''' Every toggle handler first calls ResetToggles, then reads IsChecked. Checked adds a
    ''' data-column tile to ddcHost, and unchecked removes the panel whose name the button stored in
    ''' its Tag.
    ''' </summary>
    Private Sub ToggleButton_Click(sender As Object, e As RoutedEventArgs)
        ResetToggles()
        Dim tbTemp As Primitives.ToggleButton = sender

        If tbTemp.IsChecked Then
            AddPanelNew(Me.ddcHost, "DataColumn", sender)
        Else
            Me.ddcHost.RemovePanel(tbTemp.Tag)
        End If
    End Sub
    ''' <summary>
    ''' Does the same for left columns, which go to ddcHostLeft.
    ''' </summary>
    Private Sub ToggleButtonTC_Click(sender As Object, e As RoutedEventArgs)
        ResetToggles()
        Dim tbTemp As Primitives.ToggleButton = sender

        If tbTemp.IsChecked Then
            AddPanelNew(Me.ddcHostLeft, "LeftColumn", sender)
        Else
            Me.ddcHostLeft.RemovePanel(tbTemp.Tag)
        End If

    End Sub

    ''' <summary>
    ''' Returns True if the stripped name matches a LeftColumns entry in DataSource, or if
    ''' ddcHostLeft already holds a panel named "ddPanel" plus that stripped name. Either match ends
    ''' its loop early.
    ''' </summary>
    Private Function IsLeftColumn(ByVal Name As String) As Boolean
        Dim blnInTC As Boolean = False

        For Each objColumn As ReportColumnSimple In DataSource.LeftColumns
            If objColumn.Name = modCommon.StripIllegalChars(Name, False) Then

                blnInTC = True
                Exit For
            End If
        Next

        ' The loop variable is typed dragPanel, so every child of ddcHostLeft must be one for the
        ' loop to run without a cast failure.
        For Each objPanel As dragPanel In Me.ddcHostLeft.Children
            ' The panel name is stripped as well before comparing, so the "ddPanel" prefix on the
            ' right is compared against a stripped value too.
            If modCommon.StripIllegalChars(objPanel.Name, False) = "ddPanel" & modCommon.StripIllegalChars(Name, False) Then

                blnInTC = True
                Exit For
            End If
        Next

        Return blnInTC
    End Function

    ''' <summary>
    ''' Calculated columns share ddcHost with data columns but are tagged "CalcColumn".
    ''' </summary>
    Private Sub CustomToggleButton_Click(sender As Object, e As RoutedEventArgs)
        ResetToggles()
        Dim tbTemp As Primitives.ToggleButton = sender
        If tbTemp.IsChecked Then

            AddPanelNew(Me.ddcHost, "CalcColumn", sender)

        Else
            Me.ddcHost.RemovePanel(tbTemp.Tag)

        End If

    End Sub

    ''' <summary>
    ''' Row groups go to the vertical row canvas ddcvHostRows.
    ''' </summary>
    Private Sub RowToggleButton_Click(sender As Object, e As RoutedEventArgs)
        ResetToggles()

        Dim tbTemp As Primitives.ToggleButton = sender

        If tbTemp.IsChecked Then

            AddPanelNew(Me.ddcvHostRows, "RowGroup", sender)

        Else
            Me.ddcvHostRows.RemovePanel(tbTemp.Tag)

        End If

    End Sub

    ''' <summary>
    ''' Custom row groups share ddcvHostRows with standard row groups but are tagged
    ''' "RowGroupCustom".
    ''' </summary>
    Private Sub RowCustomToggleButton_Click(sender As Object, e As RoutedEventArgs)
        ResetToggles()

        Dim tbTemp As Primitives.ToggleButton = sender

        If tbTemp.IsChecked Then

            AddPanelNew(Me.ddcvHostRows, "RowGroupCustom", sender)

        Else
            Me.ddcvHostRows.RemovePanel(tbTemp.Tag)

        End If

    End Sub

    Private Sub ToggleButtonsEnabled(ByVal sender As Object, ByVal Switch As Boolean)

    End Sub

    ''' <summary>
    ''' A button counts as marked when its Tag is "X". If neither grouping button has a Tag, the
    ''' quarters family is chosen: Quarters if btnQuarters is marked, otherwise QuartersCustom.
    ''' Otherwise it returns Grouping if btnGrouping is marked, else GroupingCustom. For example,
    ''' btnGrouping "" with btnGroupingCustom "X" gives GroupingCustom.
    ''' </summary>
    Private Function GetSelectedButton() As eContextButton
        If btnGrouping.Tag = "" And btnGroupingCustom.Tag = "" Then
            If btnQuarters.Tag = "X" Then
                Return eContextButton.Quarters
            Else
                Return eContextButton.QuartersCustom
            End If
        Else
            If btnGrouping.Tag = "X" Then
                Return eContextButton.Grouping
            Else
                Return eContextButton.GroupingCustom
            End If
        End If
    End Function

    ''' <summary>
    ''' Any selection other than Grouping or Quarters counts as custom, that is, QuartersCustom or
    ''' GroupingCustom.
    ''' </summary>
    Private Function IsCustomItemSelected() As Boolean
        Dim intSelected As Integer = GetSelectedButton()
        If intSelected = eContextButton.Grouping Or intSelected = eContextButton.Quarters Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' With no tag, reads the selected tab's attached Tag. "Columns" and "Rows" choose their
    ''' standard or custom list from the context buttons, and any other tab gives lstDataItemsText.
    ''' With a tag, the tag maps straight to its list, and unknown tags fall back to lstDataItems.
    ''' </summary>
    Private Function GetListBox(Optional Tag As String = "") As ListBox
        If Tag = "" Then
            Dim tciTemp As TabItem = Me.tcRowColumns.SelectedItem
            Select Case CStr(AttachedProperties.GetTag(tciTemp))
                Case "Columns"
                    If Not IsCustomItemSelected() Then
                        Return Me.lstDataItems
                    Else
                        Return Me.lstCustomItems
                    End If
                Case "Rows"
                    If Not IsCustomItemSelected() Then
                        Return Me.lstRowDataItems
                    Else
                        Return Me.lstRowCustomItems
                    End If
                Case Else
                    Return Me.lstDataItemsText
            End Select
        Else
            Select Case Tag
                Case "LeftColumn"
                    Return Me.lstDataItemsText
                Case "DataColumn"
                    Return Me.lstDataItems
                Case "CalcColumn"
                    Return Me.lstCustomItems
                Case "RowGroup"
                    Return Me.lstRowDataItems
                Case "RowGroupCustom"
                    Return Me.lstRowCustomItems
                Case Else
                    Return Me.lstDataItems
            End Select
        End If

    End Function

    Private Function GetDDPHost(Optional Tag As String = "") As DragDockPanelHostCustom
        If Tag = "" Then
            Dim tciTemp As TabItem = Me.tcRowColumns.SelectedItem
            Select Case tciTemp.Header
                Case "Columns"
                    Return Nothing
                Case "Rows"
                    Return Nothing
                Case Else
                    Return Nothing
            End Select
        Else
            Select Case Tag
                Case "LeftColumn"
                    Return Nothing
                Case "DataColumn"
                    Return Nothing
                Case "CalcColumn"
                    Return Nothing
                Case "RowGroup"
                    Return Nothing
                Case "RowGroupCustom"
                    Return Nothing
                Case Else
                    Return Nothing
            End Select
        End If
    End Function

    ''' <summary>
    ''' A group maps to the row-group tag, and anything else to a data column.
    ''' </summary>
    Private Function GetTag(ByVal Group As Boolean) As String
        If Group Then
            Return "RowGroup"
        Else
            Return "DataColumn"
        End If
    End Function

    ''' <summary>
    ''' Groups are 90 wide, and columns are 20 wide.
    ''' </summary>
    Private Function GetWidth(ByVal Group As Boolean) As Double
        If Group Then
            Return 90
        Else
            Return 20
        End If
    End Function

    ''' <summary>
    ''' Groups are 22 high, and columns use the shared column panel height.
    ''' </summary>
    Private Function GetHeight(ByVal Group As Boolean) As Double
        If Group Then
            Return 22
        Else
            Return dblColumnPanelHeight
        End If
    End Function

    ''' <summary>
    ''' Calls the matching toggle handler directly with a fresh RoutedEventArgs, using the same tab,
    ''' context-button and tag mapping as GetListBox, so the tile lands on the canvas that belongs
    ''' to that list. The handler reads the button's IsChecked, so the caller must set it first to
    ''' choose add or remove. A tag matching no case does nothing.
    ''' </summary>
    Private Sub ClickToggleButton(ByRef tbTemp As Primitives.ToggleButton, Optional Tag As String = "")
        If Tag = "" Then
            Dim tciTemp As TabItem = Me.tcRowColumns.SelectedItem
            Select Case CStr(AttachedProperties.GetTag(tciTemp))
                Case "Columns"
                    If Not IsCustomItemSelected() Then
                        ToggleButton_Click(tbTemp, New System.Windows.RoutedEventArgs)
                    Else
                        CustomToggleButton_Click(tbTemp, New System.Windows.RoutedEventArgs)
                    End If
                Case "Rows"
                    If Not IsCustomItemSelected() Then
                        RowToggleButton_Click(tbTemp, New System.Windows.RoutedEventArgs)
                    Else
                        RowCustomToggleButton_Click(tbTemp, New System.Windows.RoutedEventArgs)
                    End If
                Case Else
                    ToggleButtonTC_Click(tbTemp, New System.Windows.RoutedEventArgs)
            End Select
        Else
            Select Case Tag
                Case "LeftColumn"
                    ToggleButtonTC_Click(tbTemp, New System.Windows.RoutedEventArgs)
                Case "DataColumn"
                    ToggleButton_Click(tbTemp, New System.Windows.RoutedEventArgs)
                Case "CalcColumn"
                    CustomToggleButton_Click(tbTemp, New System.Windows.RoutedEventArgs)
                Case "RowGroup"
                    RowToggleButton_Click(tbTemp, New System.Windows.RoutedEventArgs)
                Case "RowGroupCustom"
                    RowCustomToggleButton_Click(tbTemp, New System.Windows.RoutedEventArgs)
            End Select
        End If
    End Sub

    Private Sub ResizePanel(Optional Tag As String = "")
        If Tag = "" Then
            Dim tciTemp As TabItem = Me.tcRowColumns.SelectedItem
            If tciTemp.Header = "Columns" Then
            End If
        Else
            Select Case Tag
                Case "LeftColumn"
                Case "DataColumn"
                Case "CalcColumn"
                Case "RowGroup"
                Case "RowGroupCustom"
            End Select
        End If

    End Sub


#End Region

#End Region

End Class
