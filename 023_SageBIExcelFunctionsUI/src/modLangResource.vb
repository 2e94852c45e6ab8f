Module modLangResource
    ''' <summary>
    ''' Returns the table entry for Key, or DefaultValue when the table has none.
    ''' </summary>
    Public Function GetResValue(ByVal Key As String, ByVal DefaultValue As String) As String
        Dim value As String = StringResourceTable.GetStringByResourceID(Key)
        If value IsNot Nothing AndAlso Not value.StartsWith(StringResourceTable.MissingResource) Then
            Return value
        End If
        Return DefaultValue
    End Function
End Module
