''' <summary>
''' Localised text from the resource provider that the host add-in keeps in the AppDomain slot
''' "GlobalResourceForOtherDesignerDLLs"; the default text when there is none.
''' </summary>
Friend Class LangResource
    Friend Shared Function GetResValue(key As String, defaultValue As String) As String
        Dim objProvider As Object = AppDomain.CurrentDomain.GetData("GlobalResourceForOtherDesignerDLLs")
        If objProvider Is Nothing Then Return defaultValue
        Return CStr(objProvider.GetResValue(key, defaultValue))
    End Function
End Class
