' Recognises workbooks that belong to one of three solutions by reading a solution ID from a
' workbook name, and finds the shared-data folder path in the machine registry. Both functions are
' independent and keep no state.
Imports Sage.BI.DiagnosticLogger
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Sage.BI.CurrencyManagement

Friend Module modPreBICoreRaltaza
#Region "Constants and Public Variable Declarations"
    Private Const SOLUTION_ID_NAMEDRANGE As String = "SV_SOLUTION_ID"
    ''' <summary>
    ''' The solution IDs are compared as text against the named range's value.
    ''' </summary>
    Public Const SAGE_RALTAZA_BI_SOLUTION_55_ID As Long = 31
    Public Const SAGE_RALTAZA_BI_SOLUTION_56_ID As Long = 32
    Public Const SAGE_RALTAZA_BI_SOLUTION_60_ID As Long = 36


#End Region

#Region "Interop with XL Methods"

#End Region


    Friend Function IsPreBICoreRaltaza(workbook As Object) As Boolean
        Dim returnValue As Boolean = False
        If ExcelUtilities.DoesNameExistInWorkbook(SOLUTION_ID_NAMEDRANGE, workbook) Then
            Dim SOLUTION_ID As String = ExcelUtilities.NamedRangeToString(workbook.Names.Item(SOLUTION_ID_NAMEDRANGE).Value)
            ' The match is an exact string compare; for example, "32" matches, while "32.0" or "
            ' 32" do not.
            If Not String.IsNullOrEmpty(SOLUTION_ID) AndAlso (SOLUTION_ID = CStr(SAGE_RALTAZA_BI_SOLUTION_55_ID) OrElse SOLUTION_ID = CStr(SAGE_RALTAZA_BI_SOLUTION_56_ID) OrElse SOLUTION_ID = CStr(SAGE_RALTAZA_BI_SOLUTION_60_ID)) Then
                returnValue = True
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Reads SharedData from HKLM and trims it; when ThrowErrorIfNotFound is set, an empty value or
    ''' a missing folder throws a resourced error, and otherwise the path is returned as found,
    ''' possibly empty.
    ''' </summary>
    Friend Function GetRaltazaSharedDataLocation(ThrowErrorIfNotFound As Boolean) As String
        Dim returnValue As String = ""
        Try
            With My.Computer.Registry.LocalMachine
                '64-Bit compiled applications do XYZ stuff in Wow6432Node
                Using HKLM_SharedData As Microsoft.Win32.RegistryKey = .OpenSubKey("SOFTWARE\RALTAZA International, Inc.\RALTAZA\Configuration")
                    If (HKLM_SharedData IsNot Nothing) Then
                        returnValue = HKLM_SharedData.GetValue("SharedData")
                    End If
                End Using
            End With
            With My.Computer.Registry
                ' This read decides the value used below; it returns "" when the value is absent
                ' and Nothing when the key is absent, and VB's string comparison treats Nothing as
                ' empty.
                returnValue = .GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\RALTAZA International, Inc.\RALTAZA\Configuration", "SharedData", "")
            End With
        Catch ex As Exception
            Throw New Exception(StringResourceTable.GetStringByResourceID("UNEXPECTED_ERROR_CHECKING_FOR_RALTAZA_SHARED_FOLDER", ex.Message))
        End Try
        If returnValue <> "" Then
            ' A string greater than "" is non-empty after trimming, so whitespace-only values are
            ' not wrapped.
            If Trim(returnValue) > "" Then
                returnValue = IOUtilities.WrapPath(returnValue)
            End If
            'check that the folder exists
            If Not IO.Directory.Exists(returnValue) Then
                If ThrowErrorIfNotFound Then
                    Throw New Exception(StringResourceTable.GetStringByResourceID("RALTAZA_SHARED_DATA_FOLDER_NOT_EXISTS", returnValue))
                End If
            End If
        Else
            If ThrowErrorIfNotFound Then
                Throw New Exception(StringResourceTable.GetStringByResourceID("RALTAZA_SHARED_DATA_REG_NOT_EXISTS"))
            End If
        End If
        returnValue = Trim(returnValue)
        If returnValue > "" Then
            returnValue = IOUtilities.WrapPath(returnValue)
        End If
        Return returnValue
    End Function

End Module
