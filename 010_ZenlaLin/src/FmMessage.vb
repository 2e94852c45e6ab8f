''' <summary>
''' Declares the FmMessage form class; this part adds no members.
''' </summary>
Public Class FmMessage
End Class
