Module modLangResource
    ''' <summary>
    ''' Returns the table entry for Key, or DefaultValue when the lookup yields Nothing.
    ''' </summary>
    Public Function GetResValue(ByVal Key As String, ByVal DefaultValue As String) As String
        If (StringResourceTable.GetStringByResourceID(Key)) IsNot Nothing Then
            Return StringResourceTable.GetStringByResourceID(Key)
        End If
        Return DefaultValue
    End Function
End Module
