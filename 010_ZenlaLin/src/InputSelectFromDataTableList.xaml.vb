' Shows the rows of a DataTable in a ListView grid and reports which rows the user picked, either
' as one selected row or as any number of rows ticked through a check box column. SetDataTable
' builds the grid columns and binds the rows. SelectIndexes presets the choice, and
' GetSelectedIndices reads it back. In check box mode the row check box handlers and the header
' check box handlers keep the header's tick and every row's flag in step, sharing _dt, _chkHeader
' and the _bUnCheckAll flag. Double-clicking an item raises LookupItemSelected.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.SetterBase
Imports System.Windows.Input
Imports System.Collections.Generic
Imports System.Windows.Threading

Partial Public Class InputSelectFromDataTableList

    ''' <summary>
    ''' Must be set before SetDataTable, because it decides whether the table is copied with a flag
    ''' column and whether column 0 gets check box templates.
    ''' </summary>
    Public Property CheckBoxes As Boolean

    Public Event LookupItemSelected()
    Dim eventSetter As EventSetter
    ''' <summary>
    ''' In check box mode this is the copy made by MakeCheckBoxedDT, not the caller's table, so row
    ''' flags never reach the caller's data.
    ''' </summary>
    Dim _dt As DataTable
    Dim _chkHeader As CheckBox
    ''' <summary>
    ''' Stays False until lstInput_Loaded runs, so header unchecks before then clear nothing;
    ''' DataCheckBox_Unchecked lowers it only briefly.
    ''' </summary>
    Dim _bUnCheckAll As Boolean

    Public Sub SetDataTable(ByVal dt As DataTable)
        _dt = dt
        If CheckBoxes Then
            _dt = MakeCheckBoxedDT(dt)
        End If

        lstInput.View = (CreateGridViewColumns(_dt))
        lstInput.ItemsSource = _dt.DefaultView
    End Sub

    ''' <summary>
    ''' Without check boxes, only the first index is used: an out-of-range first index keeps the
    ''' current selection, and a null or empty list clears it. With check boxes, in-range indices
    ''' are ticked and earlier ticks are kept; for example {5, 1} on three rows ticks only row 1.
    ''' </summary>
    Friend Sub SelectIndexes(ByVal indexes As List(Of Int32))
        If Not CheckBoxes Then

            If indexes IsNot Nothing AndAlso indexes.Count > 0 Then
                If indexes(0) >= 0 AndAlso indexes(0) < _dt.Rows.Count Then
                    lstInput.SelectedIndex = indexes(0)
                End If
            Else
                lstInput.SelectedIndex = -1
            End If
        Else
            If indexes IsNot Nothing AndAlso indexes.Count > 0 Then
                For Each i As Integer In indexes
                    If i >= 0 AndAlso i < _dt.Rows.Count Then
                        _dt.Rows(i).Item(0) = True
                    End If
                Next
                lstInput.ItemsSource = _dt.DefaultView
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the table with a Boolean flag column in front, set to False, and turns every original
    ''' column into a String column. For example, Name and Age with two rows becomes flag, Name and
    ''' Age, with values shifted one place right.
    ''' </summary>
    Private Function MakeCheckBoxedDT(ByVal dt As DataTable) As DataTable
        Dim newDT As New DataTable


        newDT.Columns.Add("a5bb5629-a713-49eb-8719-8280cf80a123", GetType(Boolean))
        For Each column As DataColumn In dt.Columns
            newDT.Columns.Add(column.ColumnName, GetType(String))
        Next


        For Each row As DataRow In dt.Rows
            Dim newRow As DataRow = newDT.NewRow
            newRow.Item(0) = False
            For i As Int32 = 0 To row.ItemArray.Length - 1
                newRow.Item(i + 1) = row(i)
            Next
            newDT.Rows.Add(newRow)
        Next

        Return newDT
    End Function

    Public Function CreateGridViewColumns(ByVal dt As DataTable) As Controls.GridView
        Dim gv As New Controls.GridView

        gv.AllowsColumnReorder = True
        gv.ColumnHeaderContainerStyle = Resources("GridViewColumnHeaderStyleStandard")
        For Each column As DataColumn In dt.Columns

            Dim gridCol As New GridViewColumn

            ' Column 0 is the flag column only in check box mode; it gets its header and cell
            ' templates from the control's resources instead of a text binding.
            If (CheckBoxes AndAlso dt.Columns.IndexOf(column) = 0) Then
                gridCol.HeaderTemplate = Resources("HeaderCheckboxDataTemplate")
                gridCol.CellTemplate = Resources("CheckboxDataTemplate")
            Else
                gridCol.Header = column.ColumnName
                gridCol.DisplayMemberBinding = New System.Windows.Data.Binding(column.ColumnName)
            End If
            gv.Columns.Add(gridCol)
        Next
        Return gv
    End Function

    ''' <summary>
    ''' Flags [False, True, True] give [1, 2] in row order. Without check boxes the list holds the
    ''' selected index or is empty.
    ''' </summary>
    Public Function GetSelectedIndices() As List(Of Integer)
        Dim ls As New List(Of Integer)
        If CheckBoxes Then

            For Each row As Object In _dt.Rows
                If row(0) = True Then
                    ls.Add(_dt.Rows.IndexOf(row))
                End If
            Next
        Else
            If lstInput.SelectedIndex <> -1 Then
                ls.Add(lstInput.SelectedIndex)
            End If
        End If
        Return ls
    End Function

    ''' <summary>
    ''' Searches depth first and stops at the first element whose Name matches, cast to T, or
    ''' Nothing if that element isn't a T.
    ''' </summary>
    Public Shared Function FindVisualChildByName(Of T As DependencyObject)(ByVal parent As DependencyObject, ByVal name As String) As T
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)
            Dim controlName As String = TryCast(child.GetValue(FrameworkElement.NameProperty), String)
            If controlName = name Then
                Return TryCast(child, T)
            End If
            Dim result As T = FindVisualChildByName(Of T)(child, name)
            If result IsNot Nothing Then
                Return result
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Ticking the header ticks every row.
    ''' </summary>
    Private Sub CheckBox_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim dRow As DataRow
        For Each dRow In _dt.Rows
            dRow(0) = True
        Next

        lstInput.ItemsSource = _dt.DefaultView

    End Sub

    ''' <summary>
    ''' Clears every row only while _bUnCheckAll is True, so a header untick caused by
    ''' DataCheckBox_Unchecked leaves the rows alone.
    ''' </summary>
    Private Sub CheckBox_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If _bUnCheckAll Then
            Dim dRow As DataRow
            For Each dRow In _dt.Rows
                dRow(0) = False
            Next

            lstInput.ItemsSource = _dt.DefaultView
        End If
    End Sub

    ''' <summary>
    ''' The header is ticked only when every row's flag is True after this change.
    ''' </summary>
    Private Sub DataCheckBox_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        _chkHeader = FindVisualChildByName(Of CheckBox)(lstInput, "chkAll")
        Dim dRow As DataRow
        Dim bCheckHeader As Boolean = True

        For Each dRow In _dt.Rows

            If dRow(0) = False Then
                bCheckHeader = False

            End If

        Next

        If bCheckHeader AndAlso Not IsNothing(_chkHeader) Then
            _chkHeader.IsChecked = True
        End If
        lstInput.ItemsSource = _dt.DefaultView
    End Sub

    ''' <summary>
    ''' Any unticked row unticks the header. Lowering _bUnCheckAll around that change makes
    ''' CheckBox_Unchecked, if it runs, skip its clear-all loop, so the other rows keep their ticks.
    ''' </summary>
    Private Sub DataCheckBox_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        _chkHeader = FindVisualChildByName(Of CheckBox)(lstInput, "chkAll")
        Dim dRow As DataRow
        Dim bUncheckHeader As Boolean = False

        For Each dRow In _dt.Rows

            If dRow(0) = False Then
                bUncheckHeader = True

            End If

        Next

        If bUncheckHeader AndAlso Not IsNothing(_chkHeader) Then
            _bUnCheckAll = False
            _chkHeader.IsChecked = False
            _bUnCheckAll = True
        End If
        lstInput.ItemsSource = _dt.DefaultView

    End Sub


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()


        ' Insert code required on object creation below this point.
        AddHandler lstInput.ItemContainerGenerator.StatusChanged, AddressOf ItemContainerGenerator_StatusChanged

        AddHandler lstInput.Loaded, AddressOf Me.lstInput_Loaded

    End Sub

    ''' <summary>
    ''' Sizes the last column, then ticks the header if all rows are already flagged, for example
    ''' after SelectIndexes. With no rows the header is ticked too.
    ''' </summary>
    Private Sub lstInput_Loaded(sender As Object, e As RoutedEventArgs)
        UpdateColumnsWidth(CType(sender, ListView))
        Dim dRow As DataRow
        Dim bCheckHeader As Boolean
        _bUnCheckAll = True
        _chkHeader = FindVisualChildByName(Of CheckBox)(lstInput, "chkAll")
        If Not IsNothing(_chkHeader) Then
            bCheckHeader = True
            Dim bUncheckHeader As Boolean = True
            For Each dRow In _dt.Rows

                If dRow(0) = False Then
                    bCheckHeader = False
                End If
            Next

            If bCheckHeader AndAlso Not IsNothing(_chkHeader) Then
                _chkHeader.IsChecked = True
            End If
        End If

    End Sub
    ''' <summary>
    ''' Overridable, so a derived class can act before or instead of raising the event.
    ''' </summary>
    Protected Overridable Sub OnLookupItemSelected()
        RaiseEvent LookupItemSelected()

    End Sub
    Private Sub ItemContainerGenerator_StatusChanged(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Private Sub lstInput_ItemMouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        OnLookupItemSelected()
    End Sub

    ''' <summary>
    ''' Returns the first descendant of type T found depth first, or Nothing for a null parent or no
    ''' match.
    ''' </summary>
    Public Shared Function FindVisualChild(Of T As DependencyObject)(ByVal depObj As DependencyObject) As T

        If Not depObj Is Nothing Then
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(depObj, i)
                If Not child Is Nothing AndAlso TypeOf child Is T Then
                    Return DirectCast(child, T)
                Else
                    Dim childOfChild As T = FindVisualChild(Of T)(child)

                    If Not childOfChild Is Nothing Then
                        Return childOfChild
                    End If
                End If

            Next

        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' The last column takes whatever width the other columns leave. For example, a 500-wide list
    ''' with columns of 120 and 80 gives the last column 300; if the others total 600, it gets 0.
    ''' </summary>
    Public Sub UpdateColumnsWidth(ByVal listView As ListView)
        Dim lastIndex As Integer = CType(listView.View, GridView).Columns.Count - 1
        If listView.ActualWidth = Double.NaN Then

            listView.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        End If

        Dim width = listView.ActualWidth

        'Calculating each column width.
        For i As Integer = 0 To CType(listView.View, GridView).Columns.Count - 1
            If (i <> lastIndex) Then
                width -= CType(listView.View, GridView).Columns(i).ActualWidth
            End If
        Next

        If width >= 0 Then
            CType(listView.View, GridView).Columns(lastIndex).Width = width

        Else
            CType(listView.View, GridView).Columns(lastIndex).Width = 0

        End If
    End Sub

    ''' <summary>
    ''' Sets the button captions from GetResValue lookups by key.
    ''' </summary>
    Private Sub InputSelectFromDataTableList_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        btnOK.Content = GetResValue("ZENLALIN_INPUT_SELECTFROMDATATABLELIST_OK", "OK")
        btnCancel.Content = GetResValue("ZENLALIN_INPUT_SELECTFROMDATATABLELIST_CANCEL", "Cancel")

    End Sub


End Class
