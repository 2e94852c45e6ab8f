' Supplies a DataGridView column whose string cells are edited through a panel with a read-only
' text box and a browse button. When a cell starts editing, it takes over the shared editing
' control, fills its text box and subscribes to the control's Browse event. A click on the button
' raises the control's Browse, which the cell re-raises as its own Browse with the cell as sender.
' Any listener must handle the cell's Browse and then set the value, because the text box cannot
' be typed into. A changed value is reported to the grid as a dirty cell so the grid commits it
' when editing ends.
Imports System.ComponentModel

''' <summary>
''' The constructor passes a new cell as the template, so every row the grid adds to this column
''' clones that cell and edits through the panel control.
''' </summary>
Friend Class AccSetDetailColumn
    Inherits DataGridViewColumn

    Public Sub New()
        MyBase.New(New AccSetDetailCell)
    End Sub

    Public Overrides Property CellTemplate() As DataGridViewCell
        Get
            Return MyBase.CellTemplate
        End Get
        Set(ByVal value As DataGridViewCell)
            ' A Nothing template is passed to the base unchanged; only a non-null value can throw.
            If value IsNot Nothing AndAlso _
                Not value.GetType().IsAssignableFrom(GetType(AccSetDetailCell)) Then
                Throw New InvalidCastException("Must be a AccSetDetailCell")
            End If
            MyBase.CellTemplate = value
        End Set
    End Property

End Class

Friend Class AccSetDetailCell
    Inherits DataGridViewTextBoxCell


    ''' <summary>
    ''' Subscribers get the cell that was being edited as sender and Nothing as the event arguments,
    ''' so the cell is how they find the row and column to fill.
    ''' </summary>
    Public Event Browse As EventHandler

    Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, _
        ByVal initialFormattedValue As Object, _
        ByVal dataGridViewCellStyle As DataGridViewCellStyle)

        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, _
            dataGridViewCellStyle)

        ' The control is shared by the cells of the column, so the handler of the cell that
        ' edited last is removed before this cell's handler is attached. Adding it each time
        ' editing starts without removing would raise Browse several times for a single click.
        Dim ctl As AccSetDetailControl = CType(DataGridView.EditingControl(), AccSetDetailControl)
        ' On the first edit after the control is created no cell has subscribed yet, so there is
        ' nothing to unhook.
        If ctl.BrowseCell IsNot Nothing Then
            RemoveHandler ctl.Browse, AddressOf ctl.BrowseCell.HandleAccSetDetailControlBrowse
        End If
        AddHandler ctl.Browse, AddressOf HandleAccSetDetailControlBrowse
        ctl.BrowseCell = Me
        ctl.BrowseHandlerSet = True
        ' A cell that has never been set shows DefaultNewRowValue, an empty string, in the text
        ' box.
        If Value Is Nothing Then
            ctl.Value = CStr(DefaultNewRowValue)
        Else
            ctl.Value = CStr(Value)
        End If
    End Sub

    ''' <summary>
    ''' This is Friend so another cell can name this handler through the control's BrowseCell when
    ''' it unhooks it.
    ''' </summary>
    Friend Sub HandleAccSetDetailControlBrowse(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent Browse(Me, Nothing)
    End Sub

    Public Overrides ReadOnly Property EditType() As Type
        Get
            ' Return the type of the editing control that AccSetDetailCell uses.
            Return GetType(AccSetDetailControl)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueType() As Type
        Get
            ' Return the type of the value that AccSetDetailCell contains.

            Return GetType(String)
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultNewRowValue() As Object
        Get
            ' Use an empty string as the default value.

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' When the cell being set is the one open in the editor, the text box is updated as well, so
    ''' the panel keeps showing the stored value. For example, with the current cell at column 2,
    ''' row 5, SetValue(5, "X") on a column 2 cell puts "X" in the text box. Other cells only store
    ''' the value.
    ''' </summary>
    Protected Overrides Function SetValue(ByVal rowIndex As Integer, ByVal value As Object) As Boolean
        If DataGridView IsNot Nothing Then
            If DataGridView.EditingControl IsNot Nothing AndAlso _
                DataGridView.CurrentCellAddress.X = ColumnIndex AndAlso _
                DataGridView.CurrentCellAddress.Y = rowIndex Then
                Dim ctl As AccSetDetailControl = CType(DataGridView.EditingControl, AccSetDetailControl)
                ctl.Value = CStr(value)
            End If
        End If
        Return MyBase.SetValue(rowIndex, value)
    End Function

End Class

''' <summary>
''' The grid owns one instance of this control and moves it between cells; each cell rebinds it in
''' InitializeEditingControl.
''' </summary>
Friend Class AccSetDetailControl
    Inherits Panel
    Implements IDataGridViewEditingControl
    Private dataGridViewControl As DataGridView
    ''' <summary>
    ''' This flag is set by every text change, including text set through Value by the cell rather
    ''' than by the user.
    ''' </summary>
    Private valueIsChanged As Boolean = False
    Private rowIndexNum As Integer
    Private mblnBrowseHandlerSet As Boolean
    ''' <summary>
    ''' This is the cell whose handler is attached to Browse, kept so the next cell can remove it
    ''' before attaching its own.
    ''' </summary>
    Friend BrowseCell As AccSetDetailCell

    Public Sub New()

        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        'create the text box and the browse button
        Me.mtxtText = New System.Windows.Forms.TextBox()
        Me.mbtnBrowse = New System.Windows.Forms.Button()

        ' 
        ' txtText
        ' 
        Me.Controls.Add(mtxtText)
        Me.Controls.Add(mbtnBrowse)
        mtxtText.Top = 0
        mtxtText.Left = 0
        ' The sizes come from the panel's default size at construction and leave the button the
        ' last 20 pixels. The anchors then stretch the text box and keep the button on the right
        ' edge when the grid resizes the panel to a cell.
        mtxtText.Width = Me.Width - 20
        mtxtText.BackColor = System.Drawing.Color.FromArgb(224, 224, 224)
        mtxtText.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        ' The text box is read-only, so the text changes only through Value, the formatted value
        ' or the cell's SetValue.
        mtxtText.ReadOnly = True
        mtxtText.Height = Me.Height
        mtxtText.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, System.Windows.Forms.AnchorStyles)

        ' button
        mbtnBrowse.Width = Me.Width - mtxtText.Width
        mbtnBrowse.Left = mtxtText.Width
        mbtnBrowse.Image = My.Resources.IMG_GLACCOUNTSET_GLLINKITEM_BROWSE
        mbtnBrowse.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
    End Sub

    Private WithEvents mtxtText As System.Windows.Forms.TextBox

    Private WithEvents mbtnBrowse As System.Windows.Forms.Button
    Private mlblBrowse As System.Windows.Forms.Label

    Public Event Browse As EventHandler

    Public Property Value() As String
        Get
            Return mtxtText.Text
        End Get
        Set(value As String)
            mtxtText.Text = value
        End Set
    End Property

    Public Property BrowseHandlerSet As Boolean
        Get
            Return mblnBrowseHandlerSet
        End Get
        Set(value As Boolean)
            mblnBrowseHandlerSet = value
        End Set
    End Property

    ' Implements the IDataGridViewEditingControl.EditingControlFormattedValue 
    ' property.
    Public Property EditingControlFormattedValue() As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            Return Value
        End Get
        Set(ByVal value As Object)


            ' CStr raises InvalidCastException for an object it cannot convert; the text is then
            ' cleared instead of the error reaching the grid.
            Try
                Me.Value = CStr(value)
            Catch
                Me.Value = ""
            End Try
        End Set
    End Property


    ' Implements the 
    ' IDataGridViewEditingControl.GetEditingControlFormattedValue method.
    Public Function GetEditingControlFormattedValue(ByVal context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
        Return Value
    End Function

    ' Implements the 
    ' IDataGridViewEditingControl.ApplyCellStyleToEditingControl method.
    Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        ' Only the font follows the cell style; the colours set in the constructor stay.
        Me.Font = dataGridViewCellStyle.Font

    End Sub

    ' Implements the IDataGridViewEditingControl.EditingControlRowIndex 
    ' property.
    Public Property EditingControlRowIndex() As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex
        Get
            Return rowIndexNum
        End Get
        Set(ByVal value As Integer)
            rowIndexNum = value
        End Set
    End Property

    ' Implements the IDataGridViewEditingControl.EditingControlWantsInputKey 
    ' method.
    Public Function EditingControlWantsInputKey(ByVal key As Keys, _
        ByVal dataGridViewWantsInputKey As Boolean) As Boolean _
        Implements IDataGridViewEditingControl.EditingControlWantsInputKey

            ' This returns the opposite of the grid's wish: keys the grid wants to handle go to
            ' the grid, and the control claims only the rest.
            Return Not dataGridViewWantsInputKey

    End Function

    ' Implements the IDataGridViewEditingControl.PrepareEditingControlForEdit 
    ' method.
    Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) _
        Implements IDataGridViewEditingControl.PrepareEditingControlForEdit


    End Sub

    ' Implements the IDataGridViewEditingControl 
    ' .RepositionEditingControlOnValueChange property.
    Public ReadOnly Property RepositionEditingControlOnValueChange() As Boolean _
        Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            ' A new value never changes the control's size, so the grid does not have to move it.
            Return False
        End Get
    End Property

    ' Implements the IDataGridViewEditingControl.EditingControlDataGridView 
    ' property.
    Public Property EditingControlDataGridView() As DataGridView _
        Implements IDataGridViewEditingControl.EditingControlDataGridView
        Get
            Return dataGridViewControl
        End Get
        Set(ByVal value As DataGridView)
            dataGridViewControl = value
        End Set
    End Property

    ' Implements the IDataGridViewEditingControl.EditingControlValueChanged 
    ' property.
    Public Property EditingControlValueChanged() As Boolean _
        Implements IDataGridViewEditingControl.EditingControlValueChanged
        Get
            Return valueIsChanged
        End Get
        Set(ByVal value As Boolean)
            valueIsChanged = value
        End Set
    End Property

    ' Implements the IDataGridViewEditingControl.EditingPanelCursor property.
    Public ReadOnly Property EditingPanelCursor() As Cursor _
        Implements IDataGridViewEditingControl.EditingPanelCursor
        Get
            Return MyBase.Cursor
        End Get
    End Property


    ''' <summary>
    ''' NotifyCurrentCellDirty makes the grid treat the cell as edited and read the formatted value
    ''' back when editing ends. EditingControlDataGridView must already be set when the text
    ''' changes, since it is dereferenced here.
    ''' </summary>
    Friend Sub mtxtText_TextChanged(sender As Object, e As EventArgs) Handles mtxtText.TextChanged
        valueIsChanged = True
        Me.EditingControlDataGridView.NotifyCurrentCellDirty(True)
    End Sub

    ''' <summary>
    ''' This reaches the cell that is currently editing through the handler attached in
    ''' InitializeEditingControl.
    ''' </summary>
    Friend Sub mbtnClicked_Clicked(sender As Object, e As EventArgs) Handles mbtnBrowse.Click
        RaiseEvent Browse(Me, Nothing)
    End Sub

End Class
