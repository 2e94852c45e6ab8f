' Each of two buttons switches a width resource between a small value and a large value. The
' button's own Tag remembers which value is set: an empty Tag means small, and "LARGE" means
' large.
Imports System.Windows
Public Class DataSetup
    Private Const SmallValue As Double = 70
    Private Const LargeValue As Double = 102

    Private Const SmallValueCustom As Double = 78
    Private Const LargeValueCustom As Double = 102

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub btnItemSize_Click(sender As Object, e As RoutedEventArgs) Handles btnItemSize.Click
        ' An empty Tag marks the small state. The first click sets the width to 102 and marks the
        ' button LARGE, and the next click sets it back to 70.
        If btnItemSize.Tag = "" Then
            Me.Resources("ListboxItemWidth") = LargeValue
            btnItemSize.Tag = "LARGE"
        Else
            Me.Resources("ListboxItemWidth") = SmallValue
            btnItemSize.Tag = ""
        End If

    End Sub

    Private Sub btnCustomItemSize_Click(sender As Object, e As RoutedEventArgs) Handles btnCustomItemSize.Click
        ' Works the same way as btnItemSize, but alternates between 78 and 102 and keeps its own
        ' Tag.
        If btnCustomItemSize.Tag = "" Then
            Me.Resources("ListboxItemWidthCustom") = LargeValueCustom
            btnCustomItemSize.Tag = "LARGE"
        Else
            Me.Resources("ListboxItemWidthCustom") = SmallValueCustom
            btnCustomItemSize.Tag = ""
        End If
    End Sub
End Class
