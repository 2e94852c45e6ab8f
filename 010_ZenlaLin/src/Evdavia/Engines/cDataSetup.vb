' Supplies two bindable string lists, each with its own selection. The base list holds the column
' names from the first sheet of the active Excel workbook, and the custom list holds the same
' names prefixed with "C_". Setting either selected index copies the chosen entry into its alias
' field and then notifies only the alias property. If reading the workbook fails outside the
' loaders' own error handling, the constructor fills the lists with numbered entries instead. Both
' indexes start at -1 with empty strings, so nothing is selected until a view sets an index.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace Evdavia.Engines
Public Class cDataSetup
    Implements INotifyPropertyChanged

#Region "BaseList Data Members"
    Private gCollBaseList As New System.Collections.ObjectModel.ObservableCollection(Of String)
    ''' <summary>
    ''' A value of -1 means no selection; LoadSelectedItem ignores negative values and leaves the
    ''' alias as it was.
    ''' </summary>
    Private gIntSelectedIndex As Integer
    Private gStrSelectedItemAlias As String
#End Region

#Region "BaseList Properties"
    ''' <summary>
    ''' Replacing the collection raises no PropertyChanged, so views see changes only through the
    ''' collection's own change notifications.
    ''' </summary>
    Public Property BaseList As System.Collections.ObjectModel.ObservableCollection(Of String)
        Get
            Return Me.gCollBaseList
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of String))
            Me.gCollBaseList = value
        End Set
    End Property

    Public Property SelectedIndex As Integer
        Get
            Return Me.gIntSelectedIndex
        End Get
        Set(value As Integer)
            ' The field is stored before LoadSelectedItem runs because that method reads it. For
            ' example, with the fallback list, index 14 yields "Loading 2": indexes 0-12 hold
            ' "Testing 1" to "Testing 13", and 13-25 hold "Loading 1" to "Loading 13".
            Me.gIntSelectedIndex = value
            Me.LoadSelectedItem()
            ' Raised after the alias is updated so handlers read the new value; no notification is
            ' raised for SelectedIndex itself.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedItemAlias"))
        End Set
    End Property

    ''' <summary>
    ''' Setting the alias directly raises nothing, and the value is overwritten on the next
    ''' non-negative index change.
    ''' </summary>
    Public Property SelectedItemAlias As String
        Get
            Return Me.gStrSelectedItemAlias
        End Get
        Set(value As String)
            Me.gStrSelectedItemAlias = value
        End Set
    End Property

#End Region

#Region "CustomList Data Members"
    Private gCollCustomList As New System.Collections.ObjectModel.ObservableCollection(Of String)
    Private gIntCustomSelectedIndex As Integer
    Private gStrCustomSelectedItemAlias As String
    Private gStrCustomSelectedItemDescription As String
    Private gStrCustomSelectedItemFormula As String

#End Region

#Region "CustomList Properties"
    Public Property CustomList As System.Collections.ObjectModel.ObservableCollection(Of String)
        Get
            Return Me.gCollCustomList
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of String))
            Me.gCollCustomList = value
        End Set
    End Property

    Public Property CustomSelectedIndex As Integer
        Get
            Return Me.gIntCustomSelectedIndex
        End Get
        Set(value As Integer)
            ' Same order as SelectedIndex: store the index, copy the custom entry, then notify
            ' CustomSelectedItemAlias.
            Me.gIntCustomSelectedIndex = value
            Me.LoadSelectedCustomItem()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CustomSelectedItemAlias"))
        End Set
    End Property

    Public Property CustomSelectedItemAlias As String
        Get
            Return Me.gStrCustomSelectedItemAlias
        End Get
        Set(value As String)
            Me.gStrCustomSelectedItemAlias = value
        End Set
    End Property

    Public Property CustomSelectedItemDescription As String
        Get
            Return Me.gStrCustomSelectedItemDescription
        End Get
        Set(value As String)
            Me.gStrCustomSelectedItemDescription = value
        End Set
    End Property

    Public Property CustomSelectedItemFormula As String
        Get
            Return Me.gStrCustomSelectedItemFormula
        End Get
        Set(value As String)
            Me.gStrCustomSelectedItemFormula = value
            ' Every assignment, even one with an unchanged value, shows a modal message box with
            ' text from modResource.GetResValue for this key. The constructor writes the field
            ' directly, so no box appears at startup.
            MsgBox(ZenlaLin.modResource.GetResValue("ZENLALIN_CDATASETUP_FORMULAPARSE_SUCCESS", "Formula Parsed Successfully!"))
        End Set
    End Property

#End Region

#Region "Public Methods"
    Public Sub New()

        ' LoadBaseList catches exceptions inside its own Try, so this Catch runs only when
        ' something throws outside it, such as reaching the active workbook.
        Try
            Me.LoadBaseList()
        Catch ex As Exception
            ' Clears any partial entries, then adds 52 entries: 13 "Testing" and 13 "Loading"
            ' entries, each set added twice, so names repeat.
            Me.BaseList.Clear()
            Me.LoadBaseItems(gCollBaseList, "Testing ")
            Me.LoadBaseItems(gCollBaseList, "Loading ")
            Me.LoadBaseItems(gCollBaseList, "Testing ")
            Me.LoadBaseItems(gCollBaseList, "Loading ")
        End Try

        ' The fields are set directly, bypassing the setters, so no lookup or PropertyChanged
        ' happens here.
        Me.gIntSelectedIndex = -1
        Me.gStrSelectedItemAlias = ""

        Try
            Me.LoadCustomList()
        Catch ex As Exception
            Me.CustomList.Clear()
            ' The fallback gives 13 entries, "C_Testing 1" through "C_Testing 13".
            Me.LoadCustomItems(gCollCustomList, "C_Testing ")
        End Try

        Me.gIntCustomSelectedIndex = -1
        Me.gStrCustomSelectedItemAlias = ""
        Me.gStrCustomSelectedItemDescription = ""
        Me.gStrCustomSelectedItemFormula = ""

    End Sub
#End Region

#Region "PropertyChanged Event"

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Private Methods"
    Private Sub LoadBaseList()

        Dim ioExcel As Object
        Dim lioExcelBI As Global.Evdavia.XLBI.ExcelBI
        Dim lioColumnSet As Global.Evdavia.XLBI.ColumnSet
        Dim lioCol As Global.Evdavia.XLBI.RawColumn

        ' This is read before the Try, so a failure here propagates to the constructor's fallback
        ' instead of reaching the message box below.
        ioExcel = Globals.ThisAddIn.Application.ActiveWorkbook

        Try

            lioExcelBI = New Global.Evdavia.XLBI.ExcelBI(ioExcel, Globals.ThisAddIn.GetFirstSheetName)

            ' Column names come from this ColumnSet's RawColumns in enumeration order, using the
            ' first sheet's name.
            lioColumnSet = New Global.Evdavia.XLBI.ColumnSet(ioExcel, Globals.ThisAddIn.GetFirstSheetName)

            For Each lioCol In lioColumnSet.RawColumns

                Me.BaseList.Add(lioCol.Name)

            Next

        Catch ex As Exception

            ' Names added before the failure stay in the list; the error text is shown and
            ' construction continues.
            MsgBox(ex.Message)

        End Try

    End Sub

    Private Sub LoadBaseItems(ByRef BaseList As ObservableCollection(Of String),
                              Prefix As String)
        ' Appends Prefix followed by 1 to 13, for example "Testing 1"; existing entries are kept.
        BaseList.Add(Prefix & "1")
        BaseList.Add(Prefix & "2")
        BaseList.Add(Prefix & "3")
        BaseList.Add(Prefix & "4")
        BaseList.Add(Prefix & "5")
        BaseList.Add(Prefix & "6")
        BaseList.Add(Prefix & "7")
        BaseList.Add(Prefix & "8")
        BaseList.Add(Prefix & "9")
        BaseList.Add(Prefix & "10")
        BaseList.Add(Prefix & "11")
        BaseList.Add(Prefix & "12")
        BaseList.Add(Prefix & "13")
    End Sub

    Private Sub LoadCustomList()

        Dim ioExcel As Object
        Dim lioExcelBI As Global.Evdavia.XLBI.ExcelBI
        Dim lioColumnSet As Global.Evdavia.XLBI.ColumnSet
        Dim lioCol As Global.Evdavia.XLBI.RawColumn

        ioExcel = Globals.ThisAddIn.Application.ActiveWorkbook

        Try

            lioExcelBI = New Global.Evdavia.XLBI.ExcelBI(ioExcel, Globals.ThisAddIn.GetFirstSheetName)

            lioColumnSet = New Global.Evdavia.XLBI.ColumnSet(ioExcel, Globals.ThisAddIn.GetFirstSheetName)

            For Each lioCol In lioColumnSet.RawColumns

                ' Each entry is the column name with a "C_" prefix, so a column "Sales" becomes
                ' "C_Sales".
                Me.CustomList.Add("C_" & lioCol.Name)

            Next

        Catch ex As Exception

            MsgBox(ex.Message)

        End Try

    End Sub

    Private Sub LoadCustomItems(ByRef BaseList As ObservableCollection(Of String),
                              Prefix As String)
        ' Appends to CustomList the Prefix followed by 1 through 13, keeping any existing entries.
        CustomList.Add(Prefix & "1")
        CustomList.Add(Prefix & "2")
        CustomList.Add(Prefix & "3")
        CustomList.Add(Prefix & "4")
        CustomList.Add(Prefix & "5")
        CustomList.Add(Prefix & "6")
        CustomList.Add(Prefix & "7")
        CustomList.Add(Prefix & "8")
        CustomList.Add(Prefix & "9")
        CustomList.Add(Prefix & "10")
        CustomList.Add(Prefix & "11")
        CustomList.Add(Prefix & "12")
        CustomList.Add(Prefix & "13")
    End Sub

    Private Sub LoadSelectedItem()
        If Me.gIntSelectedIndex >= 0 Then
            Dim lstrItemName As String
            ' An index at or beyond the list's Count throws ArgumentOutOfRangeException from the
            ' collection indexer, after the setter has already stored that index.
            lstrItemName = Me.gCollBaseList.Item(Me.gIntSelectedIndex)
            Me.gStrSelectedItemAlias = lstrItemName
        End If

    End Sub

    Private Sub LoadSelectedCustomItem()
        ' Same rule as LoadSelectedItem: a negative index leaves the custom alias unchanged.
        If Me.gIntCustomSelectedIndex >= 0 Then
            Dim lstrItemName As String
            lstrItemName = Me.gCollCustomList.Item(Me.gIntCustomSelectedIndex)
            Me.gStrCustomSelectedItemAlias = lstrItemName
        End If

    End Sub

    Private Sub RefreshItemDetails(Index As Integer)

        Dim lioView As Global.Evdavia.XLBI.ColumnSet
        Dim ioExcel As Object
        Dim lioExcelBI As Global.Evdavia.XLBI.ExcelBI
        Dim lioCol As Global.Evdavia.XLBI.RawColumn

        ioExcel = Globals.ThisAddIn.Application.Workbooks.Open("c:\AlcManPack.xls")

        lioExcelBI = New Global.Evdavia.XLBI.ExcelBI(ioExcel, Globals.ThisAddIn.GetFirstSheetName)

        lioView = New Global.Evdavia.XLBI.ColumnSet(ioExcel, Globals.ThisAddIn.GetFirstSheetName)

        For Each lioCol In lioView.RawColumns

            Me.BaseList.Add(lioCol.Name)

        Next

    End Sub

    Private Function GetName(Name As String) As String
        If Name.Length > 6 Then
            GetName = Left(Name, 5) & "..."
        Else
            GetName = Name
        End If
    End Function
#End Region

End Class
End Namespace
