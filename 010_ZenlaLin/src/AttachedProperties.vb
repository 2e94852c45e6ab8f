' Defines WPF attached properties that let any UIElement carry extra per-element state: two free
' object slots (Tag, DataTag), three Points (ReturnPosition, DesiredPosition, MouseOffset), two
' UIElement references (SelectedChild, SpecialSelectedChild), an Integer PositionIndex and a
' Boolean BeingDragged. Each property is registered once in a Shared field initializer. Its Shared
' Set/Get pair calls SetValue/GetValue on the element passed in, so the values live on that
' element, not in this class. All use FrameworkPropertyMetadataOptions.None, so changing one
' triggers no layout or render pass and is not inherited by child elements, and none has a change
' callback.
Imports System.Windows

Public Class AttachedProperties

    #Region "Tag (Attached Property)"
    ''' <summary>
    ''' Registering the name "Tag" with owner AttachedProperties gives a property separate from
    ''' FrameworkElement.Tag, so both can hold different values on one element; the default is
    ''' Nothing.
    ''' </summary>
    Public Shared ReadOnly TagProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Tag", GetType(Object), GetType(AttachedProperties), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None))

    Public Shared Sub SetTag(ByVal element As UIElement, ByVal value As Object)
        element.SetValue(TagProperty, value)
    End Sub

    Public Shared Function GetTag(ByVal element As UIElement) As Object
        GetTag = element.GetValue(TagProperty)
    End Function
    #End Region

    #Region "ReturnPosition (Attached Property)"
    ''' <summary>
    ''' The (0,0) default means an element that was never given a return position reads the origin.
    ''' </summary>
    Public Shared ReadOnly ReturnPositionProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("ReturnPosition", GetType(Point), GetType(AttachedProperties), New FrameworkPropertyMetadata(New Point(0, 0), FrameworkPropertyMetadataOptions.None))

    Public Shared Sub SetReturnPosition(ByVal element As UIElement, ByVal value As Point)
        element.SetValue(ReturnPositionProperty, value)
    End Sub

    ''' <summary>
    ''' An unset element gets the metadata default (0,0) from GetValue, and the Nothing branch
    ''' returns New Point(), which is also (0,0), so callers see the origin either way.
    ''' </summary>
    Public Shared Function GetReturnPosition(ByVal element As UIElement) As Point
        Dim temp As Object = element.GetValue(ReturnPositionProperty)
        If temp Is Nothing Then Return New Point()
        Return CType(temp, Point)
    End Function
    #End Region

    #Region "DesiredPosition (Attached Property)"
    Public Shared ReadOnly DesiredPositionProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("DesiredPosition", GetType(Point), GetType(AttachedProperties), New FrameworkPropertyMetadata(New Point(0, 0), FrameworkPropertyMetadataOptions.None))

    Public Shared Sub SetDesiredPosition(ByVal element As UIElement, ByVal value As Point)
        element.SetValue(DesiredPositionProperty, value)
    End Sub

    ''' <summary>
    ''' Same pattern as GetReturnPosition: an unset value and Nothing both come back as (0,0).
    ''' </summary>
    Public Shared Function GetDesiredPosition(ByVal element As UIElement) As Point
        Dim temp As Object = element.GetValue(DesiredPositionProperty)
        If temp Is Nothing Then Return New Point()
        Return CType(temp, Point)
    End Function
    #End Region

    #Region "MouseOffset (Attached Property)"
    Public Shared ReadOnly MouseOffsetProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("MouseOffset", GetType(Point), GetType(AttachedProperties), New FrameworkPropertyMetadata(New Point(0, 0), FrameworkPropertyMetadataOptions.None))

    Public Shared Sub SetMouseOffset(ByVal element As UIElement, ByVal value As Point)
        element.SetValue(MouseOffsetProperty, value)
    End Sub

    ''' <summary>
    ''' Same pattern again, so an element with no stored offset yields (0,0).
    ''' </summary>
    Public Shared Function GetMouseOffset(ByVal element As UIElement) As Point
        Dim temp As Object = element.GetValue(MouseOffsetProperty)
        If temp Is Nothing Then Return New Point()
        Return CType(temp, Point)
    End Function
    #End Region

    #Region "SelectedChild (Attached Property)"
    ''' <summary>
    ''' Holds a reference to another UIElement, default Nothing; an element stored here stays
    ''' reachable for as long as the owner keeps the value.
    ''' </summary>
    Public Shared ReadOnly SelectedChildProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("SelectedChild", GetType(UIElement), GetType(AttachedProperties), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None))

    Public Shared Sub SetSelectedChild(ByVal element As UIElement, ByVal value As UIElement)
        element.SetValue(SelectedChildProperty, value)
    End Sub

    ''' <summary>
    ''' CType passes Nothing through, so an element with no selected child returns Nothing rather
    ''' than throwing.
    ''' </summary>
    Public Shared Function GetSelectedChild(ByVal element As UIElement) As UIElement
        Return CType(element.GetValue(SelectedChildProperty), UIElement)
    End Function
    #End Region

    #Region "PositionIndex (Attached Property)"
    ''' <summary>
    ''' The default of -1 lets callers tell an element that never got an index from one placed at
    ''' index 0.
    ''' </summary>
    Public Shared ReadOnly PositionIndexProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("PositionIndex", GetType(Integer), GetType(AttachedProperties), New FrameworkPropertyMetadata(-1, FrameworkPropertyMetadataOptions.None))

    Public Shared Sub SetPositionIndex(ByVal element As UIElement, ByVal value As Integer)
        element.SetValue(PositionIndexProperty, value)
    End Sub

    Public Shared Function GetPositionIndex(ByVal element As UIElement) As Integer
        ' CInt unboxes the stored Integer; for an unset element this is the metadata default, -1.
        Return CInt(element.GetValue(PositionIndexProperty))
    End Function

#End Region

    #Region "SpecialSelectedChild (Attached Property)"
    ''' <summary>
    ''' Kept apart from SelectedChild, so one element can hold two different child references at the
    ''' same time.
    ''' </summary>
    Public Shared ReadOnly SpecialSelectedChildProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("SpecialSelectedChild", GetType(UIElement), GetType(AttachedProperties), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None))

    Public Shared Sub SetSpecialSelectedChild(ByVal element As UIElement, ByVal value As UIElement)
        element.SetValue(SpecialSelectedChildProperty, value)
    End Sub

    Public Shared Function GetSpecialSelectedChild(ByVal element As UIElement) As UIElement
        Return CType(element.GetValue(SpecialSelectedChildProperty), UIElement)
    End Function
    #End Region


    #Region "DataTag (Attached Property)"
    ''' <summary>
    ''' A second object slot, independent of Tag, with the same Nothing default.
    ''' </summary>
    Public Shared ReadOnly DataTagProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("DataTag", GetType(Object), GetType(AttachedProperties), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None))

    Public Shared Sub SetDataTag(element As UIElement, value As Object)
        element.SetValue(DataTagProperty, value)
    End Sub

    Public Shared Function GetDataTag(element As UIElement) As Object
        Return element.GetValue(DataTagProperty)
    End Function
#End Region


#Region "BeingDragged (Attached Property)"
    ''' <summary>
    ''' The default is False, so GetBeingDragged reports False for any element that was never
    ''' flagged.
    ''' </summary>
    Public Shared ReadOnly BeingDraggedProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("BeingDragged", GetType(Boolean), GetType(AttachedProperties), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.None))

    Public Shared Sub SetBeingDragged(ByVal element As UIElement, ByVal value As Boolean)
        element.SetValue(BeingDraggedProperty, value)
    End Sub

    Public Shared Function GetBeingDragged(ByVal element As UIElement) As Boolean
        Return CType(element.GetValue(BeingDraggedProperty), Boolean)
    End Function
#End Region

End Class
