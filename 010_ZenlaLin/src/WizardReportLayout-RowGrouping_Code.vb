' Drives the row-grouping and formula-building parts of the report layout wizard. Each of the
' three row-grouping buttons slides out a PropertySetterRows panel inside its own border, while
' the R2 and R3 select buttons switch between picking a field through the selection panel and
' resetting it. Context-menu commands on the formula toggle buttons pack a formula's values into
' canvasFormulaBuilder.Tag, and CreateFormulaBuilder reads them back by index to build a
' WizardFormulaBuilder that slides up inside borderFormulaBuilder. Tags carry the shared
' open/closed state: a button Tag of "X" means its panel is open, and a border Tag of Nothing
' tells the animation-completed handler to discard the child. Destructive actions go through
' AskQuestion, which blocks the screen until qcMain raises Yes or No.
Imports System.Windows.Controls.Primitives
Imports System.Diagnostics.CodeAnalysis
Imports ALXLBIRNDR
Imports ZenlaLin.Evdavia.Engine.ReportLayoutEngine
Imports System.Windows.Media.Animation
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows

Partial Public Class WizardReportLayout
    Inherits System.Windows.Controls.UserControl



#Region "Row Grouping 1"

    ''' <summary>
    ''' Opens the first row-grouping panel; the "X" Tag is what btnRowGrouping1_Click checks on the
    ''' next click to route it to CloseBorderRowGrouping1 instead.
    ''' </summary>
    Private Sub OpenBorderRowGrouping1()

        btnRowGrouping1.Tag = "X"

        ToggleButtonsEnabled(btnRowGrouping1, False)


        AnimateBorderRowGrouping1(True)

    End Sub

    ''' <summary>
    ''' Closes the first row-grouping panel and returns its button to the closed state, whether the
    ''' close came from the button or from the panel's own close event.
    ''' </summary>
    Private Sub CloseBorderRowGrouping1()


        ' When borderHeading carries a non-empty Tag, CloseSelectionPanel runs first so the
        ' selection panel is not left showing after this panel slides away; a Nothing Tag compares
        ' equal to "" in VB, so an unset Tag skips this.
        If borderHeading.Tag <> "" Then
            CloseSelectionPanel(False, False)
        End If


        AnimateBorderRowGrouping1(False)
        ToggleButtonsEnabled(btnRowGrouping1, True)
        btnRowGrouping1.Tag = ""


        ' The button is unchecked explicitly because a close raised by the panel's close event
        ' does not pass through a button click.
        btnRowGrouping1.IsChecked = False

    End Sub

    ''' <summary>
    ''' Slides the border open or shut by animating Width and Canvas.Left together over 0.3 s.
    ''' Opening builds a fresh child each time, and its Width sets both the target width and how far
    ''' left the border moves: a 250-wide control ends at Width 250 and Left -250, so the panel
    ''' grows leftwards from its anchor.
    ''' </summary>
    Private Sub AnimateBorderRowGrouping1(ByVal Open As Boolean)

        Dim duration = 0.3
        Dim TargetAniWidth As DoubleAnimation
        Dim TargetAniLeft As DoubleAnimation
        If Open = True Then

            Dim NewControl As PropertySetterRows = CreateRowGrouping1Control()


            Dim TargetLeft As Double = 0
            TargetAniWidth = New DoubleAnimation(NewControl.Width, TimeSpan.FromSeconds(duration))


            TargetAniLeft = New DoubleAnimation(TargetLeft - NewControl.Width, TimeSpan.FromSeconds(duration))

            ' Stores the resting Left (0) so the close branch knows where to slide back to; a
            ' non-Nothing Tag also tells BorderRowGrouping1Animated that the panel is open.
            borderRowGrouping1.Tag = TargetLeft
        Else
            TargetAniWidth = New DoubleAnimation(0, TimeSpan.FromSeconds(duration))
            ' Animates Left back to the stored value, then clears the Tag, which marks the panel
            ' closed for the completion handler.
            TargetAniLeft = New DoubleAnimation(borderRowGrouping1.Tag, TimeSpan.FromSeconds(duration))
            borderRowGrouping1.Tag = Nothing
        End If


        ' Only the width animation reports completion; both animations share the same duration, so
        ' they finish together.
        AddHandler TargetAniWidth.Completed, AddressOf BorderRowGrouping1Animated

        borderRowGrouping1.BeginAnimation(Border.WidthProperty, TargetAniWidth)

        borderRowGrouping1.BeginAnimation(Canvas.LeftProperty, TargetAniLeft)

    End Sub

    ''' <summary>
    ''' Runs when a width animation ends. After a close (Tag Nothing) it drops the
    ''' PropertySetterRows child, so the next open starts from a newly created control. After an
    ''' open the Tag holds 0 and the child stays.
    ''' </summary>
    Private Sub BorderRowGrouping1Animated(ByVal sender As Object, ByVal e As System.EventArgs)

        If IsNothing(borderRowGrouping1.Tag) = True Then
            borderRowGrouping1.Child = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Builds the panel content from the current RowGroupingField1 and wires its close and set
    ''' events. It places the control in the border before returning it, so the caller can read its
    ''' Width.
    ''' </summary>
    Private Function CreateRowGrouping1Control() As PropertySetterRows

        Dim NewControl As New PropertySetterRows

        NewControl.InitPropertySetter("RowGrouping1", Me.RowGroupingField1, True)
        NewControl.Tag = "RowGrouping1"

        AddHandler NewControl.CloseClick, AddressOf RowGrouping1CloseClick
        AddHandler NewControl.SetClick, AddressOf RowGrouping1SetClick

        borderRowGrouping1.Child = NewControl
        borderRowGrouping1.RenderTransform = New ScaleTransform(1, 1)

        Return NewControl

    End Function

    Private Sub RowGrouping1CloseClick()
        CloseBorderRowGrouping1()
    End Sub


    ''' <summary>
    ''' Choosing a new first grouping field clears existing row selections, so confirmation is asked
    ''' only when there is something to lose. With no field set yet, or with no children in
    ''' ddcvHostRows, the selection panel opens straight away.
    ''' </summary>
    Private Sub RowGrouping1SetClick(ByVal sender As Object)

        If String.IsNullOrEmpty(RowGroupingField1) Or ddcvHostRows.Children.Count = 0 Then
            Call OpenSelectionPanel(False, sender, Nothing)
        Else
            AskQuestion(GetResValue("SURE_CLEAR_SELECTED_ROWS_WIZARDREPORTLAYOUT_ROWGROUPING1SETCLICK", "Are you sure?\r\nThis will clear all selected Row items."), "RowGrouping1Set", sender)
        End If

    End Sub

    ''' <summary>
    ''' Uses the same guard as RowGrouping1SetClick in reverse: with no field or no hosted rows
    ''' there is nothing to clear, so it returns without asking. Otherwise the question carries the
    ''' "RowGrouping1Clear" tag and the panel.
    ''' </summary>
    Private Sub RowGrouping1ClearClick(ByVal sender As PropertySetterRows)

        If String.IsNullOrEmpty(RowGroupingField1) Or ddcvHostRows.Children.Count = 0 Then
            Exit Sub
        End If


        AskQuestion(GetResValue("SURE_CLEAR_SELECTED_ROWS_WIZARDREPORTLAYOUT_ROWGROUPING1CLEARCLICK", "Are you sure?\r\nThis will clear all selected Row items."), "RowGrouping1Clear", sender)


    End Sub

    ''' <summary>
    ''' The Tag decides the direction; an unset (Nothing) Tag compares equal to "" in VB, so the
    ''' first click opens the panel.
    ''' </summary>
    Private Sub btnRowGrouping1_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnRowGrouping1.Click

        If btnRowGrouping1.Tag = "" Then
            OpenBorderRowGrouping1()
        Else
            CloseBorderRowGrouping1()
        End If
    End Sub

    ''' <summary>
    ''' Carries out a confirmed change of the first grouping field. The selection panel opens for
    ''' the given object, and then the clear-all rows/columns handler is invoked directly with a
    ''' fresh RoutedEventArgs.
    ''' </summary>
    Private Sub RowGrouping1Set(ByRef ObjectTag As Object)

        ToggleButtonsEnabled(btnRowGrouping1, False)
        OpenSelectionPanel(False, ObjectTag, Nothing)


        btnClearAllRowsColumns_Click(btnClearAllRowsColumns, New System.Windows.RoutedEventArgs)


    End Sub
    ''' <summary>
    ''' ObjectTag is typed Object, so SetTextboxValue is a late-bound call and the object must
    ''' expose that method, as PropertySetterRows does in RowGrouping2ClearClick. The field is
    ''' emptied before the clear-all handler runs.
    ''' </summary>
    Private Sub RowGrouping1Clear(ByRef ObjectTag As Object)


        ObjectTag.SetTextboxValue("")

        RowGroupingField1 = ""

        btnClearAllRowsColumns_Click(btnClearAllRowsColumns, New System.Windows.RoutedEventArgs)


    End Sub

#End Region


    ''' <summary>
    ''' Acts as a two-state button whose Tag holds the state. Nothing means no second grouping field
    ''' is chosen, so a click opens the selection panel for tbRowGroup2Desc and relabels the button
    ''' Clear. "X" means a click resets the description, field and display value and relabels the
    ''' button Select.
    ''' </summary>
    Private Sub btnSelectR2_Click(ByVal sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSelectR2.Click


        If btnSelectR2.Tag = Nothing Then

            tbRowGroup2Desc.Tag = "RowGrouping2"
            OpenSelectionPanel(False, tbRowGroup2Desc, btnSelectR2)

            btnSelectR2.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
            btnSelectR2.Tag = "X"


        Else
            tbRowGroup2Desc.Text = GetResValue("NONE1_WIZARDREPORTLAYOUT", "(none)")
            RowGroupingField2 = ""
            RowGroupingField2Display = ""

            btnSelectR2.Content = GetResValue("SELECT_PROPERTYSETTER", "Select")
            btnSelectR2.Tag = Nothing

        End If


    End Sub


#Region "Row Grouping 2"


    ''' <summary>
    ''' Mirrors OpenBorderRowGrouping1 for the second grouping slot, using btnRowGrouping2's Tag as
    ''' the open flag.
    ''' </summary>
    Private Sub OpenBorderRowGrouping2()

        btnRowGrouping2.Tag = "X"

        ToggleButtonsEnabled(btnRowGrouping2, False)


        AnimateBorderRowGrouping2(True)

    End Sub

    ''' <summary>
    ''' Follows the same close order as the first slot: selection panel first, then the slide-out,
    ''' then the button is re-enabled, marked closed and unchecked.
    ''' </summary>
    Private Sub CloseBorderRowGrouping2()


        If borderHeading.Tag <> "" Then
            CloseSelectionPanel(False, False)
        End If


        AnimateBorderRowGrouping2(False)
        ToggleButtonsEnabled(btnRowGrouping2, True)
        btnRowGrouping2.Tag = ""


        btnRowGrouping2.IsChecked = False

    End Sub

    ''' <summary>
    ''' Same Width/Left slide as the first slot; the border Tag again holds the resting Left while
    ''' open and becomes Nothing once closing starts.
    ''' </summary>
    Private Sub AnimateBorderRowGrouping2(ByVal Open As Boolean)

        Dim duration = 0.3
        Dim TargetAniWidth As DoubleAnimation
        Dim TargetAniLeft As DoubleAnimation
        If Open = True Then

            Dim NewControl As PropertySetterRows = CreateRowGrouping2Control()


            Dim TargetLeft As Double = 0
            TargetAniWidth = New DoubleAnimation(NewControl.Width, TimeSpan.FromSeconds(duration))


            TargetAniLeft = New DoubleAnimation(TargetLeft - NewControl.Width, TimeSpan.FromSeconds(duration))

            borderRowGrouping2.Tag = TargetLeft
        Else
            TargetAniWidth = New DoubleAnimation(0, TimeSpan.FromSeconds(duration))
            TargetAniLeft = New DoubleAnimation(borderRowGrouping2.Tag, TimeSpan.FromSeconds(duration))
            borderRowGrouping2.Tag = Nothing
        End If


        AddHandler TargetAniWidth.Completed, AddressOf BorderRowGrouping2Animated

        borderRowGrouping2.BeginAnimation(Border.WidthProperty, TargetAniWidth)

        borderRowGrouping2.BeginAnimation(Canvas.LeftProperty, TargetAniLeft)

    End Sub

    ''' <summary>
    ''' Drops the second panel's child only after a close has finished.
    ''' </summary>
    Private Sub BorderRowGrouping2Animated(ByVal sender As Object, ByVal e As System.EventArgs)

        If IsNothing(borderRowGrouping2.Tag) = True Then
            borderRowGrouping2.Child = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Unlike the first slot, this panel also wires ClearClick, and its set and clear actions take
    ''' effect at once, with no confirmation and no clearing of selected rows and columns.
    ''' </summary>
    Private Function CreateRowGrouping2Control() As PropertySetterRows

        Dim NewControl As New PropertySetterRows

        NewControl.InitPropertySetter("RowGrouping2", RowGroupingField2, False)
        NewControl.Tag = "RowGrouping2"

        AddHandler NewControl.CloseClick, AddressOf RowGrouping2CloseClick
        AddHandler NewControl.SetClick, AddressOf RowGrouping2SetClick
        AddHandler NewControl.ClearClick, AddressOf RowGrouping2ClearClick

        borderRowGrouping2.Child = NewControl
        borderRowGrouping2.RenderTransform = New ScaleTransform(1, 1)

        Return NewControl

    End Function

    Private Sub RowGrouping2CloseClick()
        CloseBorderRowGrouping2()
    End Sub


    ''' <summary>
    ''' Changing the second-level field opens the selection panel directly, with no question asked.
    ''' </summary>
    Private Sub RowGrouping2SetClick(ByVal sender As Object)

        OpenSelectionPanel(False, sender, Nothing)

    End Sub

    ''' <summary>
    ''' Clears the panel's text box and the stored field immediately, without confirmation.
    ''' </summary>
    Private Sub RowGrouping2ClearClick(ByVal sender As PropertySetterRows)

        sender.SetTextboxValue("")
        RowGroupingField2 = ""

    End Sub

    Private Sub btnRowGrouping2_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnRowGrouping2.Click

        If btnRowGrouping2.Tag = "" Then
            OpenBorderRowGrouping2()
        Else
            CloseBorderRowGrouping2()
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Same two-state select/clear toggle as btnSelectR2_Click, applied to the third grouping slot
    ''' and its description text block.
    ''' </summary>
    Private Sub btnSelectR3_Click(ByVal sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSelectR3.Click

        If btnSelectR3.Tag = Nothing Then

            tbRowGroup3Desc.Tag = "RowGrouping3"
            OpenSelectionPanel(False, tbRowGroup3Desc, btnSelectR3)

            btnSelectR3.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
            btnSelectR3.Tag = "X"

        Else
            tbRowGroup3Desc.Text = GetResValue("NONE1_WIZARDREPORTLAYOUT", "(none)")
            RowGroupingField3 = ""
            RowGroupingField3Display = ""

            btnSelectR3.Content = GetResValue("SELECT_PROPERTYSETTER", "Select")
            btnSelectR3.Tag = Nothing

        End If


    End Sub

#Region "Row Grouping 3"


    ''' <summary>
    ''' Mirrors the first slot's open sequence for the third grouping panel.
    ''' </summary>
    Private Sub OpenBorderRowGrouping3()

        btnRowGrouping3.Tag = "X"

        ToggleButtonsEnabled(btnRowGrouping3, False)


        AnimateBorderRowGrouping3(True)

    End Sub

    ''' <summary>
    ''' Same close order as the other slots, ending with btnRowGrouping3 unchecked.
    ''' </summary>
    Private Sub CloseBorderRowGrouping3()


        If borderHeading.Tag <> "" Then
            CloseSelectionPanel(False, False)
        End If


        AnimateBorderRowGrouping3(False)
        ToggleButtonsEnabled(btnRowGrouping3, True)
        btnRowGrouping3.Tag = ""


        btnRowGrouping3.IsChecked = False

    End Sub

    ''' <summary>
    ''' Same Width/Left slide as the other slots, keyed on borderRowGrouping3's Tag.
    ''' </summary>
    Private Sub AnimateBorderRowGrouping3(ByVal Open As Boolean)

        Dim duration = 0.3
        Dim TargetAniWidth As DoubleAnimation
        Dim TargetAniLeft As DoubleAnimation
        If Open = True Then

            Dim NewControl As PropertySetterRows = CreateRowGrouping3Control()


            Dim TargetLeft As Double = 0
            TargetAniWidth = New DoubleAnimation(NewControl.Width, TimeSpan.FromSeconds(duration))


            TargetAniLeft = New DoubleAnimation(TargetLeft - NewControl.Width, TimeSpan.FromSeconds(duration))

            borderRowGrouping3.Tag = TargetLeft
        Else
            TargetAniWidth = New DoubleAnimation(0, TimeSpan.FromSeconds(duration))
            TargetAniLeft = New DoubleAnimation(borderRowGrouping3.Tag, TimeSpan.FromSeconds(duration))
            borderRowGrouping3.Tag = Nothing
        End If


        AddHandler TargetAniWidth.Completed, AddressOf BorderRowGrouping3Animated


        borderRowGrouping3.BeginAnimation(Border.WidthProperty, TargetAniWidth)

        borderRowGrouping3.BeginAnimation(Canvas.LeftProperty, TargetAniLeft)

    End Sub

    Private Sub BorderRowGrouping3Animated(ByVal sender As Object, ByVal e As System.EventArgs)

        If IsNothing(borderRowGrouping3.Tag) = True Then
            borderRowGrouping3.Child = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Same as the second slot's builder, except the panel label comes from the
    ''' "ZENLALIN_REPORTLAYOUT_ROWGROUPING3" resource with "RowGrouping3" as fallback, while the
    ''' control Tag stays a fixed string.
    ''' </summary>
    Private Function CreateRowGrouping3Control() As PropertySetterRows

        Dim NewControl As New PropertySetterRows

        NewControl.InitPropertySetter(GetResValue("ZENLALIN_REPORTLAYOUT_ROWGROUPING3", "RowGrouping3"), RowGroupingField3, False)
        NewControl.Tag = "RowGrouping3"

        AddHandler NewControl.CloseClick, AddressOf RowGrouping3CloseClick
        AddHandler NewControl.SetClick, AddressOf RowGrouping3SetClick
        AddHandler NewControl.ClearClick, AddressOf RowGrouping3ClearClick

        borderRowGrouping3.Child = NewControl
        borderRowGrouping3.RenderTransform = New ScaleTransform(1, 1)

        Return NewControl

    End Function

    Private Sub RowGrouping3CloseClick()
        CloseBorderRowGrouping3()
    End Sub


    Private Sub RowGrouping3SetClick(ByVal sender As Object)

        OpenSelectionPanel(False, sender, Nothing)

    End Sub

    ''' <summary>
    ''' Clears the third field immediately, as the second slot does.
    ''' </summary>
    Private Sub RowGrouping3ClearClick(ByVal sender As PropertySetterRows)

        sender.SetTextboxValue("")
        RowGroupingField3 = ""

    End Sub

    Private Sub btnRowGrouping3_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnRowGrouping3.Click

        If btnRowGrouping3.Tag = "" Then
            OpenBorderRowGrouping3()
        Else
            CloseBorderRowGrouping3()
        End If
    End Sub

#End Region

#Region "Formula Builder"

    ''' <summary>
    ''' Edit command for a row formula: walks from the clicked MenuItem to its ContextMenu and then
    ''' to PlacementTarget, the ToggleButton the menu was opened on, and copies that button's values
    ''' into canvasFormulaBuilder.Tag.
    ''' </summary>
    Private Sub tbThisRow_ContextMenu_EditFormula_Click(ByVal sender As Object, e As System.EventArgs)

        Dim mnuItemArg = CType(sender, System.Windows.Controls.MenuItem)
        Dim contextmenuArg = CType(mnuItemArg.Parent, System.Windows.Controls.ContextMenu)
        Dim tbThisRow = CType(contextmenuArg.PlacementTarget, ToggleButton)

        ' This order is a contract with CreateFormulaBuilder, which reads index 0 as formula, 1 as
        ' ID, 2 as name, 3 as IsPercentage and 4 as IsVariance. So Content holds the formula,
        ' ContentThree the ID and ContentTwo the name.
        Dim Stuff As New ArrayList
        Stuff.Add(tbThisRow.Content)
        Stuff.Add(tbThisRow.GetValue(ToggleButtonExtra.ContentThreeProperty))
        Stuff.Add(tbThisRow.GetValue(ToggleButtonExtra.ContentTwoProperty))
        Stuff.Add(tbThisRow.GetValue(ToggleButtonExtra.IsPercentageProperty))
        Stuff.Add(tbThisRow.GetValue(ToggleButtonExtra.IsVarianceProperty))
        canvasFormulaBuilder.Tag = Stuff

        ' True selects the row builder, which reads row calculation parts and saves through
        ' RowFormulaBuilderSaveClick.
        OpenFormulaBuilder(True)

    End Sub


    ''' <summary>
    ''' Only asks; AskQuestion keeps the "DeleteRowFormula" tag and the target button for the answer
    ''' handlers.
    ''' </summary>
    Private Sub tbThisRow_ContextMenu_Delete_Click(ByVal sender As Object, e As System.Windows.RoutedEventArgs)

        Dim mnuItemArg = CType(sender, System.Windows.Controls.MenuItem)
        Dim contextmenuArg = CType(mnuItemArg.Parent, System.Windows.Controls.ContextMenu)
        Dim tbThisRow = CType(contextmenuArg.PlacementTarget, ToggleButton)

        AskQuestion(GetResValue("ZENLALIN_WIZARDREPORTLAYOUT_DELETE_FORMULA", "Delete this Formula?"), "DeleteRowFormula", tbThisRow)
    End Sub


    ''' <summary>
    ''' A new row formula needs a first grouping field, so with none set the command does nothing. A
    ''' Nothing Tag makes CreateFormulaBuilder start from an empty name, formula and ID.
    ''' </summary>
    Private Sub tbThisRow_ContextMenu_NewFormula_Click(ByVal sender As Object, e As System.EventArgs)

        If String.IsNullOrEmpty(RowGroupingField1) Then
            Exit Sub
        End If

        canvasFormulaBuilder.Tag = Nothing
        OpenFormulaBuilder(True)

    End Sub

    ''' <summary>
    ''' Column counterpart of the row edit command: the same five values in the same order, but the
    ''' builder opens in column mode.
    ''' </summary>
    Private Sub tbThis_ContextMenu_EditFormula_Click(ByVal sender As Object, e As System.EventArgs)

        Dim mnuItemArg = CType(sender, System.Windows.Controls.MenuItem)
        Dim contextmenuArg = CType(mnuItemArg.Parent, System.Windows.Controls.ContextMenu)
        Dim tbThis = CType(contextmenuArg.PlacementTarget, ToggleButton)

        Dim Stuff As New ArrayList
        Stuff.Add(tbThis.Content)
        Stuff.Add(tbThis.GetValue(ToggleButtonExtra.ContentThreeProperty))
        Stuff.Add(tbThis.GetValue(ToggleButtonExtra.ContentTwoProperty))
        Stuff.Add(tbThis.GetValue(ToggleButtonExtra.IsPercentageProperty))
        Stuff.Add(tbThis.GetValue(ToggleButtonExtra.IsVarianceProperty))

        canvasFormulaBuilder.Tag = Stuff

        OpenFormulaBuilder()

    End Sub


    ''' <summary>
    ''' Asks under the "DeleteFormula" tag, which is distinct from the row version so the two
    ''' deletions can be told apart.
    ''' </summary>
    Private Sub tbThis_ContextMenu_Delete_Click(ByVal sender As Object, e As System.Windows.RoutedEventArgs)

        Dim mnuItemArg = CType(sender, System.Windows.Controls.MenuItem)
        Dim contextmenuArg = CType(mnuItemArg.Parent, System.Windows.Controls.ContextMenu)
        Dim tbThis = CType(contextmenuArg.PlacementTarget, ToggleButton)

        AskQuestion(GetResValue("ZENLALIN_WIZARDREPORTLAYOUT_DELETE_FORMULA", "Delete this Formula?"), "DeleteFormula", tbThis)

    End Sub


    ''' <summary>
    ''' Column formulas have no grouping-field precondition; clearing the Tag starts a blank
    ''' formula.
    ''' </summary>
    Private Sub tbThis_ContextMenu_NewFormula_Click(ByVal sender As Object, e As System.EventArgs)
        canvasFormulaBuilder.Tag = Nothing
        OpenFormulaBuilder()
    End Sub

    ''' <summary>
    ''' Switches the screen into formula-builder mode before the slide starts. The builder canvas
    ''' becomes visible and clickable, the row-grouping canvas is hidden, and the top and
    ''' bottom-left buttons stop taking clicks, with the bottom-left ones dimmed to 0.4.
    ''' FormulaBuilderAnimated reverses each of these after a close.
    ''' </summary>
    Private Sub OpenFormulaBuilder(Optional ByVal RowBuilder As Boolean = False)
        canvasFormulaBuilder.IsHitTestVisible = True
        canvasFormulaBuilder.Opacity = 1
        canvasRowGrouping.Opacity = 0
        gridBottomLeftButtons.Opacity = 0.4
        canvasTopButtons.IsHitTestVisible = False
        gridBottomLeftButtons.IsHitTestVisible = False

        AnimateFormulaBuilder(True, RowBuilder)

    End Sub

    Private Sub CloseFormulaBuilder()

        AnimateFormulaBuilder(False)

    End Sub

    ''' <summary>
    ''' Slides the builder border over 0.5 s by animating Height and Canvas.Top together.
    ''' </summary>
    Private Sub AnimateFormulaBuilder(ByVal Open As Boolean, Optional ByVal RowBuilder As Boolean = False)

        Dim duration = 0.5
        Dim TargetAniHeight As DoubleAnimation
        Dim TargetAniTop As DoubleAnimation
        If Open = True Then

            Dim NewControl As WizardFormulaBuilder = CreateFormulaBuilder(RowBuilder)


            ' The extra 10 leaves room beyond the builder's own height; a 300-high builder gives a
            ' target height of 310.
            Dim TargetHeight As Double = NewControl.Height + 10

            Dim TopWas As Double = Canvas.GetTop(borderFormulaBuilder)

            TargetAniHeight = New DoubleAnimation(TargetHeight, TimeSpan.FromSeconds(duration))
            ' Top runs from TopWas + TargetHeight to TopWas - TargetHeight, so with TopWas 500 and
            ' TargetHeight 310 it moves from 810 to 190. TopWas is saved in the Tag for the close
            ' branch.
            TargetAniTop = New DoubleAnimation(TopWas + TargetHeight, TopWas - TargetHeight, TimeSpan.FromSeconds(duration))
            borderFormulaBuilder.Tag = TopWas

            ' Only the opening Top animation gets this handler, which releases Canvas.Top once the
            ' slide ends.
            AddHandler TargetAniTop.Completed, AddressOf daDecreaseTop_Completed

        Else
            TargetAniHeight = New DoubleAnimation(0, TimeSpan.FromSeconds(duration))
            ' Closing shrinks Height to 0 and moves Top back to the saved TopWas; the Nothing Tag
            ' then tells FormulaBuilderAnimated to restore the screen.
            TargetAniTop = New DoubleAnimation(borderFormulaBuilder.Tag, TimeSpan.FromSeconds(duration))
            borderFormulaBuilder.Tag = Nothing
        End If


        ' Attached on both open and close, but the handler acts only when the Tag is Nothing,
        ' which happens only after a close.
        AddHandler TargetAniHeight.Completed, AddressOf FormulaBuilderAnimated
        borderFormulaBuilder.BeginAnimation(Border.HeightProperty, TargetAniHeight)
        borderFormulaBuilder.BeginAnimation(Canvas.TopProperty, TargetAniTop)
    End Sub

    ''' <summary>
    ''' BeginAnimation with Nothing removes the Top animation, so Canvas.Top is no longer held at
    ''' the animation's end value and returns to its non-animated value.
    ''' </summary>
    Private Sub daDecreaseTop_Completed(ByVal sender As Object, ByVal e As System.EventArgs)
        borderFormulaBuilder.BeginAnimation(Canvas.TopProperty, Nothing)
    End Sub

    ''' <summary>
    ''' Builds a new WizardFormulaBuilder each time the builder opens. When canvasFormulaBuilder.Tag
    ''' holds the five-item list from an edit command, those values prefill the builder; when it is
    ''' Nothing, empty strings and False flags describe a new formula.
    ''' </summary>
    Private Function CreateFormulaBuilder(ByVal RowBuilder As Boolean) As WizardFormulaBuilder

        Dim NewBuilder As New WizardFormulaBuilder(rootParent)
        Dim CalcName As String = ""
        Dim CalcID As String = ""
        Dim CalcFormula As String = ""

        Dim IsPercentage As Boolean = False
        Dim IsVariance As Boolean = False

        If Not IsNothing(canvasFormulaBuilder.Tag) Then

            ' Tag is Object, so these indexes are late-bound lookups into the ArrayList stored by
            ' the edit commands.
            CalcFormula = canvasFormulaBuilder.Tag(0)
            CalcID = canvasFormulaBuilder.Tag(1)
            CalcName = canvasFormulaBuilder.Tag(2)

            IsPercentage = canvasFormulaBuilder.Tag(3)
            IsVariance = canvasFormulaBuilder.Tag(4)

        End If

        ' Row mode gives the builder the row calculation parts for the ID plus DataRows and
        ' CustomRows, and routes Save to RowFormulaBuilderSaveClick. Column mode uses the column
        ' equivalents and FormulaBuilderSaveClick. Both pass the current item width and height
        ' slider values.
        If RowBuilder = True Then
            Call NewBuilder.InitBuilder(CalcName, CalcFormula, CalcID, DataSource.GetRowCalcParts(CalcID), DataSource.DataRows, DataSource.CustomRows, _
                                        sliderItemSize.Value, sliderItemSizeHeight.Value, True, IsPercentage, IsVariance)
            AddHandler NewBuilder.SaveClick, AddressOf RowFormulaBuilderSaveClick
        Else
            Call NewBuilder.InitBuilder(CalcName, CalcFormula, CalcID, DataSource.GetCalcParts(CalcID), DataSource.DataColumns, DataSource.CustomColumns, _
                                         sliderItemSize.Value, sliderItemSizeHeight.Value, False, IsPercentage, IsVariance)
            AddHandler NewBuilder.SaveClick, AddressOf FormulaBuilderSaveClick

        End If

        AddHandler NewBuilder.CloseClick, AddressOf FormulaBuilderCloseClick


        ' Setting the border's Child replaces any builder still held there.
        borderFormulaBuilder.Child = NewBuilder
        borderFormulaBuilder.RenderTransform = New ScaleTransform(1, 1)

        Return NewBuilder

    End Function

    ''' <summary>
    ''' Runs when the Height animation completes. After a close it undoes every change
    ''' OpenFormulaBuilder made and drops the builder, so the next open creates a fresh one.
    ''' </summary>
    Private Sub FormulaBuilderAnimated(ByVal sender As Object, ByVal e As System.EventArgs)

        If IsNothing(borderFormulaBuilder.Tag) = True Then
            canvasFormulaBuilder.IsHitTestVisible = False
            canvasFormulaBuilder.Opacity = 0
            canvasRowGrouping.Opacity = 1
            gridBottomLeftButtons.Opacity = 1

            canvasTopButtons.IsHitTestVisible = True
            gridBottomLeftButtons.IsHitTestVisible = True
            borderFormulaBuilder.Child = Nothing
        End If

    End Sub

    Private Sub FormulaBuilderCloseClick()

        CloseFormulaBuilder()

    End Sub


    ''' <summary>
    ''' Saves a column formula only if DataSource.ParseCalculation accepts it. On rejection the
    ''' builder stays open, a message is shown and nothing is saved.
    ''' </summary>
    Private Sub FormulaBuilderSaveClick(ByVal Formula As String, ByVal Id As String, ByVal Name As String, ByVal NewFormula As Boolean, ByVal Percentage As Boolean, Variance As Boolean)

        Dim OutReason As String = ""
        If DataSource.ParseCalculation(Formula, OutReason) = True Then
            ' The builder starts closing before the save, and the wait cursor covers only the
            ' SaveCalculation call.
            CloseFormulaBuilder()

            Me.Cursor = System.Windows.Input.Cursors.Wait

            DataSource.SaveCalculation(Formula, Id, Name, NewFormula, Percentage, Variance)

            Me.Cursor = System.Windows.Input.Cursors.Arrow
        Else
            ShowMessage(GetResValue("REPORTDESIGNER_NEWFORMULA_INVALID_FORMULA_ENTERED", "The formula appears to be invalid. Please check your formula."), "")
        End If

    End Sub

    ''' <summary>
    ''' Row version of the save: ParseRowCalculation validates the formula, and SaveRowCalculation
    ''' receives the formula, ID, name, new-formula flag and percentage flag.
    ''' </summary>
    Private Sub RowFormulaBuilderSaveClick(ByVal Formula As String, ByVal Id As String, ByVal Name As String, ByVal NewFormula As Boolean, ByVal Percentage As Boolean, Variance As Boolean)

        Dim OutReason As String = ""
        If DataSource.ParseRowCalculation(Formula, OutReason) = True Then
            CloseFormulaBuilder()

            Me.Cursor = System.Windows.Input.Cursors.Wait

            DataSource.SaveRowCalculation(Formula, Id, Name, NewFormula, Percentage)

            Me.Cursor = System.Windows.Input.Cursors.Arrow
        Else
            ShowMessage(GetResValue("REPORTDESIGNER_NEWFORMULA_INVALID_FORMULA_ENTERED", "The formula appears to be invalid. Please check your formula."), "")
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Shows the shared confirmation panel and blocks the rest of the screen. The AnsweredTag goes
    ''' on qcMain.Tag and the object it concerns on border1.Tag, where the Yes/No handlers can find
    ''' what the question was about. The blocker rectangle is shown, and ToggleButtonsEnabled is
    ''' called with no button and the bottom-left grid disabled.
    ''' </summary>
    Private Sub AskQuestion(ByVal Question As String, ByVal AnsweredTag As String, ByVal ObjectTag As Object)

        qcMain.AskQuestion(Question)
        qcMain.IsHitTestVisible = True
        qcMain.Tag = AnsweredTag
        border1.Tag = ObjectTag
        rectBlockerMessage.Visibility = Visibility.Visible

        ToggleButtonsEnabled(Nothing, False)
        gridBottomLeftButtons.IsEnabled = False

        ' Opacity animates toward 100 over one second, and WPF draws any opacity of 1 or more as
        ' fully opaque. Starting from 0, the panel is fully visible after about the first
        ' hundredth of that second.
        Dim daShow As New DoubleAnimation(100, TimeSpan.FromSeconds(1))
        qcMain.BeginAnimation(UIElement.OpacityProperty, daShow)

    End Sub

    ''' <summary>
    ''' Reverses AskQuestion. The fade-out takes 0.2 s, but hit testing and the blocker are switched
    ''' off at once, so the screen is usable while the panel is still fading.
    ''' </summary>
    Private Sub HideQuestion()

        Dim daHide As New DoubleAnimation(0, TimeSpan.FromSeconds(0.2))
        qcMain.BeginAnimation(UIElement.OpacityProperty, daHide)
        qcMain.IsHitTestVisible = False
        rectBlockerMessage.Visibility = Visibility.Hidden

        ToggleButtonsEnabled(Nothing, True)
        gridBottomLeftButtons.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Hiding comes first so that HideQuestion's re-enabling of the buttons cannot override any
    ''' state QuestionDenied sets afterwards.
    ''' </summary>
    Private Sub qcMain_NoClick() Handles qcMain.NoClick

        HideQuestion()
        QuestionDenied()

    End Sub

    ''' <summary>
    ''' Same order as the No path, so any button state QuestionConfirmed sets is not undone by
    ''' HideQuestion.
    ''' </summary>
    Private Sub qcMain_YesClick() Handles qcMain.YesClick

        HideQuestion()
        QuestionConfirmed()

    End Sub


End Class
