' Wraps one report Parameter as a bindable option item for a selection list, reading names,
' mandatory state, selected values and lookup data from the wrapped parameter. Selections are
' written back through one of two Save overloads: one maps chosen lookup row indices into the
' lookup result set, the other stores a single string. After writing, each Save raises
' PropertyChanged for DisplaySelectedValues so a bound view reads the new shortened summary.
Imports System.ComponentModel
Imports Evdavia.NET.Integration
Imports Evdavia.XLBI
Namespace Evdavia.Engines
Public Class cReportOptionItemDataMetro
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private gStrName As String
    Private gStrDisplayName As String
    Private gStrTag As String
    Private gStrSelectedValues As List(Of String)
    Private gStrDisplayValues As String
    Private gParam As Parameter
    Private gStrData As List(Of String)
    ''' <summary>
    ''' Name and DisplayName are read from the parameter once, here, and stored in the item's own
    ''' fields.
    ''' </summary>
    Sub New(ByVal param As Parameter, Optional ByVal Tag As String = "")
        gParam = param
        Name = param.Name
        DisplayName = param.DisplayName
        Me.Tag = Tag

    End Sub
    Public Property Name() As String
        Get
            Return gStrName
        End Get
        Set(ByVal Value As String)
            gStrName = Value
        End Set
    End Property
    Public Property DisplayName() As String
        Get
            Return gStrDisplayName
        End Get
        Set(ByVal Value As String)
            gStrDisplayName = Value
        End Set
    End Property
    Public ReadOnly Property IsMandatory() As Boolean
        Get
            If gParam Is Nothing Then Return False
            Return gParam.IsMandatory
        End Get
    End Property
    Public Property Tag() As String
        Get
            Return gStrTag
        End Get
        Set(ByVal Value As String)
            gStrTag = Value
        End Set
    End Property
    ''' <summary>
    ''' IDs come from the parameter's Values and display text from DisplayValues; without a
    ''' parameter each call returns a new empty list.
    ''' </summary>
    Public ReadOnly Property SelectedIDValues() As List(Of String)
        Get
            If gParam Is Nothing Then Return New List(Of String)
            Return gParam.Values
        End Get
    End Property
    Public ReadOnly Property SelectedValues() As List(Of String)
        Get
            If gParam Is Nothing Then Return New List(Of String)
            Return gParam.DisplayValues
        End Get
    End Property
    ''' <summary>
    ''' Summaries over 30 characters are cut, for example a 45-character string becomes its first 30
    ''' characters plus "...", 33 in total; 30 characters or fewer pass through unchanged.
    ''' </summary>
    Public ReadOnly Property DisplaySelectedValues() As String
        Get
            If gParam Is Nothing Then Return ""
            Dim sTmp As String = CType(gParam.DisplayValuesString, String)
            If sTmp.Length > 0 AndAlso sTmp.Length > 30 Then
                sTmp = sTmp.Substring(0, 30) & "..."
            End If
            Return sTmp

        End Get

    End Property
    ''' <summary>
    ''' Data is only stored here; nothing in this class fills or reads it.
    ''' </summary>
    Property Data() As List(Of String)

        Get
            Return gStrData
        End Get
        Set(ByVal value As List(Of String))
            gStrData = value
        End Set
    End Property

    Public ReadOnly Property LookupData() As ParameterLookupData
        Get

            Return gParam.Lookup.GetLookupData()
        End Get
    End Property
    Public ReadOnly Property LookupType() As ParameterLookup.LookupTypes
        Get

            Return gParam.Lookup.Type
        End Get
    End Property


    ''' <summary>
    ''' Each use of LookupData calls GetLookupData again, so this getter asks for lookup data twice;
    ''' a Nothing row list becomes an empty list so callers can always iterate.
    ''' </summary>
    Public ReadOnly Property SelectedIndices() As List(Of Integer)
        Get
            If Me.LookupData.PreviouslySelectedRows Is Nothing Then
                Return New List(Of Integer)
            Else
                Return Me.LookupData.PreviouslySelectedRows
            End If
        End Get
    End Property
    ''' <summary>
    ''' The index list must not be Nothing, since ToArray is called on it; indices refer to rows of
    ''' the lookup result set.
    ''' </summary>
    Public Sub Save(ByVal selectedIndices As List(Of Integer))

        gParam.SelectValuesFromResultSet(selectedIndices.ToArray(), LookupData.ResultSet)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DisplaySelectedValues"))

    End Sub

    ''' <summary>
    ''' The same string is passed as both the value and its display text.
    ''' </summary>
    Public Sub Save(ByVal selectedReportingTreeUnit As String)

        gParam.SetSimpleValue(selectedReportingTreeUnit, selectedReportingTreeUnit)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DisplaySelectedValues"))

    End Sub
End Class
End Namespace
