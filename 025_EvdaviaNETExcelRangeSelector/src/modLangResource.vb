' Looks up message text through an object that another component stores in the application domain,
' and falls back to the caller's default.
Imports System
Imports System.Reflection

Module modLangResource
    Public Const MSGBOX_SELECTWARNING_MSG As String = "MSGBOX_SELECTWARNING_MSG"
    Public Const MSGBOX_SELECTWARNING_TITLE As String = "MSGBOX_SELECTWARNING_TITLE"

    Public Const MSGBOX_BOOKNOTSET_MSG As String = "MSGBOX_BOOKNOTSET_MSG"

    Public Function GetResValue(ByVal Key As String, ByVal DefaultValue As String) As String

        Dim obj = AppDomain.CurrentDomain.GetData("GlobalResourceForOtherDesignerDLLs")

        If Not obj Is Nothing Then

            ' The call is late-bound, so the stored object needs a matching GetResValue method or
            ' the call throws at run time.
            Return obj.GetResValue(Key, DefaultValue)
        Else
            ' Used when nothing is stored under that key.
            Return DefaultValue
        End If

    End Function

End Module
