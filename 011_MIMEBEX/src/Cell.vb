''' <summary>
''' Represents one cell by row and column number and caches its value. Reading Value raises ValueGet
''' so a listener can load the current value through SetReadValue before the cache is returned.
''' Writing stores the value first, then raises ValueSet with it. With no listener, Value only reads
''' and writes the cache.
''' </summary>
Public Class Cell

    Private mlngRowNr As Int64
    Private mlngColNr As Int64
    Private mobjVal As Object

    Friend Event ValueSet(ByVal rowNr As Int64, ByVal colNr As Int64, ByVal value As Object)
    Friend Event ValueGet(ByVal rowNr As Int64, ByVal colNr As Int64)

    Public ReadOnly Property RowNumber() As Int64
        Get
            Return mlngRowNr
        End Get
    End Property
    Public ReadOnly Property ColumnNumber() As Int64
        Get
            Return mlngColNr
        End Get
    End Property

    Friend Sub New(ByVal rowNr As Int64, ByVal colNr As Int64)
        mlngRowNr = rowNr
        mlngColNr = colNr
    End Sub

    Friend Sub SetReadValue(ByVal val As Object)
        mobjVal = val
    End Sub

    Public Property Value() As Object
        Get
            RaiseEvent ValueGet(mlngRowNr, mlngColNr)
            Return mobjVal
        End Get
        Set(ByVal value As Object)
            mobjVal = value
            RaiseEvent ValueSet(mlngRowNr, mlngColNr, mobjVal)
        End Set
    End Property


End Class
