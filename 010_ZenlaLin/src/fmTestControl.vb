''' <summary>
''' Declares the fmTestControl form class; this part has no members.
''' </summary>
Public Class fmTestControl

End Class
