''' <summary>
''' Only builds its XAML, which holds an empty Grid.
''' </summary>
Public Class MacroVisualizer

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
