''' <summary>
''' Stores a sheet name and a named range, both fixed at construction; Name returns the same value
''' as NamedRange, so the two always agree.
''' </summary>
Public Class RawColumn
Private mstrSheetName As String
Private mstrNamedRange As String

Friend Sub New(ByVal sheetName As String, ByVal namedRange As String)
	mstrNamedRange = namedRange
	mstrSheetName = sheetName
End Sub

Public ReadOnly Property SheetName() As String
	Get
		Return mstrSheetName
	End Get
End Property

Public ReadOnly Property NamedRange() As String
	Get
		Return mstrNamedRange
	End Get
End Property

Public ReadOnly Property Name() As String
	Get
		Return mstrNamedRange
	End Get
End Property

End Class
