''' <summary>
''' Holds a name, a string value and a public flag that are set once in the constructor and exposed
''' only through read-only properties. The class is Friend, so only code in its own assembly can use
''' it.
''' </summary>
Friend Class BridgeSessionVariable

	Private mstrName As String
	Private mstrValue As String
	Private mblnIsPublic As Boolean

	Public Sub New(ByVal name As String, ByVal value As String, ByVal isPublic As Boolean)

		mstrName = name
		mstrValue = value
		mblnIsPublic = isPublic

	End Sub

	Public ReadOnly Property Name As String
		Get

			Name = mstrName

		End Get
	End Property

	Public ReadOnly Property Value As String
		Get

			Value = mstrValue

		End Get
	End Property

    Public ReadOnly Property IsPublic() As Boolean
        Get

            IsPublic = mblnIsPublic

        End Get
    End Property

End Class
