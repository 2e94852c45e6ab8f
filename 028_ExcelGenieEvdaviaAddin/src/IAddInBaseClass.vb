''' <summary>
''' Base class for add-ins that holds a keyed collection of CUserProc descriptors plus two flags.
''' AuthoriseCall compares the supplied string with the fixed value from GetVFKeyIn. On a match it
''' returns the fixed value from GetVFKeyOut and sets the allow-use flag; otherwise it returns an
''' empty string and clears the flag. Derived classes register procedures with AddUserProcs, which
''' keys each one by its Name, so a duplicate name makes Collection.Add throw. UserProc takes an
''' untyped index, either a name or a 1-based position, and turns any lookup failure into an
''' exception with a localized not-found message. SupportsWizard is always True.
''' </summary>
Public MustInherit Class IAddInBaseClass
    Private mblnAllowUse As Boolean
    Private mblnUnattended As Boolean
    Private mclnUserProcs As New Collection

    Enum eParamEditTypes
        ePPText = -1
        ePPYesyNo = -2
        ePPPositiveInteger = -3
    End Enum

    Public Function AuthoriseCall(ByVal INKEY As String) As String

        If INKEY = GetVFKeyIn() Then
            AuthoriseCall = GetVFKeyOut()
            mblnAllowUse = True
        Else
            AuthoriseCall = ""
            mblnAllowUse = False
        End If

    End Function

    Public Function GetVFKeyIn() As String

        GetVFKeyIn = Chr(3) & Chr(7) & "sd934jn-h3re" & Chr(2) & "W"

    End Function

    Public Function GetVFKeyOut() As String

        GetVFKeyOut = Chr(7) & Chr(2) & "as63$!3){{~~" & Chr(12) & Chr(8)

    End Function

    Public ReadOnly Property SupportsWizard() As Boolean

        Get
            SupportsWizard = True
        End Get

    End Property

    Public Property Unattended() As Boolean
        Get
            Unattended = mblnUnattended
        End Get
        Set(ByVal Value As Boolean)
            mblnUnattended = Value
        End Set
    End Property

    Public ReadOnly Property UserProc(ByVal Index) As CUserProc

        Get
            Try
                UserProc = mclnUserProcs.Item(Index)
            Catch ex As Exception
                Throw New Exception(String.Format(LangResource.GetResValue("EXCELGENIEEVDAVIAADDIN_IADDINBASECLASS_ADD_IN_FUNCTION_NOT_FOUND", _
                    "The Add In Function {0} was not found."), Index.ToString))
            End Try
        End Get

    End Property

    Public ReadOnly Property UserProcCount() As Integer

        Get
            UserProcCount = mclnUserProcs.Count
        End Get

    End Property

    Friend Sub AddUserProcs(ByRef UserProc As CUserProc)

        mclnUserProcs.Add(UserProc, UserProc.Name)

    End Sub

    Friend ReadOnly Property UserProcsCollection() As Collection

        Get
            UserProcsCollection = mclnUserProcs
        End Get

    End Property

End Class
