''' <summary>
''' Holds the descriptive data for one parameter of an add-in procedure: a name, short and long
''' descriptions, an integer data type, and untyped default and example values. Each property reads
''' or writes its own backing field with no checks, so any value, including Nothing, is stored as
''' given. CUserProc.AddParameter creates and fills these objects and keys them in its collection by
''' Name.
''' </summary>
Public Class CPlugParameter
    Private mstrName As String
    Private mstrDesc As String
    Private mstrLongDesc As String
    Private mlngDataType As Integer
    Private mstrDefault As Object
    Private mstrExample As Object

    Public Property Name() As String

        Get
            Name = mstrName
        End Get
        Set(ByVal Value As String)
            mstrName = Value
        End Set
    End Property

    Public Property Description() As String

        Get
            Description = mstrDesc
        End Get
        Set(ByVal Value As String)
            mstrDesc = Value
        End Set
    End Property

    Public Property LongDescription() As String

        Get
            LongDescription = mstrLongDesc
        End Get
        Set(ByVal Value As String)
            mstrLongDesc = Value
        End Set
    End Property

    Public Property [Default]() As Object

        Get
            [Default] = mstrDefault
        End Get
        Set(ByVal Value As Object)
            mstrDefault = Value
        End Set
    End Property

    Public Property Example() As Object

        Get
            Example = mstrExample
        End Get
        Set(ByVal Value As Object)
            mstrExample = Value
        End Set
    End Property

    Public Property DataType() As Integer

        Get
            DataType = mlngDataType
        End Get
        Set(ByVal Value As Integer)
            mlngDataType = Value
        End Set
    End Property
End Class
