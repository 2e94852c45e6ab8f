' Holds a bindable string collection, GridData, for a settings view; replacing it raises
' PropertyChanged. InitEngine runs LoadData at most once per instance, guarded by gBlnInitStarted,
' so construction does no loading and the caller decides when loading happens.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace Evdavia.Engines
Public Class cGenSettings
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private gStrFieldOne As New ObservableCollection(Of String)
    Private gBlnInitStarted As Boolean

    ''' <summary>
    ''' Replacing the collection raises PropertyChanged, so bound views pick up the new one.
    ''' </summary>
    Public Property GridData As ObservableCollection(Of String)
        Get
            Return Me.gStrFieldOne
        End Get
        Set(value As ObservableCollection(Of String))
            Me.gStrFieldOne = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GridData"))
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Sub InitEngine()

        ' The flag is set before LoadData runs, so a second call returns even if the first one
        ' failed.
        If gBlnInitStarted = False Then
            gBlnInitStarted = True
        Else
            Exit Sub
        End If

        Me.LoadData()

    End Sub

    Private Sub LoadData()

    End Sub

End Class
End Namespace
