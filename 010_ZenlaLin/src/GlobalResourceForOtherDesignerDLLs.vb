''' <summary>
''' Instance wrapper that passes Key and DefaultValue through to modResource.GetResValue.
''' </summary>
Public Class GlobalResourceForOtherDesignerDLLs

    Function GetResValue(ByVal Key As String, ByVal DefaultValue As String) As String
        Return modResource.GetResValue(Key, DefaultValue)
    End Function

End Class
