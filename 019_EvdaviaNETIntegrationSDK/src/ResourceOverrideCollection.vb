''' <summary>A resource string that the licensor puts in place of the product's own (key and text).</summary>
<Serializable>
Public Class ResourceOverrider
    Public Property ResourceKey As String
    Public Property ResourceString As String
End Class

''' <summary>The labels, prompts or error messages that a licensor overrides.</summary>
<Serializable>
Public Class ResourceOverrideCollection : Inherits List(Of ResourceOverrider)
End Class
