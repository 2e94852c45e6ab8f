''' <summary>
''' Describes one add-in procedure: its name, description, instructions, a use-when note, three
''' general text slots, and an ordered set of parameter descriptors. The parameter collection is
''' created lazily by the first AddParameter call, so until a parameter is added ParameterCount
''' returns 0 and Parameter returns Nothing instead of failing. AddParameter builds a CPlugParameter
''' from its arguments and adds it to a VB Collection keyed by the parameter name. Adding a second
''' parameter with the same name makes Collection.Add throw, and that parameter is not stored.
''' Parameter looks items up by position in the Collection, which is 1-based, so valid indexes run
''' from 1 to ParameterCount and any other index throws. The text properties store whatever they are
''' given.
''' </summary>
Public Class CUserProc
    Private mstrName As String
    Private mstrDesc As String
    Private mclnParameters As Collection
    Private mstrInstructions, mstrUseWhen As String
    Private mstrOtherA, mstrOtherB, mstrOtherC As String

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

    Public ReadOnly Property Parameter(ByVal Index As Integer) As CPlugParameter

        Get
            If mclnParameters Is Nothing Then
                Parameter = Nothing
            Else
                Parameter = mclnParameters.Item(Index)
            End If
        End Get

    End Property

    Public ReadOnly Property ParameterCount() As Integer

        Get
            If mclnParameters Is Nothing Then
                ParameterCount = 0
            Else
                ParameterCount = mclnParameters.Count
            End If
        End Get

    End Property

    Public Sub AddParameter(ByVal Name As String, _
                            ByVal Description As String, _
                            ByVal DataType As Integer, _
                            ByVal LongDesc As String, _
                            ByVal DefaultValue As Object, _
                            ByVal Example As Object)

        Dim OCCurrent As CPlugParameter

        If mclnParameters Is Nothing Then mclnParameters = New Collection

        'Add a new parameter object
        OCCurrent = New CPlugParameter

        With OCCurrent
            .Name = Name
            .Description = Description
            .DataType = DataType
            .LongDescription = LongDesc
            .Default = DefaultValue
            .Example = Example
        End With

        mclnParameters.Add(OCCurrent, OCCurrent.Name)
        OCCurrent = Nothing

    End Sub

    Public Property Instructions() As String

        Get
            Instructions = mstrInstructions
        End Get
        Set(ByVal Value As String)
            mstrInstructions = Value
        End Set
    End Property

    Public Property UseWhen() As String

        Get
            UseWhen = mstrUseWhen
        End Get
        Set(ByVal Value As String)
            mstrUseWhen = Value
        End Set
    End Property

    Public Property OtherA() As String

        Get
            OtherA = mstrOtherA
        End Get
        Set(ByVal Value As String)
            mstrOtherA = Value
        End Set
    End Property

    Public Property OtherB() As String

        Get
            OtherB = mstrOtherB
        End Get
        Set(ByVal Value As String)
            mstrOtherB = Value
        End Set
    End Property

    Public Property OtherC() As String

        Get
            OtherC = mstrOtherC
        End Get
        Set(ByVal Value As String)
            mstrOtherC = Value
        End Set
    End Property

End Class
