Imports System.ComponentModel
Namespace Evdavia.Engines
''' <summary>
''' One tile of the layout designer and the formula builder: a column, row, calculation or
''' operator. Name is what layouts and formulas store (a column name, a row ID or an operator),
''' DisplayName what the tile shows; Tag gives the tile's kind ("DataItem", "CalcItem" or the
''' operators' colour). Category, RowCode and the flags are those of the column or row it shows.
''' </summary>
Public Class cReportLayoutItemDataMetro
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private gStrName As String
    Private gStrDisplayName As String
    Private gStrTag As String
    Private gStrCalculation As String
    Private gBlnSwitchSign As Boolean
    Private gBlnPercentage As Boolean
    Private gBlnVariance As Boolean
    Private gStrCategory As String
    Private gStrRowCode As String
    Sub New(ByVal Name As String, ByVal DisplayName As String, ByVal Tag As String, ByVal Calculation As String, ByVal SwitchSign As Boolean,
            ByVal Percentage As Boolean, ByVal Variance As Boolean, Optional ByVal Category As String = "", Optional ByVal RowCode As String = "")
        gStrName = Name
        gStrDisplayName = DisplayName
        gStrTag = Tag
        gStrCalculation = Calculation
        gBlnSwitchSign = SwitchSign
        gBlnPercentage = Percentage
        gBlnVariance = Variance
        gStrCategory = Category
        gStrRowCode = RowCode
    End Sub
    Public Property Name() As String
        Get
            Return gStrName
        End Get
        Set(ByVal Value As String)
            gStrName = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
        End Set
    End Property
    Public Property DisplayName() As String
        Get
            Return gStrDisplayName
        End Get
        Set(ByVal Value As String)
            gStrDisplayName = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DisplayName"))
        End Set
    End Property
    Public Property Tag() As String
        Get
            Return gStrTag
        End Get
        Set(ByVal Value As String)
            gStrTag = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Tag"))
        End Set
    End Property
    Public Property Calculation() As String
        Get
            Return gStrCalculation
        End Get
        Set(ByVal Value As String)
            gStrCalculation = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Calculation"))
        End Set
    End Property
    ''' <summary>
    ''' The row's sign is switched (e.g. costs shown positive); the designer toggles it on a data row.
    ''' </summary>
    Public Property SwitchSign() As Boolean
        Get
            Return gBlnSwitchSign
        End Get
        Set(ByVal Value As Boolean)
            gBlnSwitchSign = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SwitchSign"))
        End Set
    End Property
    Public Property Percentage() As Boolean
        Get
            Return gBlnPercentage
        End Get
        Set(ByVal Value As Boolean)
            gBlnPercentage = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Percentage"))
        End Set
    End Property
    Public Property Variance() As Boolean
        Get
            Return gBlnVariance
        End Get
        Set(ByVal Value As Boolean)
            gBlnVariance = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Variance"))
        End Set
    End Property
    Public Property Category() As String
        Get
            Return gStrCategory
        End Get
        Set(ByVal Value As String)
            gStrCategory = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Category"))
        End Set
    End Property
    Public Property RowCode() As String
        Get
            Return gStrRowCode
        End Get
        Set(ByVal Value As String)
            gStrRowCode = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RowCode"))
        End Set
    End Property
End Class
End Namespace
