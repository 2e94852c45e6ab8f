' Holds a string collection, exposed as GridData, for data binding, and raises PropertyChanged
' only when the whole collection is replaced. The constructor runs LoadData once.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace Evdavia.Engines
Public Class cBlank
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private gStrFieldOne As New ObservableCollection(Of String)
    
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

        ' LoadData runs during construction, before any handler can be attached to
        ' PropertyChanged.
        Me.LoadData()

    End Sub

    Private Sub LoadData()

    End Sub

End Class
End Namespace
