Partial Public Class EvdaviaRibbon

    ''' <summary>
    ''' Ribbon start: reads the add-in's config (X3 and developer mode), sets the captions, and shows
    ''' the ribbon as with no report loaded; the X3 group only in X3 mode, the developer group only
    ''' in developer mode.
    ''' </summary>
    Private Sub EvdaviaRibbon_Load(ByVal sender As Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonUIEventArgs)
        Globals.ThisAddIn.LoadX3ConfigFile()
        LoadFields()
        LoadToolsFields()
        ToggleNoDocumentLoaded(True)
        ToggleNoDistDocumentLoaded(True)
        grpDistribution.Visible = False
        If Globals.ThisAddIn.IsX3Mode Then ToggleX3ConnectedMode(False) Else HideX3Buttons()
        grpDevMode.Visible = Globals.ThisAddIn.IsDevMode
    End Sub

End Class
