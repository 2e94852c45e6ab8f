' Holds three bindable lists of cReportLayoutItemDataMetro for a formula builder: operator and
' parenthesis tokens, standard selection items and custom selection items. A caller constructs the
' engine and then calls InitEngine. That call first fills the function list with six fixed tokens,
' then copies the caller's standard and custom items in their enumeration order. The collection
' setters swap the backing fields without raising PropertyChanged, so views bound to the old
' instance keep it. The constructor loads nothing, so all three lists stay empty until InitEngine
' runs.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports ZenlaLin.Evdavia.Engines.Interfaces

Namespace Evdavia.Engines
Public Class cFormulaBuilder
    Implements INotifyPropertyChanged

    Private gStandardSelectionItems As New ObservableCollection(Of cReportLayoutItemDataMetro)
    Private gCustomSelectionItems As New ObservableCollection(Of cReportLayoutItemDataMetro)
    Private gFunctionItems As New ObservableCollection(Of cReportLayoutItemDataMetro)
    ''' <summary>
    ''' Set at the start of InitEngine, before any loading, so a call that throws partway still
    ''' blocks every later call, and the lists keep whatever was already added.
    ''' </summary>
    Private gBlnInitStarted As Boolean

    'Implemented through INotifyPropertyChanged Interface
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property StandardSelectionItems As ObservableCollection(Of cReportLayoutItemDataMetro)
        Get
            Return gStandardSelectionItems
        End Get
        Set(value As ObservableCollection(Of cReportLayoutItemDataMetro))
            gStandardSelectionItems = value
        End Set
    End Property

    Public Property CustomSelectionItems As ObservableCollection(Of cReportLayoutItemDataMetro)
        Get
            Return gCustomSelectionItems
        End Get
        Set(value As ObservableCollection(Of cReportLayoutItemDataMetro))
            gCustomSelectionItems = value
        End Set
    End Property

    Public Property FunctionItems As ObservableCollection(Of cReportLayoutItemDataMetro)
        Get
            Return gFunctionItems
        End Get
        Set(value As ObservableCollection(Of cReportLayoutItemDataMetro))
            gFunctionItems = value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Runs once per instance; later calls return at once, even with other items. Both arguments
    ''' are enumerated late-bound, so Nothing throws and the items must be cReportLayoutItemDataMetro for
    ''' Add to succeed.
    ''' </summary>
    Public Sub InitEngine(StandardItems As Object, CustomItems As Object)

        If gBlnInitStarted = False Then
            gBlnInitStarted = True
        Else
            Exit Sub
        End If

        ' Tokens are added before the caller's items, and the guard above ensures they are never
        ' added twice.
        LoadFunctionData()

        ' Standard items are appended after anything already in the list, in the order the
        ' caller's collection enumerates them.
        For Each obj In StandardItems
            gStandardSelectionItems.Add(obj)
        Next

        For Each obj In CustomItems
            gCustomSelectionItems.Add(obj)
        Next

    End Sub

    Private Sub LoadFunctionData()
        ' Every token gets the same tag, "Yellow", and uses its symbol as both Name and
        ' DisplayName; they are added in the order + - * / ( ).
        Dim lstrGroupHips As String = "Yellow"

        AddFunction(Name:="+",
                    DisplayName:="+",
                    Tag:=lstrGroupHips)

        AddFunction(Name:="-",
                    DisplayName:="-",
                    Tag:=lstrGroupHips)

        AddFunction(Name:="*",
                    DisplayName:="*",
                    Tag:=lstrGroupHips)

        AddFunction(Name:="/",
                    DisplayName:="/",
                    Tag:=lstrGroupHips)

        AddFunction(Name:="(",
                    DisplayName:="(",
                    Tag:=lstrGroupHips)

        AddFunction(Name:=")",
                    DisplayName:=")",
                    Tag:=lstrGroupHips)

    End Sub

    Private Sub LoadSelectionData()

        AddSelection(Name:="Test1",
                     DisplayName:="Test 1",
                     Tag:="DataItem")

        AddSelection(Name:="Test2",
                     DisplayName:="Test 2",
                     Tag:="DataItem")

        AddSelection(Name:="Test3",
                     DisplayName:="Test 3",
                     Tag:="DataItem")

        AddSelection(Name:="Test4",
                     DisplayName:="Test 4",
                     Tag:="DataItem")

        AddCustomSelection(Name:="Test1",
                           DisplayName:="Test 1",
                           Tag:="CalcItem")

        AddCustomSelection(Name:="Test2",
                           DisplayName:="Test 2",
                           Tag:="CalcItem")

        AddCustomSelection(Name:="Test3",
                           DisplayName:="Test 3",
                           Tag:="CalcItem")

        AddCustomSelection(Name:="Test4",
                           DisplayName:="Test 4",
                           Tag:="CalcItem")

    End Sub

    Private Sub AddFunction(Name As String,
                            DisplayName As String,
                            Tag As String)
        Dim lioSelection As cReportLayoutItemDataMetro

        ' Besides name, display name and tag, every function item gets an empty string and three
        ' False flags.
        lioSelection = New cReportLayoutItemDataMetro(Name, DisplayName, Tag, "", False, False, False)

        ' Appended in call order, so the function list's order follows the sequence in
        ' LoadFunctionData.
        gFunctionItems.Add(item:=lioSelection)

    End Sub

    Private Sub AddSelection(Name As String,
                            DisplayName As String,
                            Tag As String)
        Dim lioSelection As cReportLayoutItemDataMetro

        lioSelection = New cReportLayoutItemDataMetro(Name, DisplayName, Tag, "", False, False, False)
        gStandardSelectionItems.Add(item:=lioSelection)

    End Sub

    Private Sub AddCustomSelection(Name As String,
                            DisplayName As String,
                            Tag As String)
        Dim lioSelection As cReportLayoutItemDataMetro

        lioSelection = New cReportLayoutItemDataMetro(Name, DisplayName, Tag, "", False, False, False)
        gCustomSelectionItems.Add(item:=lioSelection)

    End Sub

End Class
End Namespace
