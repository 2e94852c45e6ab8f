' Implements one node of a custom tree as a user control holding a text label and plus/minus
' icons. Children live in a plain list, while parent and sibling links are set from outside
' through the Set methods, and nothing here keeps them in step with the list. Mouse events on the
' label and icons are forwarded to the control's own handlers, so pressing, dragging and clicking
' anywhere on the node act as one surface: a press followed by movement starts a copy drag of
' DragData, and a left release with no drag raises the node's Click. Identity for ancestry checks
' comes from a per-instance GUID.
Imports System.Windows.Forms.Label
Imports System.Windows.Forms.PictureBox
Imports System.Windows.Forms.Control
Imports System.Windows.Forms
Imports System.Drawing


Friend Class MetroStyleTreeNode

#Region " Members and properties "   '-------------------------------------------------------------------------------------
    ''' <summary>
    ''' Callers add children straight to this list; the Load handler checks its count only once,
    ''' when the control loads.
    ''' </summary>
    Private mlstNodes As New List(Of MetroStyleTreeNode)
    Public ReadOnly Property Nodes() As List(Of MetroStyleTreeNode)
        Get
            Return mlstNodes
        End Get
    End Property
    ''' <summary>
    ''' Only stored here; setting it does not switch the icons, which callers do through showPlus or
    ''' showMinus.
    ''' </summary>
    Private mblnExpanded As Boolean
    Public Property NodeText() As String
        Get
            Return Me.lblNodeText.Text
        End Get
        Set(ByVal Value As String)
            Me.lblNodeText.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' Text handed to DoDragDrop; while it is null or empty, movement never starts a drag.
    ''' </summary>
    Private mstrDragData As String
    Public Property DragData() As String
        Get
            Return mstrDragData
        End Get
        Set(ByVal Value As String)
            mstrDragData = Value
        End Set
    End Property
    Public Property LeftBorderVisible() As Boolean
        Get
            Return Me.pnlLeftBorder.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.pnlLeftBorder.Visible = value
        End Set
    End Property

    Friend Property Expanded() As Boolean
        Get
            Return mblnExpanded
        End Get
        Set(ByVal Value As Boolean)
            mblnExpanded = Value
        End Set
    End Property

    Private mobjParent As MetroStyleTreeNode
    Friend ReadOnly Property ParentNode() As MetroStyleTreeNode
        Get
            Return mobjParent
        End Get
    End Property
    ''' <summary>
    ''' Only assigns the link; the parent's Nodes list is not updated, and HasAncestor follows these
    ''' links rather than the lists.
    ''' </summary>
    Friend Sub SetParentNode(ByVal parentNode As MetroStyleTreeNode)
        mobjParent = parentNode
    End Sub

    Private mobjNextSibling As MetroStyleTreeNode
    ''' <summary>
    ''' Declared without a type, so it is typed Object and callers must cast the result.
    ''' </summary>
    Friend ReadOnly Property NextSibling()
        Get
            Return mobjNextSibling
        End Get
    End Property
    Friend Sub SetNextSibling(ByVal nextSibling As MetroStyleTreeNode)
        mobjNextSibling = nextSibling
    End Sub

    Private mobjPreviousSibling As MetroStyleTreeNode
    Friend ReadOnly Property PreviousSibling()
        Get
            Return mobjPreviousSibling
        End Get
    End Property
    Friend Sub SetPreviousSibling(ByVal previousSibling As MetroStyleTreeNode)
        mobjPreviousSibling = previousSibling
    End Sub

    Friend Sub SetTextColor(ByVal textColor As Color)
        lblNodeText.ForeColor = textColor
    End Sub

    Private mstrInstanceGUID As String
#End Region  '--------------------------------------------------------------------------------------------------------------

#Region " Construction/destruction "   '-----------------------------------------------------------------------------------
    Public Sub New()
        Call InitializeComponent()

        ' Register mouse events 
        AddHandler MyBase.MouseDown, AddressOf itm_MouseDown
        AddHandler MyBase.MouseUp, AddressOf itm_MouseUp
        AddHandler MyBase.MouseMove, AddressOf itm_MouseMove

        ' Register event handlers for the label and the icons
        AddHandler lblNodeText.MouseDown, AddressOf lbl_MouseDown
        AddHandler lblNodeText.MouseUp, AddressOf lbl_MouseUp
        AddHandler lblNodeText.MouseHover, AddressOf lbl_MouseHover
        AddHandler lblNodeText.MouseLeave, AddressOf lbl_MouseLeave
        AddHandler lblNodeText.MouseEnter, AddressOf lbl_MouseEnter
        AddHandler lblNodeText.MouseMove, AddressOf lbl_MouseMove
        AddHandler picPlus.MouseDown, AddressOf lbl_MouseDown
        AddHandler picPlus.MouseUp, AddressOf lbl_MouseUp
        AddHandler picPlus.MouseHover, AddressOf lbl_MouseHover
        AddHandler picPlus.MouseLeave, AddressOf lbl_MouseLeave
        AddHandler picPlus.MouseEnter, AddressOf lbl_MouseEnter
        AddHandler picPlus.MouseMove, AddressOf lbl_MouseMove
        AddHandler picMinus.MouseDown, AddressOf lbl_MouseDown
        AddHandler picMinus.MouseUp, AddressOf lbl_MouseUp
        AddHandler picMinus.MouseHover, AddressOf lbl_MouseHover
        AddHandler picMinus.MouseLeave, AddressOf lbl_MouseLeave
        AddHandler picMinus.MouseEnter, AddressOf lbl_MouseEnter
        AddHandler picMinus.MouseMove, AddressOf lbl_MouseMove

        ' A fresh GUID per instance gives each node its own identity string for HasAncestor.
        mstrInstanceGUID = System.Guid.NewGuid.ToString
        picPlus.Visible = False
        picMinus.Visible = False
    End Sub
#End Region  '--------------------------------------------------------------------------------------------------------------

#Region " Icon and indent logic "   '-----------------------------------------------------------------------------------


    ' Show the appropriate symbol based on if the node has children or not,  
    ' or is a root node
    Public Sub showMinus()
        ' Text shifts right to x = 22 to leave room for the icon; hidePlusMinus moves it back to x
        ' = 4.
        Me.lblNodeText.Location = New System.Drawing.Size(22, 3)
        Me.picPlus.Visible = False
        Me.picMinus.Visible = True
    End Sub

    Public Sub showPlus()
        Me.lblNodeText.Location = New System.Drawing.Size(22, 3)
        Me.picPlus.Visible = True
        Me.picMinus.Visible = False
    End Sub

    Public Sub hidePlusMinus()
        Me.lblNodeText.Location = New System.Drawing.Size(4, 3)
        Me.picPlus.Visible = False
        Me.picMinus.Visible = False
    End Sub

    Public Sub setIconsToBlack()
        picPlus.Image = My.Resources.Resources.plus
        picMinus.Image = My.Resources.Resources.minus
    End Sub

    Public Sub setIconsToWhite()
        picPlus.Image = My.Resources.Resources.plusInvert
        picMinus.Image = My.Resources.Resources.minusInvert
    End Sub

    Public Sub setIconsToGrey()
        picPlus.Image = My.Resources.Resources.plusGrey
        picMinus.Image = My.Resources.Resources.minusGrey
    End Sub


#End Region  '--------------------------------------------------------------------------------------------------------------

#Region "Dragging"   '-----------------------------------------------------------------------------------------------------
    Private mblnMouseDown As Boolean
    Private mblnDragging As Boolean
    Private mMouseDownLocation As Point
    Private mblnForwardingMouseUp As Boolean

    Public Sub itm_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        mblnMouseDown = True
        ' A new press clears any earlier drag so the next release can raise Click again.
        mblnDragging = False
        mMouseDownLocation = e.Location
    End Sub

    Public Sub itm_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' A left release raises Click only when no drag started since the press; this makes
        ' clicks on the label and icons raise the node's Click (the control raises its own Click
        ' for its background).
        If e.Button = MouseButtons.Left AndAlso (Not mblnDragging) AndAlso mblnForwardingMouseUp Then
            Me.OnClick(e)
        End If
        ' Clearing the press stops later moves from starting a drag until the next press.
        mblnMouseDown = False
    End Sub

    Public Sub itm_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If mblnMouseDown And (Not mblnDragging) Then
            With e.Location
                ' A drag starts only after moving more than 1 pixel on both axes; a move of 5
                ' pixels right and 0 down does not start one.
                If Math.Abs(.X - mMouseDownLocation.X) > 1 Then
                    If Math.Abs(e.Location.Y - mMouseDownLocation.Y) > 1 Then
                        If Not String.IsNullOrEmpty(Me.DragData) Then
                            ' After the drag-and-drop call returns, the press is dropped and the
                            ' dragging flag is set, so the release of this press does not raise
                            ' Click.
                            Me.DoDragDrop(Me.DragData, DragDropEffects.Copy)
                            mblnMouseDown = False
                            mblnDragging = True
                        End If
                    End If
                End If
            End With
        End If
    End Sub

    ' Add mouse events to a label 
    Public Sub lbl_MouseDown(sender As Object, e As MouseEventArgs)
        Me.OnMouseDown(e)
    End Sub

    Public Sub lbl_MouseMove(sender As Object, e As MouseEventArgs)
        Me.OnMouseMove(e)
    End Sub

    Public Sub lbl_MouseUp(sender As Object, e As MouseEventArgs)
        ' The flag is true only while a child's release is being forwarded, which is the only case
        ' where itm_MouseUp raises Click; Finally clears it even if a handler throws.
        mblnForwardingMouseUp = True
        Try
            Me.OnMouseUp(e)
        Finally
            mblnForwardingMouseUp = False
        End Try
    End Sub

    ' Hover 
    Public Sub lbl_MouseHover(sender As Object, e As EventArgs)
        Me.OnMouseHover(e)
    End Sub

    Public Sub lbl_MouseEnter(sender As Object, e As EventArgs)
        Me.OnMouseEnter(e)
    End Sub

    Public Sub lbl_MouseLeave(sender As Object, e As EventArgs)
        Me.OnMouseLeave(e)
    End Sub

#End Region  '--------------------------------------------------------------------------------------------------------------

#Region " Events "   '----------------------------------------------------------------------------------------------------
    Friend ReadOnly Property InstanceGUID() As String
        Get
            Return mstrInstanceGUID
        End Get
    End Property

    Public Sub lbl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblNodeText.Click

    End Sub
#End Region  '--------------------------------------------------------------------------------------------------------------

#Region " Control methods "   '----------------------------------------------------------------------------------------------
    Private Sub MetroStyleTreeNode_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Only children present at load time show the plus icon; nodes added later need showPlus
        ' called explicitly.
        If Nodes.Count > 0 Then
            Call showPlus()
        End If
    End Sub
#End Region

#Region " Search methods "
    ''' <summary>
    ''' Walks up the parent links comparing GUIDs: with A the parent of B and B the parent of C,
    ''' C.HasAncestor(A) checks B, then recurses into B, whose parent is A, and returns True. A node
    ''' is never its own ancestor, and a root returns False. PossibleAncestor must not be Nothing
    ''' once a parent exists, since its GUID is read.
    ''' </summary>
    Public Function HasAncestor(ByVal PossibleAncestor As MetroStyleTreeNode) As Boolean
        If ParentNode Is Nothing Then
            Return False
        Else
            If ParentNode.InstanceGUID = PossibleAncestor.InstanceGUID Then
                Return True
            Else
                Return ParentNode.HasAncestor(PossibleAncestor)
            End If
        End If
    End Function
#End Region

End Class
