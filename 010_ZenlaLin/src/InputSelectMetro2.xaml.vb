' InputSelectMetro2 sets its label and button captions from resource lookups with English
' fallbacks when it loads. It also replaces each DataGrid column that is generated automatically
' with a DataRowColumn. That column pulls one named field out of the bound DataRowView and passes
' it, not the whole row, to the shared cell template. GetDummyData builds a 100-row sample table
' to feed such a grid.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class InputSelectMetro2
    Inherits UserControl


    Private Shared Function GetDummyData() As DataTable
        Dim dt As DataTable
        dt = New DataTable("SelectionItems")
        ' Both columns hold one-element Tuple(Of String) objects rather than bare strings, so each
        ' cell value is an object; row 7, for example, stores "Row7C1" and "Row7C2".
        dt.Columns.Add(New DataColumn("Column1", GetType(Tuple(Of String))))
        dt.Columns.Add(New DataColumn("Column2", GetType(Tuple(Of String))))

        For x = 1 To 100
            dt.Rows.Add(New Tuple(Of String)(String.Format("Row{0}C1", x)), New Tuple(Of String)(String.Format("Row{0}C2", x)))
        Next

        ' AcceptChanges marks every added row Unchanged, so the table starts with no pending
        ' edits.
        dt.AcceptChanges()
        Return dt
    End Function

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub dataGrid1_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs)
        ' The property name becomes the key used later to index the DataRowView. The header is
        ' copied because the new column otherwise starts without one.
        Dim cm As DataRowColumn = New DataRowColumn(e.PropertyName)
        cm.Header = e.Column.Header
        cm.CellTemplate = CType(Resources("MyDataTemplate"), DataTemplate)
        e.Column = cm
    End Sub

    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        lblDescription.Content = GetResValue("SELECT_A_VALUE_INPUTSELECT", "Select a Value")  'Select a Value 
        btnOK.Content = GetResValue("OK_INPUTSELECT", "OK") 'OK
        btnCancel.Content = GetResValue("CANCEL_INPUTSELECT", "Cancel") 'Cancel

    End Sub


End Class

Public Class DataRowColumn
    Inherits DataGridTemplateColumn

    Public Property ColumnName() As String
        Get
            Return m_ColumnName
        End Get
        Private Set(ByVal Field As String)
            m_ColumnName = Field
        End Set
    End Property
    Private m_ColumnName As String

    Public Sub New(ByVal column As String)
        ColumnName = column
    End Sub

    Protected Overrides Function GenerateElement(ByVal cell As DataGridCell, ByVal dataItem As Object) As FrameworkElement
        ' The grid must be bound to DataRowView items; CType throws InvalidCastException for
        ' anything else.
        Dim row As DataRowView = CType(dataItem, DataRowView)

        Dim __currentData As Object = row(ColumnName)

        ' With the cell's DataContext set to this one field, bindings inside MyDataTemplate
        ' resolve against the column value instead of the row.
        cell.DataContext = __currentData

        ' The base template column builds the element from CellTemplate, using the field value as
        ' its data item.
        Dim result As FrameworkElement = MyBase.GenerateElement(cell, __currentData)

        Return result

    End Function
End Class
