''' <summary>
''' Holds a column number, widening the Integer given at construction to Long.
''' </summary>
Friend Class Column

    Private mlngColNr As Long

    Friend Sub New(ByVal colNr As Integer)
        mlngColNr = colNr
    End Sub

    Friend ReadOnly Property ColumnNr() As Long
        Get
            Return mlngColNr
        End Get
    End Property

End Class
