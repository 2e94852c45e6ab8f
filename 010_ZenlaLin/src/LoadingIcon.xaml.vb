''' <summary>
''' There is no logic here; SpinnerRotate rotates the grid about its centre.
''' </summary>
Public Class LoadingIcon

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub
End Class
