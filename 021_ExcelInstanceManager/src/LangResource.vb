Imports System.Reflection

''' <summary>
''' Looks up display texts through a resource object that a host may place in the AppDomain.
''' </summary>
Friend Class LangResource
    '''-----------------------------------------------------------------------
    ''' <summary>
    ''' Get translated resource string from the provided key value. The program will try to locate and 
    ''' retrieve the translated string based on regional settings. If no translated string can be found 
    ''' the provided default value will be used instead.
    ''' </summary>
    ''' <param name="key">Resource key value for the resource to be translated</param>
    ''' <param name="defaultValue">Default value to be used if translated string can not be found</param>
    ''' <returns>Translated string for the specified key value.</returns>
    ''' <remarks>Translation is based on regional settings under control panel.</remarks>
    Friend Shared Function GetResValue(ByVal key As String, ByVal defaultValue As String) As String

        Dim lObjLang As Object
        ' When no object is stored under this name, the default text is returned.
        lObjLang = AppDomain.CurrentDomain.GetData("GlobalResourceForOtherDesignerDLLs")
        If lObjLang IsNot Nothing Then
            Dim lObj As Object
            ' Late-bound call by name, so this assembly needs no reference to the host's type.
            lObj = lObjLang.GetType().InvokeMember("GetResValue", BindingFlags.InvokeMethod, Nothing, lObjLang, New Object() {key, defaultValue})
            If lObj IsNot Nothing Then
                Return lObj.ToString()
            End If
            Return ""
        Else
            Return defaultValue
        End If
    End Function
End Class
