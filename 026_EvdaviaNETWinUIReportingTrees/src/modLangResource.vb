Option Strict Off
Option Explicit On 
Module modLangResource
    ''' <summary>
    ''' With no provider stored in the AppDomain under this name, DefaultValue is returned;
    ''' otherwise the provider's GetResValue is called late-bound.
    ''' </summary>
    Public Function GetResValue(ByVal Key As String, ByVal DefaultValue As String) As String
        Dim globalResource
        'If this dll is loaded by Excel, then it should use Excel object model First resources are loaded.
        globalResource = System.AppDomain.CurrentDomain.GetData("GlobalResourceForOtherDesignerDLLs")
        If globalResource Is Nothing Then
            Return DefaultValue
        End If
        Return globalResource.GetResValue(Key, DefaultValue)
    End Function
End Module
