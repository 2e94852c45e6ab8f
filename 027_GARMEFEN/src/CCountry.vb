' Maps one row of the saas_country table, keyed by its id column, to an entity with a Name
' property and two lazily loaded currency objects. Each currency is reached through a link entity
' filtered on this country's ID, and the resulting currency master is then loaded by its own ID.
' Both results are cached in fields on first read.
Option Strict Off
Option Explicit On
Imports ALDATA
Public Class CCountry
    Inherits CDataEntity

#Region "Constructor"
    Sub New()
        ' Table name, key column, key property and a connection string from CSAASDB go to the base
        ' entity.
        MyBase.New("saas_country", "id", "ID", New CSAASDB("").ConnectionString, True)
    End Sub

    Protected Overrides Sub SetFieldPropertyMappings()
        ' Binds the name column to Name, formatted as SQL text.
        AddFieldPropertyMap("name", "Name", CData.SQLFormatEnum.text)
    End Sub

#End Region

#Region "Properties"
    Dim mstrName As String
    Public Property Name
        Get
            Return mstrName
        End Get
        Set(ByVal Value)
            mstrName = Value
        End Set
    End Property


    Dim mobjSiteCurrency As CSAASCurrencyMaster
    Public ReadOnly Property SiteCurrency() As CSAASCurrencyMaster
        Get
            ' Loaded only once; a later change of ID does not refresh the cached currency.
            If mobjSiteCurrency Is Nothing Then
                Dim objSiteCurrency As New CSAASCountrySiteCurrency
                Dim objFilter As CDataEntityFilter
                objFilter = objSiteCurrency.GetNewFilter
                objFilter.AddExpression(Nothing, New CDataEntityProperty("FkCountryID"), New CDEExprOperator(CDEExprOperator.Types.equal), ID)
                ' Takes the first matching link row; any further matches are ignored.
                objSiteCurrency = CType(objSiteCurrency.GetListOf(objFilter)(0), CSAASCountrySiteCurrency)
                mobjSiteCurrency = New CSAASCurrencyMaster
                mobjSiteCurrency.GetByID(objSiteCurrency.FKCurrencyID)
            End If
            Return mobjSiteCurrency
        End Get
    End Property

    Dim mobjCurrency As CSAASCurrencyMaster
    Public ReadOnly Property Currency() As CSAASCurrencyMaster
        Get
            If mobjCurrency Is Nothing Then
                Dim objCurrnecy As New CSAASCountryCurrency
                Dim objFilter As CDataEntityFilter
                objFilter = objCurrnecy.GetNewFilter
                objFilter.AddExpression(Nothing, New CDataEntityProperty("FKCountryID"), New CDEExprOperator(CDEExprOperator.Types.equal), ID)
                ' Same two-step lookup as SiteCurrency, but through the country-currency link and
                ' its FKCurrencyMasterID.
                objCurrnecy = CType(objCurrnecy.GetListOf(objFilter)(0), CSAASCountryCurrency)
                mobjCurrency = New CSAASCurrencyMaster
                mobjCurrency.GetByID(objCurrnecy.FKCurrencyMasterID)
            End If
            Return mobjCurrency
        End Get
    End Property
#End Region

#Region "CDataEntity Implementation"

    Public Overrides Function GetNewInstance() As Object
        Return New CCountry
    End Function

    Public Overrides Function SetMasterRelationShip(ByVal masterRelation As Object) As Object
        ' Only stores the relation on the base; with no explicit Return, the function yields
        ' Nothing.
        MyBase.MasterRelation = masterRelation
    End Function

#End Region

#Region "Base Class Overrides"
    ''' <summary>
    ''' Country exposes no foreign or child objects, and AddChild discards its argument.
    ''' </summary>
    Protected Overrides Sub SetForeignObjectExposers()
    End Sub

    Protected Overrides Sub SetChildObjectExposers()
    End Sub

    Public Overrides Sub AddChild(ByVal obj As Object)
    End Sub

#End Region
End Class
