' Wraps a toggle button (tbTest) whose template holds a check box, and exposes the toggle state,
' the check box state and a caption as dependency properties. A left click copies the toggle state
' into IsButtonChecked and re-raises it as this control's Click. A right click flips the inner
' check box and stores its state in IsCheckBoxChecked. Both inner elements are reached through the
' toggle's visual tree, so its template must already be applied.
Imports System.Windows
Imports System.Windows.Media

Partial Public Class GroupingComplexButton

    Inherits System.Windows.Controls.UserControl

#Region "Dependency Properties"
    ''' <summary>
    ''' Defaults are an empty caption and both check states False.
    ''' </summary>
    Public Shared ReadOnly ButtonTextProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("ButtonText", GetType(String), GetType(GroupingComplexButton), New System.Windows.FrameworkPropertyMetadata(""))
    Public Shared ReadOnly IsButtonCheckedProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("IsButtonChecked", GetType(Boolean), GetType(GroupingComplexButton), New System.Windows.FrameworkPropertyMetadata(False))
    Public Shared ReadOnly IsCheckBoxCheckedProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("IsCheckBoxChecked", GetType(Boolean), GetType(GroupingComplexButton), New System.Windows.FrameworkPropertyMetadata(False))
#End Region

#Region "Dependency Property Wrappers"
    Public Property ButtonText() As String
        Get
            Return GetValue(GroupingComplexButton.ButtonTextProperty)
        End Get

        Set(ByVal value As String)
            Me.SetValue(GroupingComplexButton.ButtonTextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The setter also pushes the value onto tbTest. Bindings and styles set the dependency
    ''' property directly and bypass this wrapper, so they do not move the toggle.
    ''' </summary>
    Public Property IsButtonChecked() As Boolean
        Get
            Return CStr(GetValue(GroupingComplexButton.IsButtonCheckedProperty))
        End Get

        Set(ByVal value As Boolean)
            Me.SetValue(GroupingComplexButton.IsButtonCheckedProperty, value)
            Me.tbTest.IsChecked = value
        End Set
    End Property

    Public Property IsCheckBoxChecked() As Boolean
        Get
            Return CStr(GetValue(GroupingComplexButton.IsCheckBoxCheckedProperty))
        End Get

        Set(ByVal value As Boolean)
            Me.SetValue(GroupingComplexButton.IsCheckBoxCheckedProperty, value)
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
    ''' Changes only the toggle; IsButtonChecked keeps its previous value until the next click or
    ''' setter call.
    ''' </summary>
    Public Sub CheckButton()
        Me.tbTest.IsChecked = True
    End Sub
    Public Sub UnCheckButton()
        Me.tbTest.IsChecked = False
    End Sub
    Public Sub CheckInnerCheckBox()
        Me.GetTbTestCheckBox.IsChecked = True
    End Sub
    Public Sub UnCheckInnerCheckBox()
        Me.GetTbTestCheckBox.IsChecked = False
    End Sub
#End Region

    ''' <summary>
    ''' Marking the event handled stops the inner toggle's routed Click from bubbling past this
    ''' control, so listeners see only the Click raised here, with this control as sender.
    ''' </summary>
    Private Sub tbTest_Click(sender As Object, e As Windows.RoutedEventArgs) Handles tbTest.Click
        Me.IsButtonChecked = Me.tbTest.IsChecked
        RaiseEvent Click(Me, e)
        e.Handled = True
    End Sub

    Private Sub tbTest_MouseRightButtonDown(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles tbTest.MouseRightButtonDown
        Dim checkBox As System.Windows.Controls.CheckBox = Me.GetTbTestCheckBox
        checkBox.IsChecked = Not checkBox.IsChecked
        Me.IsCheckBoxChecked = checkBox.IsChecked
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Expects tbTest's first visual child to be a Border whose Child is a Grid holding the
    ''' CheckBox at index 0. Before the template is applied, GetChild finds no child and throws.
    ''' </summary>
    Private Function GetTbTestCheckBox() As System.Windows.Controls.CheckBox
        Dim dt As System.Windows.DataTemplate = Me.tbTest.ContentTemplate
        Dim border As System.Windows.Controls.Border = CType(VisualTreeHelper.GetChild(tbTest, 0), Controls.Border)
        Dim grid As System.Windows.Controls.Grid = CType(border.Child, Controls.Grid)

        Dim checkBox As System.Windows.Controls.CheckBox = CType(grid.Children(0), Controls.CheckBox)
        Return checkBox
    End Function

    ''' <summary>
    ''' Mirrors the check box's own state changes into IsCheckBoxChecked and keeps the routed event
    ''' from bubbling further.
    ''' </summary>
    Private Sub checkBox_Checked(sender As Object, e As Windows.RoutedEventArgs)
        Me.IsCheckBoxChecked = CType(sender, Controls.CheckBox).IsChecked
        e.Handled = True
    End Sub

    Private Sub checkBox_UnChecked(sender As Object, e As Windows.RoutedEventArgs)
        Me.IsCheckBoxChecked = CType(sender, Controls.CheckBox).IsChecked
        e.Handled = True
    End Sub

    Private Sub checkBox_Click(sender As Object, e As Windows.RoutedEventArgs)

    End Sub

End Class
