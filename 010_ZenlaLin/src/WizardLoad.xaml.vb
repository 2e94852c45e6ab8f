' Lets the user pick a report layout from preset panels and edit, copy, generate or delete it. The
' view stays passive: edit, copy, generate and back clicks are forwarded to the host through the
' ButtonClicked event as a command name plus a layout tag. Delete first asks for confirmation
' through the qcMain overlay. While that question is open, its type is kept in qcMain.Tag and the
' clicked control in gridLoad.Tag. The Yes and No handlers read and clear both before acting.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports ZenlaLin.Evdavia.Engines
Imports Evdavia.NET.Integration.Interfaces

''' <summary>
''' Interaction logic for WizardLoad.xaml
''' </summary>
Public Class WizardLoad : Inherits System.Windows.Controls.UserControl : Implements iMenuChild

  Dim Test As New modResource.ResourceItem

  Public Event ButtonClicked As iMenuChild.ButtonClickedEventHandler Implements iMenuChild.ButtonClicked


#Region " Class "
  ''' <summary>
  ''' The datasource for the LayoutMenu
  ''' </summary>
  Public ReadOnly Property DataSource() As cLoadLayout
    Get
      ' Reads the DataContext of gridLoad. DirectCast returns Nothing when no context is set and
      ' throws when the context is of another type.
      Return DirectCast(gridLoad.GetValue(FrameworkElement.DataContextProperty), cLoadLayout)
    End Get
  End Property

#End Region


#Region " New & Load "

  ''' <summary>
  ''' Constructor for New Load
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub New()
    InitializeComponent()

    ' A theme failure is only reported under "LoadNew", so construction still goes on to add the
    ' string resources below.
    Try
      If Globals.ThisAddIn.ThemeLoaded Then
        modCommon.RemoveDefaultThemeFromDictionary(Me.Resources)
        qcMain.RemoveDefaultTheme()
      End If
    Catch ex As Exception
      AppErrorHandler(ex.Message, "LoadNew")
    End Try

    ' These keys are added after InitializeComponent. ResourceDictionary.Add throws if any key is
    ' already present, so none may be declared in the XAML resources.
    Me.Resources.Add("Edit", modResource.GetResValue("EDIT_WIZARDLOAD", "Edit"))
    Me.Resources.Add("Copy", modResource.GetResValue("COPY_WIZARDLOAD", "Copy"))
    Me.Resources.Add("Delete", modResource.GetResValue("DELETE_WIZARDLOAD", "Delete"))
    Me.Resources.Add("Generate", modResource.GetResValue("GENERATE_WIZARDLOAD", "Generate"))
  End Sub

#End Region

  Private Sub WizardLoad_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    ' Each label gets a localized value, with the given English text used as the default when no
    ' resource is found.
    textBlock.Text = modResource.GetResValue("LOAD_LAYOUT_WIZARDLOAD", "Load Layout")

    'layoutpresent
    lblActualBudgetVariance.Content = modResource.GetResValue("ACTUAL_BUDGET_VARIANCE_WIZARDLOAD", "Actual / Budget / Variance / Blank 1-12 & YTD")
    lblActualPriorBlank.Content = modResource.GetResValue("ACTUAL_PRIOR_BLANK_WIZARDLOAD", "Actual / Prior / Blank 1-12 & YTD")
    lblActualBudgetPior.Content = modResource.GetResValue("ACTUAL_BUDGET_PRIOR_WIZARDLOAD", "Actual / Budget / Prior / Blank 1-12 & YTD")
    lblActual.Content = modResource.GetResValue("ACTUAL_WIZARDLOAD", "ACtual 1-12 & YTD")
    lblActualBlankBudget.Content = modResource.GetResValue("ACTUAL_BLANK_BUDGET_WIZARDLOAD", "Actual 1-12 / Blank / Budget 1-12 & YTD")

    btnPreset1_BS.Content = modResource.GetResValue("EDIT_LAYOUT1_WIZARDLOAD", "Edit Layout")
    btnPreset1_IS.Content = modResource.GetResValue("COPY_LAYOUT1_WIZARDLOAD", "Copy Layout")
    btnPreset1_Run.Content = modResource.GetResValue("GENERATE1_WIZARDLOAD", "Generate")

    btnPreset2_BS.Content = modResource.GetResValue("EDIT_LAYOUT2_WIZARDLOAD", "Edit Layout")
    btnPreset2_IS.Content = modResource.GetResValue("COPY_LAYOUT2_WIZARDLOAD", "Copy Layout")
    btnPreset2_Run.Content = modResource.GetResValue("GENERATE2_WIZARDLOAD", "Generate")


    btnPreset3_BS.Content = modResource.GetResValue("EDIT_LAYOUT3_WIZARDLOAD", "Edit Layout")
    btnPreset3_IS.Content = modResource.GetResValue("COPY_LAYOUT3_WIZARDLOAD", "Copy Layout")
    btnPreset3_Run.Content = modResource.GetResValue("GENERATE3_WIZARDLOAD", "Generate")

    btnPreset4_BS.Content = modResource.GetResValue("EDIT_LAYOUT4_WIZARDLOAD", "Edit Layout")
    btnPreset4_IS.Content = modResource.GetResValue("COPY_LAYOUT4_WIZARDLOAD", "Copy Layout")
    btnPreset4_Run.Content = modResource.GetResValue("GENERATE4_WIZARDLOAD", "Generate")

    'buttons
    btnBrowse.Content = modResource.GetResValue("BROWSE_WIZARDLOAD", "Browse")

    btnClose.Content = modResource.GetResValue("BACK_WIZARDLOAD", "Back")
  End Sub

  Private Sub btnClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnClose.Click
    ' The host receives "CLOSE" with an empty argument, since going back concerns no particular
    ' layout.
    RaiseEvent ButtonClicked("CLOSE", "")
  End Sub


  ''' <summary>
  ''' No setup is needed when the host initializes this child, so the call returns at once.
  ''' </summary>
  Private Sub iMenuChild_InitMenuChild() Implements iMenuChild.InitMenuChild
    Return

  End Sub
  
#Region " View Workings "

  ''' <summary>
  ''' The clicked button must sit directly in a StackPanel whose Tag names the layout. Any other
  ''' parent makes CType throw.
  ''' </summary>
  Private Sub btnEditLayout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

    Dim btn As System.Windows.Controls.Button = CType(sender, System.Windows.Controls.Button)
    Dim ToggleStack As StackPanel = CType(btn.Parent, StackPanel)
    RaiseEvent ButtonClicked("ReportLayout", CStr(ToggleStack.Tag))
  End Sub

  Private Sub btnCopyLayout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

    Dim btn As System.Windows.Controls.Button = CType(sender, System.Windows.Controls.Button)
    Dim ToggleStack As StackPanel = CType(btn.Parent, StackPanel)
    RaiseEvent ButtonClicked("CopyReportLayout", CStr(ToggleStack.Tag))
  End Sub


  Private Sub btnGenerateLayout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

    Dim btn As System.Windows.Controls.Button = CType(sender, System.Windows.Controls.Button)
    Dim ToggleStack As StackPanel = CType(btn.Parent, StackPanel)
    RaiseEvent ButtonClicked("RunReport", CStr(ToggleStack.Tag))
  End Sub

  ''' <summary>
  ''' The question shows the sender's Tag, and the sender itself is handed on as the object to act
  ''' on once the user confirms.
  ''' </summary>
  Private Sub btnDeleteLayout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

    AskQuestion(String.Format(modResource.GetResValue("ZENLALIN_WIZARDLOAD_PERMANENTLY_DELETE_LAYOUT", "Are you sure you want to permanently delete the layout '{0}' ?"),
     DirectCast(sender, System.Windows.Controls.Control).Tag), "DeleteLayout", sender)
  End Sub

  ''' <summary>
  ''' The two tags carry the pending action until Yes or No fires. The blocker rectangle stops
  ''' clicks on the page while the question fades in over one second.
  ''' </summary>
  Private Sub AskQuestion(ByVal Question As String, ByVal AnsweredTag As String, ByVal ObjectTag As Object)
    qcMain.AskQuestion(Question)
    qcMain.IsHitTestVisible = True
    qcMain.Tag = AnsweredTag
    gridLoad.Tag = ObjectTag
    rectBlockerMessage.Visibility = Windows.Visibility.Visible
    Dim da As New DoubleAnimation(1, TimeSpan.FromSeconds(1))
    qcMain.BeginAnimation(UIElement.OpacityProperty, da)
  End Sub

  ''' <summary>
  ''' Hit testing is switched off at once, so the overlay takes no clicks during its 0.2 second
  ''' fade.
  ''' </summary>
  Private Sub HideQuestion()
    Dim da As New DoubleAnimation(0, TimeSpan.FromSeconds(0.2))
    qcMain.BeginAnimation(UIElement.OpacityProperty, da)
    qcMain.IsHitTestVisible = False
    rectBlockerMessage.Visibility = Windows.Visibility.Collapsed
  End Sub

  ''' <summary>
  ''' The overlay is hidden before the answer is handled, so a new question asked from the handler
  ''' starts from a hidden overlay.
  ''' </summary>
  Private Sub qcMain_NoClick() Handles qcMain.NoClick
    HideQuestion()
    QuestionDenied()
  End Sub

  Private Sub qcMain_YesClick() Handles qcMain.YesClick
    HideQuestion()
    QuestionConfirmed()
  End Sub

  ''' <summary>
  ''' The pending state is copied to locals and cleared first. A second answer therefore finds an
  ''' empty tag and does nothing.
  ''' </summary>
  Private Sub QuestionConfirmed()
    Dim AnsweredTag As String = CStr(qcMain.Tag)
    Dim ObjectTag As Object = gridLoad.Tag
    qcMain.Tag = ""
    gridLoad.Tag = Nothing

    ' Tags other than "DeleteLayout" are ignored.
    Select Case AnsweredTag
      Case "DeleteLayout"
        ' The layout is deleted by the sender's ContentTwo value, not by the Tag shown in the
        ' question. The ribbon menus are then refreshed.
        Me.DataSource.DeleteLayout(CStr(CType(ObjectTag, System.Windows.Controls.Control).GetValue(ToggleButtonExtra.ContentTwoProperty)))
        UpdateRibbonMenus()
    End Select
  End Sub

  ''' <summary>
  ''' Denial only clears the pending state, so nothing is changed.
  ''' </summary>
  Private Sub QuestionDenied()
    qcMain.Tag = ""
    gridLoad.Tag = Nothing
  End Sub

#End Region

End Class
