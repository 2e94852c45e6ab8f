''' <summary>
''' Declares a public class named DataFields that has no members.
''' </summary>
Public Class DataFields
End Class
