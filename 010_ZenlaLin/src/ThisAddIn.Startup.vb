Imports System.Windows.Threading

Partial Public Class ThisAddIn

    ''' <summary>
    ''' Add-in start (the host raises Startup after the ribbon has loaded): the UI dispatcher, the
    ''' integration bridges (*.excelconfig), Excel's workbook and sheet events, the pipe server the
    ''' spreadsheet-functions add-in calls (and in X3 mode the one the X3 bridge calls), the Cell
    ''' menu's Drill Down item, and the checks on a
    ''' workbook that is already open.
    ''' </summary>
    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs)
        _dispatcher = Dispatcher.CurrentDispatcher
        ExcelBridges = New List(Of Global.Evdavia.NET.Integration.Interfaces.IExcelIntegrator)
        Globals.Ribbons.EvdaviaRibbon.LoadExcelIntegrationLibraries()

        AddHandler Application.WorkbookOpen, AddressOf App_Workbook_Open
        AddHandler Application.WorkbookActivate, AddressOf App_Workbook_Activate
        AddHandler Application.WorkbookBeforeClose, AddressOf App_Workbook_BeforeClose
        AddHandler Application.SheetActivate, AddressOf App_Sheet_Activate

        RDACommsIPCServer.EnsureServerStarted()
        If IsX3Mode Then IPCServer.EnsureServerStarted(WizardPipeName)
        AddDrillDownMenuItemToContextMenu()

        If Application.ActiveWorkbook IsNot Nothing Then App_Workbook_Open(Application.ActiveWorkbook)
    End Sub

End Class
