''' <summary>
''' We need to
''' 1. Remove all the other REG DLL files (Invalid ProgId)
''' 2. Setup All their resource strings into this module
''' Added for standalone product (not incremental)
''' </summary>
''' <remarks></remarks>
Public Class GlobalResourceForOtherDesignerDLLs

    ''' <summary>
    ''' The key is matched case-insensitively and no placeholder values are passed, so any %n in
    ''' the text is returned as written.
    ''' </summary>
    Public Function GetResValue(ByVal Key As String, ByVal DefaultValue As String) As String
        Dim ret As String = StringResourceTable.GetStringByResourceID(Key)
        If Not String.IsNullOrEmpty(ret) Then
            ret = ret.Replace("\r\n", ControlChars.CrLf)
        Else
            ret = DefaultValue
        End If
        Return ret
    End Function
End Class
