''' <summary>
''' Exception with no state whose message is always the text of resource
''' ERR_REPORT_DESIGNER_NOT_LICENSED.
''' </summary>
Friend Class ReportDesignerNotLicensedException
    Inherits Exception

    Public Overrides ReadOnly Property Message As String
        Get
            Return StringResourceTable.GetStringByResourceID("ERR_REPORT_DESIGNER_NOT_LICENSED")
        End Get
    End Property

End Class
