''' <summary>
''' Contract for hosted pages: InitMenuChild prepares them, and ButtonClicked reports a tag with its
''' arguments.
''' </summary>
Public Interface iMenuChild

    Event ButtonClicked(ByVal Tag As String, ByVal Args As String)

    Sub InitMenuChild()

End Interface
