Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' One year's quarters (Q1-Q4) and halves (H1, H2) as toggles, for the grouping centres. Written from its callers
''' (GroupingCenterMetro, GroupingCenterQuarters, which knows it as GroupingQuartersButton), as GroupingComplexButtonMetro is.
''' </summary>
Partial Public Class GroupingQuartersButtonMetro

    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' ButtonText defaults to "", so every click event passes "" as its text until a caller sets
    ''' it.
    ''' </summary>
    Public Shared ReadOnly ButtonTextProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("ButtonText", GetType(String), GetType(GroupingQuartersButtonMetro), New System.Windows.FrameworkPropertyMetadata(""))

    ''' <summary>
    ''' The text each click event passes first, letting one handler tell several of these controls
    ''' apart.
    ''' </summary>
    Public Property ButtonText() As String
        Get
            Return GetValue(GroupingQuartersButtonMetro.ButtonTextProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(GroupingQuartersButtonMetro.ButtonTextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each quarter event passes its own fixed number (1 to 4) beside the text, and each half event
    ''' passes 1 or 2.
    ''' </summary>
    Public Event Quarter1_Click(ByVal Text As String, ByVal QuarterNumber As Integer, ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event Quarter2_Click(ByVal Text As String, ByVal QuarterNumber As Integer, ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event Quarter3_Click(ByVal Text As String, ByVal QuarterNumber As Integer, ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event Quarter4_Click(ByVal Text As String, ByVal QuarterNumber As Integer, ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event Half1_Click(ByVal Text As String, ByVal HalfNumber As Integer, ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event Half2_Click(ByVal Text As String, ByVal HalfNumber As Integer, ByVal sender As Object, ByVal e As RoutedEventArgs)

    Public Sub New()
        InitializeComponent()
    End Sub

    ' A half shows checked when both of its quarters are.
    Public Sub SetQtr1(ByVal Checked As Boolean)
        ' Setting IsChecked in code raises no Click, so these setters raise no Quarter or Half
        ' event. Example: SetQtr1(True) with Q2 unchecked leaves H1 unchecked, and a later
        ' SetQtr2(True) checks H1.
        tbQ1.IsChecked = Checked
        tbH1.IsChecked = tbQ1.IsChecked And tbQ2.IsChecked
    End Sub
    Public Sub SetQtr2(ByVal Checked As Boolean)
        tbQ2.IsChecked = Checked
        tbH1.IsChecked = tbQ1.IsChecked And tbQ2.IsChecked
    End Sub
    ''' <summary>
    ''' Works like SetQtr1 and SetQtr2, but for the second half: Q3 and Q4 decide H2.
    ''' </summary>
    Public Sub SetQtr3(ByVal Checked As Boolean)
        tbQ3.IsChecked = Checked
        tbH2.IsChecked = tbQ3.IsChecked And tbQ4.IsChecked
    End Sub
    Public Sub SetQtr4(ByVal Checked As Boolean)
        tbQ4.IsChecked = Checked
        tbH2.IsChecked = tbQ3.IsChecked And tbQ4.IsChecked
    End Sub

    ''' <summary>
    ''' The toggle has already flipped itself when Click arrives, so handlers can read the sender's
    ''' IsChecked for the new state.
    ''' </summary>
    Private Sub tbQ1_Click(sender As Object, e As RoutedEventArgs) Handles tbQ1.Click
        RaiseEvent Quarter1_Click(ButtonText, 1, sender, e)
    End Sub
    Private Sub tbQ2_Click(sender As Object, e As RoutedEventArgs) Handles tbQ2.Click
        RaiseEvent Quarter2_Click(ButtonText, 2, sender, e)
    End Sub
    Private Sub tbQ3_Click(sender As Object, e As RoutedEventArgs) Handles tbQ3.Click
        RaiseEvent Quarter3_Click(ButtonText, 3, sender, e)
    End Sub
    Private Sub tbQ4_Click(sender As Object, e As RoutedEventArgs) Handles tbQ4.Click
        RaiseEvent Quarter4_Click(ButtonText, 4, sender, e)
    End Sub
    ''' <summary>
    ''' A half's click changes none of the quarter toggles here. A handler that wants the quarters
    ''' to match calls the SetQtr methods.
    ''' </summary>
    Private Sub tbH1_Click(sender As Object, e As RoutedEventArgs) Handles tbH1.Click
        RaiseEvent Half1_Click(ButtonText, 1, sender, e)
    End Sub
    Private Sub tbH2_Click(sender As Object, e As RoutedEventArgs) Handles tbH2.Click
        RaiseEvent Half2_Click(ButtonText, 2, sender, e)
    End Sub

End Class
