Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' The wizard window's WPF content (hosted by fmWizardMetro): it shows the wizard's screens (iMenuChild) one at a time
''' and goes where their ButtonClicked(tag, args) leads (modWizard.WizardNextScreen): the new layout name dialog, the load
''' screen, the copy name dialog or the layout designer on a layout. It opens on the screen its window was opened for:
''' the load screen (LoadMode), the designer on the layout to edit (EditMode), else the new layout name dialog; Main Menu
''' leads back to that screen. It asks its window to come to the front, to close, or to show a text after its title.
''' </summary>
Public Class WizardHomeMetro
    Inherits UserControl

    Public Event BringFormToFront()
    Public Event CloseForm()
    Public Event AppendTitle(ByVal TextToAppend As String)

    ''' <summary>The button (tag and args) whose screen the wizard opened on.</summary>
    Private gStrFirstTag As String
    Private gStrFirstArgs As String

    ''' <summary>The designer, while it is the screen shown.</summary>
    Private gObjDesigner As WizardReportLayoutMetro

    Private Sub WizardHomeMetro_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded comes again when the window is shown again: the screen shown stays.
        If Content IsNot Nothing Then Exit Sub
        Dim wizard As fmWizardMetro = Globals.ThisAddIn.mainWizardMetro
        gStrFirstArgs = ""
        If wizard.LoadMode Then
            gStrFirstTag = "LoadReport"
        ElseIf wizard.EditMode Then
            gStrFirstTag = "ReportLayout"
            gStrFirstArgs = wizard.EditFilename
        Else
            gStrFirstTag = "NewReport"
        End If
        Screen_ButtonClicked(gStrFirstTag, gStrFirstArgs)
    End Sub

    Private Sub Screen_ButtonClicked(ByVal Tag As String, ByVal Args As String)
        Try
            If Tag = "MainMenu" Then
                Tag = gStrFirstTag
                Args = gStrFirstArgs
            End If
            Dim strLayout As String = ""
            Dim blnNewLayout As Boolean
            Select Case WizardNextScreen(Tag, Args, strLayout, blnNewLayout)
                Case WizardScreen.NewLayoutName
                    ShowScreen(New WizardDialogNewName, "")
                Case WizardScreen.LoadLayouts
                    ShowScreen(New WizardLoadMetro, "")
                Case WizardScreen.CopyLayoutName
                    ShowScreen(New WizardDialogCopyName(strLayout), "")
                Case WizardScreen.ReportLayout
                    Dim designer As New WizardReportLayoutMetro(Me, strLayout, blnNewLayout)
                    AddHandler designer.BringFormToFront, AddressOf Designer_BringFormToFront
                    ShowScreen(designer, strLayout)
                Case WizardScreen.Close
                    RaiseEvent CloseForm()
            End Select
        Catch ex As Exception
            AppErrorHandler(ex.Message, Tag)
        End Try
    End Sub

    ''' <summary>Shows the screen in place of the one shown, with Title after the window's title ("" for none).</summary>
    Private Sub ShowScreen(ByVal Screen As UserControl, ByVal Title As String)
        If Content IsNot Nothing Then RemoveHandler DirectCast(Content, iMenuChild).ButtonClicked, AddressOf Screen_ButtonClicked
        If gObjDesigner IsNot Nothing Then RemoveHandler gObjDesigner.BringFormToFront, AddressOf Designer_BringFormToFront
        gObjDesigner = TryCast(Screen, WizardReportLayoutMetro)
        Content = Screen
        AddHandler DirectCast(Screen, iMenuChild).ButtonClicked, AddressOf Screen_ButtonClicked
        DirectCast(Screen, iMenuChild).InitMenuChild()
        RaiseEvent AppendTitle(Title)
    End Sub

    Private Sub Designer_BringFormToFront()
        RaiseEvent BringFormToFront()
    End Sub

    ''' <summary>True when the window may close: no designer is shown, or the designer saved its layout.</summary>
    Public Function SaveReportLayout() As Boolean
        If gObjDesigner Is Nothing Then Return True
        Return gObjDesigner.SaveLayout()
    End Function

    Public Sub ShowHelpFile()
        ShowHelpMetro()
    End Sub
End Class
