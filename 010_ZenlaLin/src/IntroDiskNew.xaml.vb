Imports System.Windows.Media.Animation

''' <summary>
''' Plays IntroDisk, then ShineA, then ShowMenu, each starting from the previous one's
''' Completed, and then raises Completed.
''' </summary>
Public Class IntroDiskNew

#Region "Custom Events"

    Event Completed()

#End Region

#Region "Public Methods"


    ''' <summary>
    ''' Perform disk intro animation before other HomeScreen Animations can begin.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ShowDisk()
        Dim storyBoardReference As Storyboard = FindResource("IntroDisk")

        AddHandler storyBoardReference.Completed, AddressOf sbIntro_Completed
        ' Passing Me makes the storyboard's target names resolve against this control's named
        ' elements.
        storyBoardReference.Begin(Me)
    End Sub

#End Region

#Region "Private Methods"

    Private Sub sbIntro_Completed()
        ' intro animation is done, begin shine do!
        ShineDisk()
    End Sub

    'this is the method responsible for the glint perfomed on the Disk after introAnimation
    Private Sub ShineDisk()
        Dim storyBoardReference As Storyboard = FindResource("ShineA")

        AddHandler storyBoardReference.Completed, AddressOf sbShine_Completed
        storyBoardReference.Begin(Me)
    End Sub

    Private Sub sbShine_Completed()
        ' shine sequence is done

        ' show load menu
        ShowMenu()
    End Sub

    Private Sub ShowMenu()
        Dim storyBoardReference As Storyboard = FindResource("ShowMenu")

        AddHandler storyBoardReference.Completed, AddressOf sbShowMenu_Completed
        storyBoardReference.Begin(Me)
    End Sub

    Private Sub sbShowMenu_Completed()
        ' This fires only after all three storyboards have finished.
        RaiseEvent Completed()
    End Sub

#End Region
End Class
