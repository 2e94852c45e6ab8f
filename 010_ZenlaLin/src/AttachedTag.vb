' Registers one attached property, ObjectTag, that stores any object on any DependencyObject, not
' only a UIElement, and defaults to Nothing.
Imports System.Windows

Public Class AttachedTag

    Public Shared ReadOnly ObjectTagProperty As DependencyProperty =
     DependencyProperty.RegisterAttached("ObjectTag", GetType(Object), GetType(AttachedTag), New FrameworkPropertyMetadata(Nothing))

    Public Shared Function GetObjectTag(d As DependencyObject) As Object
        Return d.GetValue(ObjectTagProperty)
    End Function

    Public Shared Sub SetObjectTag(d As DependencyObject, value As Object)
        d.SetValue(ObjectTagProperty, value)
    End Sub
End Class
