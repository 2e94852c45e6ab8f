' Builds the view-model data for a what-if slider panel from the active Excel sheet. InitEngine
' creates a WhatIFAnalyzer over that sheet, then loads column headers, then groups, then one row
' of column entries per group; this order matters because the column rows are built from both
' earlier collections. Slider moves come back through AnalyzeGroup and AnalyzeGroupColumn, which
' recover the analyzer's grouping and column objects kept in each entry's ObjectTag.
' cWhatIfEntityData is the per-slider item, and cWhatIfGridDataEntity groups entries under a name
' and pushes its own value down to all of them.
Imports Evdavia.XLBI
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports ZenlaLin.Evdavia.Engines
Imports Evdavia.NET.Integration

Namespace Evdavia.Engines
Public Class cWhatIf
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Stays Nothing until InitEngine builds it; the Analyze methods use it directly.
    ''' </summary>
    Private gWiaMain As WhatIFAnalyzer
    Private gGroups As ObservableCollection(Of cWhatIfEntityData)
    ''' <summary>
    ''' Holds one inner collection per group, in the same order as Groups, so ColumnData(i) belongs
    ''' to Groups(i).
    ''' </summary>
    Private gColumnData As ObservableCollection(Of ObservableCollection(Of cWhatIfEntityData)) = New ObservableCollection(Of ObservableCollection(Of cWhatIfEntityData))
    Private gColumnHeaders As ObservableCollection(Of WhatIFColumn) = New ObservableCollection(Of WhatIFColumn)
    ''' <summary>
    ''' LoadColumnHeaders puts the ColumnHeaders instance itself in here as its only item.
    ''' </summary>
    Private gColumnHeaderData As ObservableCollection(Of ObservableCollection(Of WhatIFColumn)) = New ObservableCollection(Of ObservableCollection(Of WhatIFColumn))

#Region "Properties"

    Public Property Groups() As ObservableCollection(Of cWhatIfEntityData)
        Get
            Return gGroups
        End Get
        Set(ByVal Value As ObservableCollection(Of cWhatIfEntityData))
            gGroups = Value
        End Set
    End Property

    Public Property ColumnData() As ObservableCollection(Of ObservableCollection(Of cWhatIfEntityData))
        Get
            Return gColumnData
        End Get
        Set(ByVal Value As ObservableCollection(Of ObservableCollection(Of cWhatIfEntityData)))
            gColumnData = Value
        End Set
    End Property

    Public Property ColumnHeaders() As ObservableCollection(Of WhatIFColumn)
        Get
            Return gColumnHeaders
        End Get
        Set(ByVal Value As ObservableCollection(Of WhatIFColumn))
            gColumnHeaders = Value
        End Set
    End Property

    Public Property ColumnHeaderData() As ObservableCollection(Of ObservableCollection(Of WhatIFColumn))
        Get
            Return gColumnHeaderData
        End Get
        Set(ByVal Value As ObservableCollection(Of ObservableCollection(Of WhatIFColumn)))
            gColumnHeaderData = Value
        End Set
    End Property


#End Region

    Public Sub New()
        gGroups = New ObservableCollection(Of cWhatIfEntityData)
    End Sub

    ''' <summary>
    ''' Returns True only when an analyzer exists and all three collections were loaded.
    ''' </summary>
    Public Function InitEngine() As Boolean
        Dim bRtn As Boolean = True
        Try
            ' Any exception from loading is shown in a message box, and the result is then
            ' False. False also means that the analyzer could not be built from the active sheet.
            Dim oTempXls As Object
            oTempXls = GetExcelApplication("")

            Try
                ' A failing analyzer constructor is caught here on purpose, so it ends in a False
                ' result instead of the message box.
                gWiaMain = New WhatIFAnalyzer(oTempXls.ActiveSheet())
            Catch ex1 As Exception

            End Try


            If gWiaMain Is Nothing Then
                bRtn = False
            Else
                LoadColumnHeaders(gWiaMain.AnalyzableColumns)
                LoadGroups(gWiaMain.AnalyzableGroups)
                LoadColumnData()
            End If
            ' Dropping the late-bound Excel reference and running a full collection with pending
            ' finalizers lets the runtime wrapper for the COM object be released.
            oTempXls = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.WaitForFullGCComplete()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Init What IF Error")
            bRtn = False
        End Try
        Return bRtn
    End Function

    Public Sub Refresh()
        Exit Sub
    End Sub

    ''' <summary>
    ''' Clears both collections and refills them; adding the ColumnHeaders instance means later
    ''' changes to it also show through ColumnHeaderData.
    ''' </summary>
    Private Sub LoadColumnHeaders(ByRef WIColumns As List(Of WhatIFColumn))
        ColumnHeaders.Clear()
        ColumnHeaderData.Clear()
        For Each wiColumn In WIColumns
            Me.ColumnHeaders.Add(wiColumn)
        Next
        Me.ColumnHeaderData.Add(Me.ColumnHeaders)
    End Sub

    ''' <summary>
    ''' Count is read before each Add, so the groups get ItemIndex 0, 1, 2 in list order; the
    ''' analyzer grouping is kept in ObjectTag for AnalyzeGroup.
    ''' </summary>
    Private Sub LoadGroups(ByRef WIGroups As List(Of WhatIFGrouping))
        Me.Groups.Clear()
        For Each wiGroup In WIGroups
            Me.Groups.Add(New cWhatIfEntityData(Me.Groups.Count, 0, wiGroup.Description, 0, wiGroup))
        Next
    End Sub

    ''' <summary>
    ''' iGroup advances with the loop, so each row's entries carry their group's position.
    ''' </summary>
    Private Sub LoadColumnData()
        Me.ColumnData.Clear()
        Dim iGroup As Integer = 0
        For Each wiEntityData In Me.Groups
            Me.ColumnData.Add(GetColumnCollection(wiEntityData.Name, iGroup))
            iGroup += 1
        Next
    End Sub

    ''' <summary>
    ''' Creates new entries for every group, so values are held per group; for example, group 1 with
    ''' three headers yields entries (1,0), (1,1) and (1,2), each tagged with its WhatIFColumn.
    ''' </summary>
    Private Function GetColumnCollection(ByVal Name As String, ByVal Index As Integer) As ObservableCollection(Of cWhatIfEntityData)
        Dim rtnCollection As ObservableCollection(Of cWhatIfEntityData) = New ObservableCollection(Of cWhatIfEntityData)
        Dim i As Integer = 0
        For Each wiColumn In ColumnHeaders
            rtnCollection.Add(New cWhatIfEntityData(Index, i, wiColumn.Description, 0, wiColumn))
            i += 1
        Next
        Return rtnCollection
    End Function

    ''' <summary>
    ''' Every entry setter raises PropertyChanged, so all sliders in the row refresh; an Index
    ''' outside ColumnData throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub UpdateChildValues(ByVal Index As Integer, ByVal Value As Double)
        For Each wiEntityData In ColumnData(Index)
            wiEntityData.Value = Value
        Next
    End Sub

    ''' <summary>
    ''' CLng rounds to the nearest whole number, with halves going to the even one, so 2.5 becomes 2
    ''' and 3.5 becomes 4.
    ''' </summary>
    Public Sub AnalyzeGroup(Index As Integer, Value As Double)
        Dim WIGrouping = CType(Groups(Index).ObjectTag, WhatIFGrouping)
        gWiaMain.WhatIFAnalyzeGroup(WIGrouping, CLng(Value))
    End Sub

    ''' <summary>
    ''' RowIndex picks both the grouping and the row in ColumnData; ColumnIndex picks the column
    ''' entry inside that row.
    ''' </summary>
    Public Sub AnalyzeGroupColumn(RowIndex As Integer, ColumnIndex As Integer, Value As Double)
        Dim WIGrouping = CType(Groups(RowIndex).ObjectTag, WhatIFGrouping)
        Dim WIColumn = CType(ColumnData(RowIndex)(ColumnIndex).ObjectTag, WhatIFColumn)
        gWiaMain.WhatIFAnalyzeGroupColumn(WIGrouping, WIColumn, CLng(Value))
    End Sub

    ''' <summary>
    ''' Only the displayed values are zeroed; the analyzer is not called here.
    ''' </summary>
    Public Sub ResetValues()
        For Each wiGroup In Groups
            wiGroup.Value = 0
        Next
        For Each oc In Me.ColumnData
            For Each wiColumn In oc
                wiColumn.Value = 0
            Next
        Next
    End Sub

End Class

''' <summary>
''' Holds one slider's position, label, value and the analyzer object it stands for.
''' </summary>
Public Class cWhatIfEntityData
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "Properties"
    ''' <summary>
    ''' In cWhatIf this holds the position of the entry's group.
    ''' </summary>
    Private gItemIndex As Integer 'The column or row index of the slider
    Public Property ItemIndex() As Integer
        Get
            Return gItemIndex
        End Get
        Set(ByVal Value As Integer)
            gItemIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' Position of the entry's column in ColumnHeaders; group entries use 0.
    ''' </summary>
    Private gItemColumnIndex As Integer 'The column or row index of the slider
    Public Property ItemColumnIndex As Integer
        Get
            Return gItemColumnIndex
        End Get
        Set(ByVal Value As Integer)
            gItemColumnIndex = Value
        End Set
    End Property

    Private gName As String 'The name of the item
    Public Property Name() As String
        Get
            Return gName
        End Get
        Set(ByVal Value As String)
            gName = Value
        End Set
    End Property

    Private gValue As Double
    ''' <summary>
    ''' Value is the only property that raises PropertyChanged, so changes to the others after
    ''' binding do not refresh the view.
    ''' </summary>
    Public Property Value() As Double
        Get
            Return gValue
        End Get
        Set(ByVal Value As Double)
            gValue = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
        End Set
    End Property

    ''' <summary>
    ''' Holds a WhatIFGrouping for group entries and a WhatIFColumn for column entries; cWhatIf
    ''' casts it back with CType, so the wrong kind throws InvalidCastException.
    ''' </summary>
    Private gObjectTag As Object
    Public Property ObjectTag As Object
        Get
            Return gObjectTag
        End Get
        Set(ByVal Value As Object)
            gObjectTag = Value
        End Set
    End Property

    Private gSliderOpacity As Double
    Public Property SliderOpacity As Double
        Get
            Return gSliderOpacity
        End Get
        Set(ByVal Value As Double)
            gSliderOpacity = Value
        End Set
    End Property

    Private gTextOpacity As Double
    Public Property TextOpacity As Double
        Get
            Return gTextOpacity
        End Get
        Set(ByVal value As Double)
            gTextOpacity = value
        End Set
    End Property

    Private gBackingOpacity As Double
    Public Property BackingOpacity As Double
        Get
            Return gBackingOpacity
        End Get
        Set(ByVal Value As Double)
            gBackingOpacity = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Value is set through its property, so construction raises PropertyChanged before anyone can
    ''' have subscribed.
    ''' </summary>
    Public Sub New(ByVal ItemIndex As Integer, ByVal ItemColumnIndex As Integer, ByVal Name As String, ByVal Value As Double, ByVal ObjectTag As Object)
        Me.ItemIndex = ItemIndex
        Me.ItemColumnIndex = ItemColumnIndex
        Me.Name = Name
        Me.Value = Value
        Me.ObjectTag = ObjectTag
    End Sub

End Class

''' <summary>
''' Groups a named collection of entries whose single Value is copied to every entry.
''' </summary>
Public Class cWhatIfGridDataEntity
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private gName As String
    Public Property Name() As String
        Get
            Return gName
        End Get
        Set(ByVal Value As String)
            gName = Value
        End Set
    End Property

    Private gData As ObservableCollection(Of cWhatIfEntityData)
    Public Property Data() As ObservableCollection(Of cWhatIfEntityData)
        Get
            Return gData
        End Get
        Set(ByVal Value As ObservableCollection(Of cWhatIfEntityData))
            gData = Value
        End Set
    End Property

    Public Event InnerSliderChanged(ByRef sender As Object)
    Private gValue As Double
    ''' <summary>
    ''' The setter pushes the value into every entry and then signals "Data", not "Value", as
    ''' changed.
    ''' </summary>
    Public Property Value() As Double
        Get
            Return gValue
        End Get
        Set(ByVal NewValue As Double)
            gValue = NewValue
            UpdateChildren(NewValue)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Data"))
        End Set
    End Property

    Private gOpacity As Double
    Public Property Opacity() As Double
        Get
            Return gOpacity
        End Get
        Set(ByVal Value As Double)
            gOpacity = Value
        End Set
    End Property

    Private gGridHeight As Double
    Public Property GridHeight() As Double
        Get
            Return gGridHeight
        End Get
        Set(ByVal Value As Double)
            gGridHeight = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new collection holding the same entries and swaps it into Data, so a binding sees a
    ''' new instance after the "Data" notification; Data must not be Nothing here.
    ''' </summary>
    Private Sub UpdateChildren(ByVal NewValue As Double)
        Dim cData As ObservableCollection(Of cWhatIfEntityData) = New ObservableCollection(Of cWhatIfEntityData)
        For Each wiEntityData In Me.Data
            wiEntityData.Value = NewValue
            cData.Add(wiEntityData)
        Next
        Me.Data = cData
    End Sub

    ''' <summary>
    ''' Data must be assigned before Value, because the Value setter walks the Data entries.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Data As ObservableCollection(Of cWhatIfEntityData), ByVal Value As Double, ByVal Opacity As Double, ByVal GridHeight As Double)
        Me.Name = Name
        Me.Data = Data
        Me.Value = Value
        Me.Opacity = Opacity
        Me.GridHeight = GridHeight
    End Sub

End Class

End Namespace
