Imports System.Windows

Public Class LayoutLoadItem

#Region "Dependency Props"

    ''' <summary>
    ''' With a default of "", LayoutName reads as an empty string rather than Nothing until it
    ''' is set.
    ''' </summary>
    Public Shared ReadOnly LayoutNameProperty As DependencyProperty = DependencyProperty.Register("LayoutName", GetType(String), GetType(LayoutLoadItem), New FrameworkPropertyMetadata(""))

    Public Property LayoutName() As String
        Get
            Return Me.GetValue(LayoutNameProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(LayoutNameProperty, value)
        End Set
    End Property

#End Region
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' A theme error is reported, but construction carries on, so the control still
        ' appears.
        Try
            If Globals.ThisAddIn.ThemeLoaded Then
                ' if our bits are already loaded, remove the default theme
                RemoveDefaultThemeFromDictionary(Resources)
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message, "LoadItem")
        End Try

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Captions are set on Loaded, so they are applied again each time the control is
        ' loaded.
        btnEditLayout.Content = GetResValue("EDIT_LAYOUT_LAYOUTLOADITEM", "Edit Layout") ' Edit Layout
        btnCopyLayout.Content = GetResValue("COPY_LAYOUT_LAYOUTLOADITEM", "Copy Layout") ' Copy Layout
        btnGenerateLayout.Content = GetResValue("GENERATE_LAYOUTLOADITEM", "Generate") ' Generate
    End Sub
End Class
