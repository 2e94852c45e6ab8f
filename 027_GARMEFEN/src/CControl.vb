Imports FENVELIN.modCommonExtensions
Class CControl
    Public Sub New(Optional ByVal INIFileName As String = "")
        If INIFileName = "" Then
            Dim objType As Type = Me.GetType()
            Dim objAssembly As Reflection.Assembly = Reflection.Assembly.GetAssembly(objType)
            strINIFile = Replace(UCase(Replace(objAssembly.CodeBase, "file:///", "")), ".DLL", ".ini")
        Else
            strINIFile = INIFileName
        End If

        DoesFileExist(strINIFile, False)
    End Sub

    ''' <summary>
    ''' As the default property, obj("Key") reads section "Main".
    ''' </summary>
    Default ReadOnly Property Setting(ByVal Name As String, Optional ByVal Section As String = "Main") As Object
        Get
            ' Each read goes to the file fixed at construction, with no caching here.
            Return GetINIString(Section, Name, strINIFile)
        End Get
    End Property

    ReadOnly Property ININame() As String
        Get
            Return strINIFile
        End Get
    End Property

    ''' <summary>
    ''' Set only in the constructor, so every lookup uses the same file.
    ''' </summary>
    Private strINIFile As String
End Class
