' Drives the rows, columns and page setup step of the wizard and hands navigation to its host.
' Each button raises the iMenuChild ButtonClicked event with a destination tag and an empty
' argument string. The host decides what to show next. The page's data is whatever object is bound
' as the DataContext of CanvasDS, read through DataSource as a cRCPSetup. InitMenuChild starts
' that object's engine, so the binding has to exist before the host calls it. Loaded only
' localises the captions.
Imports System.Windows

Partial Public Class WizardRowColPageSetup

    Implements iMenuChild

    Public Event ButtonClicked(ByVal Tag As String, ByVal Args As String) Implements iMenuChild.ButtonClicked

    Public ReadOnly Property DataSource As Evdavia.Engines.cRCPSetup
        Get
            ' GetValue returns Object and the value is converted to cRCPSetup on return, so each
            ' read reflects the current binding on CanvasDS.
            Return CanvasDS.GetValue(DataContextProperty)
        End Get
    End Property

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        ' The Back button sends "NewLayout" because the tag names the page to go to, not the
        ' button that was pressed.
        RaiseEvent ButtonClicked("NewLayout", "")
    End Sub

    Private Sub btnMainMenu_Click(sender As Object, e As RoutedEventArgs) Handles btnMainMenu.Click
        RaiseEvent ButtonClicked("MainMenu", "")
    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNext.Click
        RaiseEvent ButtonClicked("ReportLayout", "")
    End Sub

    ''' <summary>
    ''' This could be optimized further by having a flag in the constructor which says that it's OK to init the engine here
    ''' </summary>
    Private Sub iMenuChild_InitMenuChild() Implements iMenuChild.InitMenuChild


        ' This runs every time the host calls InitMenuChild, and it goes through DataSource, so
        ' CanvasDS must already hold its DataContext.
        DataSource.InitEngine()
    End Sub

    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        tbRowsColumns.Text = modResource.GetResValue("ROWS_AND_COLUMNS_WIZARDROWCOLPAGESETUP", "Rows & Columns")
        tbRow.Text = modResource.GetResValue("ROW_WIZARDROWCOLPAGESETUP", "Row")
        lblSelectRowGroupingSource.Content = modResource.GetResValue("SELECT_ROW_GROUPING_SOURCE_WIZARDROWCOLPAGESETUP", "1. Select Row grouping source:")
        tbColumn.Text = modResource.GetResValue("COLUMN_WIZARDROWCOLPAGESETUP", "Column")
        lblSelectColumnGroupingSource.Content = modResource.GetResValue("SELECT_COLUMN_GROUPING_SOURCE_WIZARDROWCOLPAGESETUP", "Select Column grouping source:")
        tbPage.Text = modResource.GetResValue("PAGE_WIZARDROWCOLPAGESETUP", "Page")
        lblSelectPageFieldSource.Content = modResource.GetResValue("SELECT_PAGE_FIELD_SOURCE_WIZARDROWCOLPAGESETUP", "Select Page field source:")
        btnMainMenu.Content = modResource.GetResValue("MAIN_MENU_WIZARDROWCOLPAGESETUP", "Main Menu")
        btnClose.Content = modResource.GetResValue("BACK_WIZARDROWCOLPAGESETUP", "Back")
        btnNext.Content = modResource.GetResValue("NEXT_WIZARDROWCOLPAGESETUP", "Next")

    End Sub

End Class
