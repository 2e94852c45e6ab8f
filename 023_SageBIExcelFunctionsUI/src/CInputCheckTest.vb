' Builds a checklist of publishing directive names for the UI and turns the user's choices back
' into one string. LoadDirectives fills the Directives collection from the files that a directives
' manager lists, and marks as checked each name found in the supplied values. GetDirectivesToUse
' later reads the same collection and joins the checked names. Each entry is a cInputCheckTestData
' pair of name and flag, which can be changed between the two calls.
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Public Class cInputCheckTest
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' An ObservableCollection reports adds, removes and clears to bound controls, so reloading
    ''' refreshes the list without replacing the collection object.
    ''' </summary>
    Private _Directives As New ObservableCollection(Of cInputCheckTestData)
    Public Property Directives() As ObservableCollection(Of cInputCheckTestData)
        Get
            Return _Directives
        End Get
        Set(ByVal value As ObservableCollection(Of cInputCheckTestData))
            _Directives = value
        End Set
    End Property

    Private Sub LoadDummyLayouts()
        Directives.Add(New cInputCheckTestData("First", False))
        Directives.Add(New cInputCheckTestData("Second", True))
        Directives.Add(New cInputCheckTestData("Third", False))
        Directives.Add(New cInputCheckTestData("Fof", True))
    End Sub

    Private Function GetPathFromFile(ByVal fileName As String) As String
        Dim strPath As String = fileName
        strPath = Mid(strPath, 1, strPath.LastIndexOf("\"))
        Return strPath
    End Function

    Private Function GetFileFromPath(ByVal fileName As String) As String
        Dim strPath As String = fileName
        strPath = Mid(strPath, strPath.LastIndexOf("\") + 2)
        Return strPath
    End Function

    Public Sub LoadDirectives(ByVal Values As String())
        ' Clearing first keeps repeated loads from stacking duplicate entries.
        Me.Directives.Clear()
        Dim lstDefaultDirectives As String() = Nothing
        Dim Mngr As Evdavia.NET.Publishing.PublishingDirectivesManager = New Evdavia.NET.Publishing.PublishingDirectivesManager(Current.Controller.PublishingDirectivePath)
        lstDefaultDirectives = Mngr.FileList()
        For Each strDFile As String In lstDefaultDirectives
            Dim strFile As String = modReportingManagement.GetFileNameFromPath(strDFile)
            ' Drops only the last extension, so "Report.v2.xml" becomes "Report.v2".
            strFile = strFile.Substring(0, strFile.LastIndexOf("."))
            Dim IsChecked As Boolean = False
            If Values IsNot Nothing Then
                ' Matching is exact and case-sensitive against the trimmed name, while the stored
                ' name keeps any surrounding spaces.
                IsChecked = Values.Contains(strFile.Trim)
            End If
            Me.Directives.Add(New cInputCheckTestData(strFile, IsChecked))
        Next
    End Sub

    Public Function GetDirectivesToUse() As String
        Dim strDirectives As String = ""
        For Each obj As cInputCheckTestData In Me.Directives
            If obj.Checked Then
                strDirectives &= obj.Name & "; "
            End If
        Next
        ' With nothing checked the string is empty, so returning here avoids a Substring call with
        ' a negative length.
        If strDirectives = "" Then Return ""
        ' Removes the trailing "; ": checked "A" and "C" give "A; C; " and then "A; C".
        strDirectives = strDirectives.Substring(0, strDirectives.Length - 2)
        Return strDirectives
    End Function
End Class

Public Class cInputCheckTestData
    Private gStrName As String
    Private gBlnChecked As Boolean
    Public Sub New(ByVal Name As String, ByVal Checked As Boolean)
        Me.Name = Name
        Me.Checked = Checked
    End Sub

    Public Property Name() As String
        Get
            Return gStrName
        End Get
        Set(ByVal value As String)
            gStrName = value
        End Set
    End Property
    Public Property Checked() As Boolean
        Get
            Return gBlnChecked
        End Get
        Set(ByVal value As Boolean)
            gBlnChecked = value
        End Set
    End Property
End Class
