' Shows a start menu with New, Load and Exit buttons and reports each choice as a ButtonClicked
' action with an empty tag. When a theme is loaded, the constructor swaps the menu image for the
' theme's own image. The extended constructor calls the basic one first and then stores flags,
' which Loaded reads later to choose the entry path. An empty Tag hides the menu and plays the
' disk animation, whose Completed event then shows the menu. Otherwise the flags decide whether
' the disk stays visible and whether the menu appears instantly, through the intro storyboard or
' through the delayed storyboard.
Imports Evdavia.NET.IO
Imports Microsoft.Office.Interop
Imports System.ComponentModel.Composition
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging

''' <summary>
''' Interaction logic for WizardMenu.xaml
''' </summary>
Public Class WizardMenu
    Inherits System.Windows.Controls.UserControl
    Implements iMenuChild

#Region "Variables"
    ''' <summary>
    ''' These flags are set only by the extended constructor; with the basic one they all stay
    ''' False.
    ''' </summary>
    Dim gBlnShowDisk As Boolean
    Dim gBlnIntroMenu As Boolean
    Dim gBlnDelayMenu As Boolean 'the menu is always shown after some time, never shown by itself
    Dim gBlnShowWoody As Boolean
#End Region

#Region "Events"

    Public Event ButtonClicked(ByVal ButtonClicked As String, ByVal ButtonTag As String) Implements iMenuChild.ButtonClicked
    Public Event ImageSetRequired()
#End Region

    Sub New(ByRef myParent As WizardHome)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Try

            ' Theme errors are reported rather than thrown, so the control is still built with its
            ' default look.
            If Globals.ThisAddIn.ThemeLoaded Then
                RemoveDefaultThemeFromDictionary(Me.Resources)
                SetLogoFromNewTheme(myParent)

            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message, "MenuNew")
        End Try
    End Sub

    Private Sub SetTestImage()
        Dim imageUri As New Uri("C:\SOURCESAFE\ZenlaLin\bin\Debug\Splash2006.bmp")
        'Create Source.
        Dim bi1 As BitmapImage = New BitmapImage()
        'BitmapImage.UriSource must be in a BeginInit/EndInit block.
        bi1.BeginInit()
        bi1.UriSource = imageUri
        ' OnLoad reads the whole image at EndInit, so PixelHeight is available right after.
        bi1.CacheOption = BitmapCacheOption.OnLoad
        bi1.EndInit()

        Dim height As Integer = bi1.PixelHeight
    End Sub

    ''' <summary>
    ''' If the theme marks the default logo as visible, the current image is kept. Otherwise the
    ''' path is ThemeBasePath joined directly to the file name, so the base path must end with a
    ''' separator, e.g. "X\" and "menu.png" give "X\menu.png". A missing file leaves the image
    ''' unchanged.
    ''' </summary>
    Public Sub SetLogoFromNewTheme(ByRef myParent As WizardHome)
        Dim visEvdaviaLogo As Visibility = CType(myParent.FindResource("MainMenuEvdaviaLogoVisibility"), Visibility)
        If visEvdaviaLogo.ToString = "Visible" Then Exit Sub

        Dim strImageFileName As String = CType(myParent.FindResource("MainMenuImageFileName"), String)
        Dim strImagePath As String = Globals.ThisAddIn.ThemeBasePath & strImageFileName

        If System.IO.File.Exists(strImagePath) Then
            Dim imageUri As New Uri(strImagePath)
            Dim imageNew As System.Windows.Media.ImageSource = New BitmapImage(imageUri)
            imageDynamic.Source = imageNew
            imageDynamic.UpdateLayout()
        End If
    End Sub

    Sub New(ByRef myParent As WizardHome, ByVal ShowDisk As Boolean, Optional ByVal IntroMenu As Boolean = True, Optional ByVal DelayMenu As Boolean = False, Optional ByVal ShowWoody As Boolean = False)
        ' Runs the basic constructor first, so theme setup finishes before the flags are stored;
        ' the flags are only read later, in Loaded.
        Me.New(myParent)
        gBlnShowDisk = ShowDisk
        gBlnIntroMenu = IntroMenu
        gBlnDelayMenu = DelayMenu
        gBlnShowWoody = ShowWoody
    End Sub

    ''' <summary>
    ''' Button captions are localised before the try block, so they are set even if the menu logic
    ''' below fails.
    ''' </summary>
    Private Sub WizardMenu_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        btnSkip.Content = GetResValue("SKIP_WIZARDMENU", "Skip")
        btnSkipAlways.Content = GetResValue("SKIP_ALWAYS_WIZARDMENU", "Skip Always")
        btnOne.Content = GetResValue("NEW_LAYOUT_WIZARDMENU", "New Layout")
        btnTwo.Content = GetResValue("LOAD_LAYOUT_WIZARDMENU", "Load Layout")
        btnThree.Content = GetResValue("EXIT_WIZARDMENU", "Exit")

        Try
            If gBlnShowWoody Then Me.imgWizardControl.MakeWoody()

            ' Tag is an Object; VB treats Nothing as equal to "", so an untagged control also
            ' takes the disk-animation path.
            If Me.Tag = "" Then
                HideMenu()
                iDiskMain.ShowDisk()
                Exit Sub
            End If

            If Not gBlnShowDisk Then iDiskMain.Visibility = Windows.Visibility.Hidden

            ' The delayed menu takes priority over the intro; with neither flag set, the menu is
            ' simply made visible without a storyboard.
            If gBlnDelayMenu Then
                ShowMenuDelayed()
            ElseIf Not gBlnIntroMenu Then
                Me.Menu.Visibility = Windows.Visibility.Visible
            Else
                ShowMenu()
            End If

        Catch ex As Exception
            AppErrorHandler(ex.Message, "MenuLoad")
        End Try
    End Sub

    ''' <summary>
    ''' Ends the empty-Tag path by bringing the menu in after the disk animation finishes.
    ''' </summary>
    Private Sub iDiskMain_Completed() Handles iDiskMain.Completed
        ShowMenu()
    End Sub
#Region "Functions"
    Private Sub HideMenu()
        ' Storyboards are looked up by key in this control's resources; FindResource throws if the
        ' key is missing, and Begin(Me) resolves the target names within this control.
        Dim hide As Storyboard = DirectCast(Me.FindResource("HideMenu"), Storyboard)
        hide.Begin(Me)
    End Sub
    Private Sub ShowMenu()
        Dim show As Storyboard = DirectCast(Me.FindResource("ShowMenu"), Storyboard)
        show.Begin(Me)
    End Sub
    Private Sub ShowMenuDelayed()
        Dim show As Storyboard = DirectCast(Me.FindResource("ShowMenuDelay"), Storyboard)
        show.Begin(Me)
    End Sub
#End Region

#Region "Events"
    Private Sub btnOne_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOne.Click
        RaiseEvent ButtonClicked("NewReport", "")
    End Sub

    Private Sub btnTwo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTwo.Click
        RaiseEvent ButtonClicked("LoadReport", "")
    End Sub

    Private Sub btnThree_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnThree.Click
        RaiseEvent ButtonClicked("EXIT", "")
    End Sub
#End Region

#Region "Interface Methods and Properties"
    Private Sub InitMenuChild() Implements iMenuChild.InitMenuChild
    End Sub
#End Region
End Class
