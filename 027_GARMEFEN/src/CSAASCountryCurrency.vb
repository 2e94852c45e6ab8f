Option Strict Off
Option Explicit On
Imports ALDATA
''' <summary>
''' A country's currency: the link that CCountry.Currency follows to the currency master.
''' </summary>
Public Class CSAASCountryCurrency
    Inherits CDataEntity

    Sub New()
        ' The entity maps to table saas_country_currency, with the key column id mapped to
        ' property ID, on the connection string from CSAASDB("").
        MyBase.New("saas_country_currency", "id", "ID", New CSAASDB("").ConnectionString, True)
    End Sub

    Protected Overrides Sub SetFieldPropertyMappings()
        ' Both foreign keys, to the country and to the currency master, are mapped as numbers.
        AddFieldPropertyMap("fk_country_id", "FKCountryID", CData.SQLFormatEnum.number)
        AddFieldPropertyMap("fk_currency_master_id", "FKCurrencyMasterID", CData.SQLFormatEnum.number)
    End Sub

    Public Property FKCountryID As Integer
    Public Property FKCurrencyMasterID As Integer

    Public Overrides Function GetNewInstance() As Object
        ' Returns a fresh, empty instance of the same entity type.
        Return New CSAASCountryCurrency
    End Function
End Class
