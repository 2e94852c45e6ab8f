' Variant of the grouping button with only a toggle (tbTest) and no inner check box. It exposes a
' caption and the toggle state as dependency properties and re-raises the toggle's click as its
' own Click event. IsCheckBoxChecked is registered here but changes only through its setter.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class GroupingComplexButtonMetro

    Inherits System.Windows.Controls.UserControl

#Region "Dependency Properties"
    Public Shared ReadOnly ButtonTextProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("ButtonText", GetType(String), GetType(GroupingComplexButtonMetro), New System.Windows.FrameworkPropertyMetadata(""))
    Public Shared ReadOnly IsButtonCheckedProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("IsButtonChecked", GetType(Boolean), GetType(GroupingComplexButtonMetro), New System.Windows.FrameworkPropertyMetadata(False))
    Public Shared ReadOnly IsCheckBoxCheckedProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("IsCheckBoxChecked", GetType(Boolean), GetType(GroupingComplexButtonMetro), New System.Windows.FrameworkPropertyMetadata(False))
#End Region

#Region "Dependency Property Wrappers"
    Public Property ButtonText() As String
        Get
            Return GetValue(GroupingComplexButtonMetro.ButtonTextProperty)
        End Get

        Set(ByVal value As String)
            Me.SetValue(GroupingComplexButtonMetro.ButtonTextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps tbTest in step with the property; values applied through bindings skip this
    ''' wrapper and leave the toggle unchanged.
    ''' </summary>
    Public Property IsButtonChecked() As Boolean
        Get
            Return CStr(GetValue(GroupingComplexButtonMetro.IsButtonCheckedProperty))
        End Get

        Set(ByVal value As Boolean)
            Me.SetValue(GroupingComplexButtonMetro.IsButtonCheckedProperty, value)
            Me.tbTest.IsChecked = value
        End Set
    End Property

    Public Property IsCheckBoxChecked() As Boolean
        Get
            Return CStr(GetValue(GroupingComplexButtonMetro.IsCheckBoxCheckedProperty))
        End Get

        Set(ByVal value As Boolean)
            Me.SetValue(GroupingComplexButtonMetro.IsCheckBoxCheckedProperty, value)
        End Set
    End Property
#End Region

#Region "Public Events"
    Public Event Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
#End Region

#Region "Member Variables"

#End Region

#Region "Construction/Initialization"
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region

#Region "Public Properties"

#End Region

#Region "Public Interface"
    ''' <summary>
    ''' Sets the toggle only; IsButtonChecked is not updated here.
    ''' </summary>
    Public Sub CheckButton()
        Me.tbTest.IsChecked = True
    End Sub
    Public Sub UnCheckButton()
        Me.tbTest.IsChecked = False
    End Sub

#End Region

    ''' <summary>
    ''' Stores the toggle's new state, raises Click with this control as sender, and marks the
    ''' routed event handled so it goes no further up the tree.
    ''' </summary>
    Private Sub tbTest_Click(sender As Object, e As Windows.RoutedEventArgs) Handles tbTest.Click
        Me.IsButtonChecked = Me.tbTest.IsChecked
        RaiseEvent Click(Me, e)
        e.Handled = True
    End Sub
End Class
