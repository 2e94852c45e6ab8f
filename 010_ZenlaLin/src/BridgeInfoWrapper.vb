''' <summary>
''' Reads the workbook-level defined name ENG_BI_CORE_LOCATION and trims it to a path: Mid from 3
''' drops the first two characters and the second Mid drops the last one, so ="C:\x" becomes C:\x.
''' Execute builds an SDKInfo from that path and the workbook and copies its HelpFileUrl.
''' HelpPageUrl is Nothing until Execute has run.
''' </summary>
Public Class BridgeInfoWrapper

    Private _excelApp As Microsoft.Office.Interop.Excel.Workbook
    Private mstrHelpPageUrl As String

    Public Sub New(ByVal excelApp As Microsoft.Office.Interop.Excel.Workbook)

        _excelApp = excelApp

    End Sub

    Public Function GetSDKPath() As String
        Dim strTemp As String = _excelApp.Names.Item("ENG_BI_CORE_LOCATION").Value
        strTemp = Mid(strTemp, 3)
        strTemp = Mid(strTemp, 1, Len(strTemp) - 1)
        GetSDKPath = strTemp
    End Function

    Public Sub Execute()

        Dim objSDKInfo As SDKInfo

        objSDKInfo = Nothing

        objSDKInfo = New SDKInfo(GetSDKPath(), _excelApp)
        mstrHelpPageUrl = objSDKInfo.HelpFileUrl

        If Not objSDKInfo Is Nothing Then
            objSDKInfo = Nothing
        End If


    End Sub

    Public ReadOnly Property HelpPageUrl As String
        Get
            Return mstrHelpPageUrl
        End Get
    End Property

End Class
