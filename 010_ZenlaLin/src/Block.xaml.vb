''' <summary>
''' Empty class body; Block adds no code of its own here.
''' </summary>
Public Class Block

End Class
