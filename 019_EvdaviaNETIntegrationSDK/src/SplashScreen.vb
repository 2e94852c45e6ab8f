Imports System.Drawing
Imports System.Windows.Forms
Imports Evdavia.NET.Integration.Interfaces

''' <summary>A borderless window, centred on the screen, showing the licensor's splash image.</summary>
Public Class SplashScreen : Inherits Form : Implements ISplashScreen

    Public Sub New(ByVal SplashImage As Image)
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        BackgroundImage = SplashImage
        If SplashImage IsNot Nothing Then ClientSize = SplashImage.Size
    End Sub
End Class
