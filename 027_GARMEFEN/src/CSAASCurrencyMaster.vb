Option Strict Off
Option Explicit On
Imports ALDATA
''' <summary>
''' A currency of the SaaS database, read by its ID for CCountry.
''' </summary>
Public Class CSAASCurrencyMaster
    Inherits CDataEntity

    Sub New()
        MyBase.New("saas_currency_master", "id", "ID", New CSAASDB("").ConnectionString, True)
    End Sub

    Protected Overrides Sub SetFieldPropertyMappings()
    End Sub

    Public Overrides Function GetNewInstance() As Object
        Return New CSAASCurrencyMaster
    End Function
End Class
