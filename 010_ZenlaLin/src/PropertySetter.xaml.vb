' Provides a WPF user control that shows a title and an editable value with Set, Clear and Close
' buttons, each of which only raises an event for the host to handle. It can also show a list of
' filter values. InitPropertySetter should be called after construction: it fills the title and
' value and, when Filter is True, enlarges the control and loads the given values. Adding a value
' plays the intro storyboard and disables the other buttons until ValueEntered plays the outro and
' enables them again. Adding and deleting keep FilterValues and lstValues aligned by position, and
' both raise ValuesChanged with the whole collection.
Imports System.Windows
Imports System.Windows.Controls

Public Class PropertySetter

    Public Event CloseClick()
    Public Event SetClick(ByVal sender As Object)
    Public Event ClearClick(ByVal sender As PropertySetter)
    Public Event ValuesChanged(NewValues As Collections.ObjectModel.Collection(Of String))

    ''' <summary>
    ''' This holds the collection passed to InitPropertySetter itself, not a copy, so adds and
    ''' removals here also change the caller's collection.
    ''' </summary>
    Private gCollFilterValues As Collections.ObjectModel.Collection(Of String)

    Public Property FilterValues As Collections.ObjectModel.Collection(Of String)
        Get
            Return gCollFilterValues
        End Get
        Set(value As Collections.ObjectModel.Collection(Of String))
            gCollFilterValues = value
        End Set
    End Property

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Or evaluates both checks; when either returns True, the control is handed to MakeEvo
        ' before its height is set.
        If IsEvo() Or IsPartner() Then
            MakeEvo(Me)
        End If

        ' Add any initialization after the InitializeComponent() call.
        Me.Height = 60
    End Sub

    Private Sub btnClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        RaiseEvent CloseClick()
    End Sub

    Public Sub InitPropertySetter(Title As String, InitialValue As String, Optional Filter As Boolean = False, Optional FilterValues As Collections.ObjectModel.Collection(Of String) = Nothing)
        lblTitle.Content = Title
        txtValue.Text = InitialValue

        If Filter Then
            Me.Height = 150
            borderValues.Margin = New System.Windows.Thickness(0, -6, 0, 0)

            ' A Nothing list leaves FilterValues unchanged and loads nothing; ValueEntered creates
            ' a collection on the first added value.
            If IsNothing(FilterValues) = False Then
                Me.FilterValues = FilterValues
                LoadValues()
            End If
        End If
    End Sub

    ''' <summary>
    ''' This appends items in collection order, so lstValues item i matches FilterValues(i), which
    ''' btnDeleteValue_Click relies on when it removes by index.
    ''' </summary>
    Private Sub LoadValues()
        Dim value As String
        For Each value In FilterValues
            lstValues.Items.Add(value)
        Next
    End Sub

    Public Sub SetTextboxValue(value As String)
        txtValue.Text = value
    End Sub

    ''' <summary>
    ''' This lets the host close the control from code through the same CloseClick event that the
    ''' close button raises.
    ''' </summary>
    Public Sub CloseMe()
        RaiseEvent CloseClick()
    End Sub

    Private Sub btnSet_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSet.Click
        RaiseEvent SetClick(Me)
    End Sub

    Private Sub btnClear_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnClear.Click
        RaiseEvent ClearClick(Me)
    End Sub


    Private Sub btnAddValue_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAddValue.Click
        Dim ValueAsker As Media.Animation.Storyboard = Nothing
        ' This fetches the storyboard from the control's resources by key and begins it with this
        ' control as the containing object.
        ValueAsker = CType(Me.Resources.Item("IntroValueAsker"), Media.Animation.Storyboard)
        ValueAsker. _
            Begin(Me)

        ' The other buttons stay disabled while the entry box is open; ValueEntered enables them
        ' again.
        ToggleButtonsEnabled(False)
        Me.txtNewValue.Focus()
    End Sub

    Private Sub ToggleButtonsEnabled(ByVal [switch] As Boolean)
        btnAddValue.IsEnabled = [switch]
        btnDeleteValue.IsEnabled = [switch]
        btnSet.IsEnabled = [switch]
        btnClear.IsEnabled = [switch]
    End Sub

    ''' <summary>
    ''' Both the OK button and Enter in txtNewValue call this, so either one closes the entry box
    ''' and adds a non-empty value.
    ''' </summary>
    Private Sub ValueEntered()
        Dim ValueAsker As Media.Animation.Storyboard = Nothing
        ValueAsker = CType(Me.Resources.Item("OutroValueAsker"), Media.Animation.Storyboard)
        ValueAsker. _
            Begin(Me)

        ToggleButtonsEnabled(True)
        Dim value As String = txtNewValue.Text
        ' Empty input adds nothing and raises no event, but the box still closes and is cleared. A
        ' single character is upper-cased, so "a" becomes "A", while "ab" stays "ab".
        If value.Length > 0 Then
            If value.Length = 1 Then
                value = UCase(value)
            End If
            If FilterValues Is Nothing Then
                FilterValues = New Collections.ObjectModel.Collection(Of String)
            End If
            FilterValues.Add(value)
            lstValues.Items.Add(value)
            RaiseEvent ValuesChanged(FilterValues)
        End If
        txtNewValue.Text = ""

    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        ValueEntered()
    End Sub

    Private Sub txtNewValue_PreviewKeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtNewValue.PreviewKeyDown
        ' Only Enter completes the entry; other keys reach the text box as normal.
        If e.Key = Windows.Input.Key.Enter Then
            ValueEntered()
        End If
    End Sub

    Private Sub btnDeleteValue_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnDeleteValue.Click
        ' SelectedIndex is -1 when nothing is selected. The collection entry is removed first, at
        ' the same index, while the selection is still valid.
        If lstValues.SelectedIndex <> -1 Then
            FilterValues.RemoveAt(lstValues.SelectedIndex)
            lstValues.Items.RemoveAt(lstValues.SelectedIndex)
            RaiseEvent ValuesChanged(FilterValues)
        End If
    End Sub

    Private Sub UserControl_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        btnSet.Content = GetResValue("SELECT_PROPERTYSETTER", "Select")
        btnClear.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
        txtValues.Text = GetResValue("VALUES_PROPERTYSETTER", "Values")
    End Sub


End Class
