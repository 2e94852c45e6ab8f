''' <summary>
''' Declares a public class named DataField that has no members.
''' </summary>
Public Class DataField
End Class
