''' <summary>
''' A report column with a name and a kind, either Normal or Spacer. The only constructor sets both
''' through the public properties. Those properties read and write the backing fields without
''' checks, so Name may be Nothing.
''' </summary>
Public Class ReportColumnSimple
    Private gStrName As String = Nothing
    Private gEnumType As eReportColumnSimpleType
    Public Enum eReportColumnSimpleType
        Normal
        Spacer
    End Enum
    Public Property Name() As String
        Get
            Name = gStrName
        End Get
        Set(ByVal strName As String)
            gStrName = strName
        End Set
    End Property
    Public Property Type() As eReportColumnSimpleType
        Get
            Type = gEnumType
        End Get
        Set(ByVal enumType As eReportColumnSimpleType)
            gEnumType = enumType
        End Set
    End Property
    Public Sub New(ByVal Name As String, ByVal Type As eReportColumnSimpleType)
        Me.Name = Name
        Me.Type = Type
    End Sub
End Class
