Option Strict Off
Option Explicit On
Imports ALDATA
''' <summary>
''' A country's site currency: the link that CCountry.SiteCurrency follows to the currency master.
''' </summary>
Public Class CSAASCountrySiteCurrency
    Inherits CDataEntity

    Sub New()
        ' The entity maps to table saas_country_site_currency, with the key column id mapped to
        ' property ID, on the connection string from CSAASDB("").
        MyBase.New("saas_country_site_currency", "id", "ID", New CSAASDB("").ConnectionString, True)
    End Sub

    Protected Overrides Sub SetFieldPropertyMappings()
        AddFieldPropertyMap("fk_country_id", "FKCountryID", CData.SQLFormatEnum.number)
        ' The currency key is read from column fk_currency_id into FKCurrencyID.
        ' CSAASCountryCurrency reads its currency key from fk_currency_master_id instead.
        AddFieldPropertyMap("fk_currency_id", "FKCurrencyID", CData.SQLFormatEnum.number)
    End Sub

    Public Property FKCountryID As Integer
    Public Property FKCurrencyID As Integer

    Public Overrides Function GetNewInstance() As Object
        ' Returns a fresh, empty instance of the same entity type.
        Return New CSAASCountrySiteCurrency
    End Function
End Class
