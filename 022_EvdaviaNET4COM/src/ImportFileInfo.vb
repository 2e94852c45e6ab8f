''' <summary>
''' Because it derives from MarshalByRefObject, remoting passes it by reference. Serializable
''' applies only when a formatter serializes it directly.
''' </summary>
<Serializable> _
Public Class ImportFileInfo
    Inherits MarshalByRefObject
    ''' <summary>
    ''' All values are held as given. CreationDate is text and is never parsed.
    ''' </summary>
    Private m_Name, m_Checksum, m_Company, m_CreationDate, m_ExportLibVersion, m_OriginalConnection, m_OriginalConnectionType, m_ReportName, m_FilePath, m_ReportType As String
    ''' <summary>
    ''' Revision holds a 64-bit value that stays 0 only until the constructor runs, since the
    ''' constructor sets every field.
    ''' </summary>
    Private m_Revision As Long
    Private m_SourceContainer, m_SystemType, m_TemplateName As String
    ''' <summary>
    ''' TemplateSize is stored as given: nothing here checks it for negatives or compares it with
    ''' the size of any file.
    ''' </summary>
    Private m_TemplateSize As Long
    Private m_TargetFolder, m_TargetConnection As String
    ''' <summary>
    ''' Each property reads and writes its backing field directly, with no trimming, defaulting or
    ''' null check, so Nothing set here is returned as Nothing; through a remoting proxy each get or
    ''' set is a separate call to the owning object.
    ''' </summary>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property
    Public Property Checksum() As String
        Get
            Return m_Checksum
        End Get
        Set(ByVal Value As String)
            m_Checksum = Value
        End Set
    End Property
    Public Property Company() As String
        Get
            Return m_Company
        End Get
        Set(ByVal Value As String)
            m_Company = Value
        End Set
    End Property
    Public Property CreationDate() As String
        Get
            Return m_CreationDate
        End Get
        Set(ByVal Value As String)
            m_CreationDate = Value
        End Set
    End Property
    Public Property ExportLibVersion() As String
        Get
            Return m_ExportLibVersion
        End Get
        Set(ByVal Value As String)
            m_ExportLibVersion = Value
        End Set
    End Property
    ''' <summary>
    ''' OriginalConnection and OriginalConnectionType are independent strings; nothing in the class
    ''' keeps the type consistent with the connection text.
    ''' </summary>
    Public Property OriginalConnection() As String
        Get
            Return m_OriginalConnection
        End Get
        Set(ByVal Value As String)
            m_OriginalConnection = Value
        End Set
    End Property
    Public Property OriginalConnectionType() As String
        Get
            Return m_OriginalConnectionType
        End Get
        Set(ByVal Value As String)
            m_OriginalConnectionType = Value
        End Set
    End Property
    Public Property ReportName() As String
        Get
            Return m_ReportName
        End Get
        Set(ByVal Value As String)
            m_ReportName = Value
        End Set
    End Property
    ''' <summary>
    ''' FilePath is kept as plain text; this class neither opens the file nor checks that it exists.
    ''' </summary>
    Public Property FilePath() As String
        Get
            Return m_FilePath
        End Get
        Set(ByVal Value As String)
            m_FilePath = Value
        End Set
    End Property
    Public Property ReportType() As String
        Get
            Return m_ReportType
        End Get
        Set(ByVal Value As String)
            m_ReportType = Value
        End Set
    End Property
    ''' <summary>
    ''' Any Long is accepted, including zero and negative numbers, because the setter only stores
    ''' it.
    ''' </summary>
    Public Property Revision() As Long
        Get
            Return m_Revision
        End Get
        Set(ByVal Value As Long)
            m_Revision = Value
        End Set
    End Property
    Public Property SourceContainer() As String
        Get
            Return m_SourceContainer
        End Get
        Set(ByVal Value As String)
            m_SourceContainer = Value
        End Set
    End Property
    Public Property SystemType() As String
        Get
            Return m_SystemType
        End Get
        Set(ByVal Value As String)
            m_SystemType = Value
        End Set
    End Property
    Public Property TemplateName() As String
        Get
            Return m_TemplateName
        End Get
        Set(ByVal Value As String)
            m_TemplateName = Value
        End Set
    End Property
    ''' <summary>
    ''' An Integer assigned here widens to Long implicitly, so no overflow can occur on the way in.
    ''' </summary>
    Public Property TemplateSize() As Long
        Get
            Return m_TemplateSize
        End Get
        Set(ByVal Value As Long)
            m_TemplateSize = Value
        End Set
    End Property
    Public Property TargetFolder() As String
        Get
            Return m_TargetFolder
        End Get
        Set(ByVal Value As String)
            m_TargetFolder = Value
        End Set
    End Property
    ''' <summary>
    ''' TargetConnection and TargetFolder are only stored; this class opens no connection and
    ''' touches no folder.
    ''' </summary>
    Public Property TargetConnection() As String
        Get
            Return m_TargetConnection
        End Get
        Set(ByVal Value As String)
            m_TargetConnection = Value
        End Set
    End Property
    ''' <summary>
    ''' Parameters are positional, and ImportFile passes them in this order. Revision and
    ''' TemplateSize are Long, so the values passed must convert. Nothing is validated: null strings
    ''' are stored as they are. Assigning in a different order than the parameters has no effect,
    ''' because each setter only stores its own field.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Checksum As String, ByVal Company As String, ByVal CreationDate As String, ByVal ExportLibVersion As String, ByVal OriginalConnection As String, ByVal OriginalConnectionType As String, ByVal ReportName As String, ByVal FilePath As String, ByVal ReportType As String, ByVal Revision As Long, ByVal SourceContainer As String, ByVal SystemType As String, ByVal TemplateName As String, ByVal TemplateSize As Long, ByVal TargetFolder As String, ByVal TargetConnection As String)
        ' Assignments go through the public properties rather than the m_ fields, so whatever a
        ' setter does also happens during construction.
        Me.Name = Name
        Me.ReportName = ReportName
        Me.Checksum = Checksum
        Me.Company = Company
        Me.CreationDate = CreationDate
        Me.ExportLibVersion = ExportLibVersion
        Me.OriginalConnection = OriginalConnection
        Me.OriginalConnectionType = OriginalConnectionType
        Me.SourceContainer = SourceContainer
        Me.SystemType = SystemType
        Me.TemplateName = TemplateName
        ' A Long parameter accepts any Integer argument by implicit widening, so callers holding
        ' an Integer size need no conversion.
        Me.TemplateSize = TemplateSize
        Me.TargetFolder = TargetFolder
        Me.TargetConnection = TargetConnection
        Me.ReportType = ReportType
        Me.FilePath = FilePath
        ' Declaring this constructor means Visual Basic generates no parameterless one, so every
        ' instance is created with all seventeen values supplied at once.
        Me.Revision = Revision
    End Sub
End Class
