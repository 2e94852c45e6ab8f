''' <summary>
''' Wraps one workbook object and reads its workbook-level names to answer three questions: whether
''' it carries either of two marker names, where its metadata lives, and which folder holds its
''' executable. Each lookup checks a preferred name first and falls back to a second one. Values are
''' read through ExcelUtilities and late-bound Names.Item calls on the stored workbook. Nothing is
''' cached, so every property read queries the workbook again.
''' </summary>
Friend Class BIWorkbookInfo

    ''' <summary>
    ''' Typed as Object, so every member call made on it, such as Names.Item, is late-bound.
    ''' </summary>
    Private mobjWB As Object

    Private Const SOLUTION_ID_NAMEDRANGE As String = "SV_SOLUTION_ID"           'PreBICoreRaltaza
    Private Const BI_REPOS_PATH_NAMED_RANGE As String = "ENG_BI_REPOS_PATH"     'PostBICoreRaltaza

    Private Const BI_COREEXE_PATH_NAMED_RANGE_1 As String = "ENG_BI_EXE_FULL_PATH"  'PostBICoreRaltaza
    Private Const BI_COREEXE_PATH_NAMED_RANGE_2 As String = "INFO_EXE_SERVER_PATH"  'PreBICoreRaltaza

    Sub New(ByVal workbook As Object)
        mobjWB = workbook
    End Sub

    Friend ReadOnly Property MetaDataPath As String
        Get
            Return GetMetaDataPath(Me.mobjWB)
        End Get
    End Property

    Friend ReadOnly Property SDKIntegrationPath As String
        Get
            Return GetBICoreExecutablePath()
        End Get
    End Property

    ''' <summary>
    ''' The repository name wins over the solution ID. If neither exists, or IsPreBICoreRaltaza
    ''' rejects a solution-ID workbook, the result is empty.
    ''' </summary>
    Private Function GetMetaDataPath(ByVal workbook As Object) As String

        Dim path As String = ""

        If ExcelUtilities.DoesNameExistInWorkbook(BIWorkbookInfo.BI_REPOS_PATH_NAMED_RANGE, workbook) Then
            path = ExcelUtilities.NamedRangeToString(workbook.Names.Item(BIWorkbookInfo.BI_REPOS_PATH_NAMED_RANGE).Value)
        ElseIf ExcelUtilities.DoesNameExistInWorkbook(BIWorkbookInfo.SOLUTION_ID_NAMEDRANGE, workbook) AndAlso IsPreBICoreRaltaza(workbook) Then
            path = WrapPath(GetRaltazaSharedDataLocation(True) & "BXDATA")
        End If

        ' Whichever branch produced the value, a non-empty result passes through WrapPath here,
        ' while an empty result is returned unchanged.
        If path.Length > 0 Then path = WrapPath(path)

        Return path

    End Function

    Public Function IsBIWorkbook() As Boolean
        ' True when at least one of the repository-path or solution-ID names exists; the
        ' executable-path names play no part in this test.
        If Not ExcelUtilities.DoesNameExistInWorkbook(BIWorkbookInfo.BI_REPOS_PATH_NAMED_RANGE, Me.mobjWB) AndAlso Not ExcelUtilities.DoesNameExistInWorkbook(BIWorkbookInfo.SOLUTION_ID_NAMEDRANGE, Me.mobjWB) Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function GetBICoreExecutablePath() As String

        Dim path As String = ""

        ' The first name wins, and the second is read only when the first is absent.
        If ExcelUtilities.DoesNameExistInWorkbook(BIWorkbookInfo.BI_COREEXE_PATH_NAMED_RANGE_1, Me.mobjWB) Then
            path = ExcelUtilities.NamedRangeToString(Me.mobjWB.Names.Item(BIWorkbookInfo.BI_COREEXE_PATH_NAMED_RANGE_1).Value)
        ElseIf ExcelUtilities.DoesNameExistInWorkbook(BIWorkbookInfo.BI_COREEXE_PATH_NAMED_RANGE_2, Me.mobjWB) Then
            path = ExcelUtilities.NamedRangeToString(Me.mobjWB.Names.Item(BIWorkbookInfo.BI_COREEXE_PATH_NAMED_RANGE_2).Value)
        End If

        ' Keeps only the folder by cutting at the last backslash: "a\b\c.exe" becomes "a\b". A
        ' value with no backslash is returned whole.
        If Not String.IsNullOrEmpty(path) AndAlso path.Contains("\") Then
            path = path.Substring(0, path.LastIndexOf("\"))
        End If

        Return path

    End Function

End Class
