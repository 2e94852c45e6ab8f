''' <summary>
''' A user control that shows one list row as a label, an optional arrow picture and four border
''' panels. It turns mouse input on its children into events of the row itself, so containers only
''' handle the control's own events. A mouse down starts a drag. With DragData set, it drags that
''' string. Otherwise, when the grandparent control is named metlstLayouts, a completed drop asks an
''' RDAtoRDBridge.RDIPCClient to generate the layout named by the row text.
''' </summary>
Friend Class MetroStyleListItem

    Inherits UserControl

    Private mclrBorderColor As Color
    Private mclrTextColor As Color
    Private mstrDragData As String
    Private mclrRowMouseHoverColor As Color
    Private _Value As String

    Public Sub New(Optional ByVal ShowArrow As Boolean = False)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Both colours start as the same green; the BorderColor and TextColor setters push each
        ' value to the border panels and the label.
        Me.BorderColor = Color.FromArgb(0, 192, 0)
        Me.TextColor = Color.FromArgb(0, 192, 0)
        ' With mnemonics off, an ampersand in the item text is drawn literally instead of
        ' underlining the next character.
        Me.lblItemText.UseMnemonic = False
        pbArrow.Visible = ShowArrow
        ' The label moves right to x 26 to clear the arrow picture when it is shown, and sits at x
        ' 4 otherwise.
        If ShowArrow Then
            lblItemText.Location = New Point(26, 3)
        Else
            lblItemText.Location = New Point(4, 3)
        End If

        ' Child controls receive their own mouse events, so each child is wired to handlers that
        ' re-raise the event on this control; otherwise clicks on the label or arrow would never
        ' reach code listening to the row.
        AddHandler Me.MouseDown, AddressOf itm_MouseDown
        AddHandler Me.MouseUp, AddressOf itm_MouseUp
        AddHandler lblItemText.MouseUp, AddressOf itm_MouseUp
        AddHandler lblItemText.MouseDown, AddressOf lbl_MouseDown
        AddHandler lblItemText.MouseHover, AddressOf lbl_MouseHover
        AddHandler lblItemText.MouseLeave, AddressOf lbl_MouseLeave
        AddHandler lblItemText.MouseEnter, AddressOf lbl_MouseEnter
        AddHandler lblItemText.Click, AddressOf lbl_Click

        AddHandler pbArrow.MouseUp, AddressOf itm_MouseUp
        AddHandler pbArrow.MouseDown, AddressOf lbl_MouseDown
        AddHandler pbArrow.MouseLeave, AddressOf lbl_MouseLeave
        AddHandler pbArrow.MouseEnter, AddressOf lbl_MouseEnter
        AddHandler pbArrow.Click, AddressOf lbl_Click

    End Sub

    Public Sub ChangeArrow(ByRef Invert As Boolean)
        If Invert Then
            pbArrow.Image = My.Resources.ForwardArrowInvert
        Else
            pbArrow.Image = My.Resources.ForwardArrow
        End If

    End Sub

    Public Sub itm_MouseDown(sender As Object, e As MouseEventArgs)
        Dim itm As MetroStyleListItem

        ' The cast holds because label and arrow mouse downs arrive through OnMouseDown, which
        ' raises MouseDown with this control as sender.
        itm = CType(sender, MetroStyleListItem)
        If Not String.IsNullOrEmpty(DragData) Then
            ' start a drag operation for BI Needs List...
            Me.DoDragDrop(DragData, DragDropEffects.Copy)

        ElseIf itm.Parent.Parent.Name = "metlstLayouts" Then
            Dim res As DragDropEffects
            Dim objRD As RDAtoRDBridge.RDIPCClient

            ' DoDragDrop blocks until the drop ends; the layout is generated only if a target
            ' accepted the copy, so a drag released elsewhere does nothing.
            res = Me.DoDragDrop("", DragDropEffects.Copy)
            If res <> DragDropEffects.None Then
                objRD = New RDAtoRDBridge.RDIPCClient
                objRD.GenerateThisLayout(itm.Text)
                ' The client reports failure through its Error property rather than throwing, so
                ' the error is rethrown here; a timeout is replaced by the add-in's bridge timeout
                ' exception.
                If objRD.Error IsNot Nothing Then
                    If TypeOf objRD.Error Is TimeoutException Then
                        Throw ThisAddIn.GetRDBridgeTimeOutError()
                    Else
                        Throw objRD.Error
                    End If
                End If
            End If
        End If

    End Sub

    Public Sub itm_MouseUp(sender As Object, e As MouseEventArgs)
        'only a left mouse button first!
        If (e.Button = Windows.Forms.MouseButtons.Left) AndAlso (sender IsNot Me) Then
            ' The control's own MouseUp is excluded because Windows Forms already raises Click for
            ' clicks on the control itself; only label and arrow releases need OnClick.
            Me.OnClick(e)
        End If

    End Sub

    Public Sub lbl_MouseDown(sender As Object, e As MouseEventArgs)
        Me.OnMouseDown(e)

    End Sub

    Public Sub lbl_MouseHover(sender As Object, e As EventArgs)
        Me.OnMouseHover(e)

    End Sub

    Public Sub lbl_MouseEnter(sender As Object, e As EventArgs)
        Me.OnMouseEnter(e)

    End Sub

    Public Sub lbl_MouseLeave(sender As Object, e As EventArgs)
        Me.OnMouseLeave(e)

    End Sub

    Public Sub lbl_Click(sender As Object, e As EventArgs)

    End Sub

    Public Property BorderColor As Color
        Get
            Return mclrBorderColor
        End Get
        Set(value As Color)
            mclrBorderColor = value
            pnlTopBorder.BackColor = value
            pnlBottomBorder.BackColor = value
            pnlLeftBorder.BackColor = value
            pnlRightBorder.BackColor = value
        End Set
    End Property

    Public Sub HideBorder()
        pnlTopBorder.Visible = False
        pnlBottomBorder.Visible = False
        pnlLeftBorder.Visible = False
        pnlRightBorder.Visible = False

    End Sub

    Public Property TextColor As Color
        Get
            Return mclrTextColor
        End Get
        Set(value As Color)
            mclrTextColor = value
            lblItemText.ForeColor = value
        End Set
    End Property

    Public Overrides Property Font As Font
        Get
            Return lblItemText.Font
        End Get
        Set(value As Font)
            lblItemText.Font = value
        End Set
    End Property

    Public Overrides Property Text As String
        Get
            'This overrides the Label.Text
            'DO NOT CHANGE
            Return lblItemText.Text
        End Get
        Set(value As String)
            'This overrides the Label.Text
            'DO NOT CHANGE
            lblItemText.Text = value
        End Set
    End Property

    Public Property Value As String
        Get
            Return _Value
        End Get
        Set(value As String)
            _Value = value
        End Set
    End Property

    Public Property DragData As String
        Get
            Return mstrDragData
        End Get
        Set(value As String)
            mstrDragData = value
        End Set
    End Property

End Class
