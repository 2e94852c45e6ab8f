''' <summary>
''' Declares the fmPopup form class; this part has no members.
''' </summary>
Public Class fmPopup
End Class
