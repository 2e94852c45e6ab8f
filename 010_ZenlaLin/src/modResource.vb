''' <summary>
''' Holds localized UI strings in two in-memory lists and answers lookups by key, falling back to
''' the caller's default text. The main list is filled from Designer.dat and Skin.dat in a
''' BIRES\&lt;language&gt;\ folder beside a workbook path; the local list comes from
''' LocalDesigner.dat under the application base directory. Each .dat file is read as CSV into a 2-D
''' array, and each row becomes a ResourceItem. Until a load succeeds, every lookup returns its
''' default text. The language code comes either from the workbook name ENG_BI_LANG_CODE or from
''' Excel's UI language.
''' </summary>
Module modResource

    ''' <summary>
    ''' Filled by AttemptLoadResourceFile and read by GetResValue; Designer.dat rows come before
    ''' Skin.dat rows.
    ''' </summary>
    Private _resourceList As New List(Of ResourceItem)
    ''' <summary>
    ''' Filled by AttemptLoadLocalResourceFile and read by GetResValueLocal.
    ''' </summary>
    Private _resourceListLocal As New List(Of ResourceItem)

    Public Function GetResValue(ByVal Key As String, ByVal DefaultValue As String) As String

        ' When keys repeat, the first entry in the list wins, so a Designer.dat value takes
        ' precedence over a Skin.dat value for the same key.
        Dim value = (From c As ResourceItem In _resourceList
                      Where c.Key = Key).ToArray

        If value.Count > 0 Then
            ' The files store line breaks as the literal four characters \r\n, which are turned
            ' into real newlines here.
            Return value(0).Value.Replace("\r\n", vbNewLine)
        End If

        Return DefaultValue

    End Function

    Public Function GetResValueLocal(ByVal Key As String, ByVal DefaultValue As String) As String

        Dim value = (From c As ResourceItem In _resourceListLocal
                      Where c.Key = Key).ToArray

        If value.Count > 0 Then
            Return value(0).Value.Replace("\r\n", vbNewLine)
        End If

        Return DefaultValue

    End Function

    ''' <summary>
    ''' On failure, shows a message box and returns Nothing; callers test the result with IsArray
    ''' before using it.
    ''' </summary>
    Public Function GetResourceStrings(ByVal File As String) As Object

        Dim resourceData As Object = Nothing
        Try
            resourceData = Strings(File)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, GetResValue("ERROR_LOADING_RESOURCE_STRINGS_MODRESOURCE_GETRESOURCESTRINGS", "Error Loading Resource Strings"))
        End Try
        Return resourceData

    End Function

    Public Function GetLanguageCode() As String

        Dim LanguageCode As String = "en"

        Try
            ' The name's value is formula text such as ="fr", so quotes and equals signs are
            ' stripped; if any step throws, the result stays "en".
            LanguageCode = Globals.ThisAddIn.Application.ActiveWorkbook.Names.Item("ENG_BI_LANG_CODE").Value
            LanguageCode = LanguageCode.Replace("""", "")
            LanguageCode = LanguageCode.Replace("=", "")
        Catch ex As Exception

        End Try

        Return LanguageCode

    End Function
    ''' <summary>
    ''' Gets ISO 639-1 Two-letter code for the Language of the current Excel Instance
    ''' This is live code so
    ''' en-Us goes to en
    ''' fr-Be goes to fr
    '''
    ''' Note, doesn't like things like "no" Norwegian, -so labeled resource values are only avail for ISO 639-1 codes, not 639-3
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLanguageCodeFromExcel() As String
        Dim excel As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
        'English-US = 1033, Swedish = 1053, based on the Windows LCID table
        Dim langId = excel.LanguageSettings(Microsoft.Office.Core.MsoAppLanguageID.msoLanguageIDUI)
        Dim myCulture As New System.Globalization.CultureInfo(langId)
        Dim weHave As String = myCulture.Name
        Dim nativeLang As String = myCulture.NativeName
        Dim lang As String = weHave.Substring(weHave.IndexOf("-"), weHave.Length - (weHave.IndexOf("-") + 1))
        ' Removes everything from the first hyphen onward, e.g. "fr-BE" becomes "fr".
        Dim langCode As String = weHave.Replace(weHave.Substring(weHave.IndexOf("-"), weHave.Length - weHave.IndexOf("-")), "")
        Return langCode
    End Function


    ''' <summary>
    ''' Returns the CSV rows as a 2-D array; any read error is rethrown with the file name included
    ''' in the message.
    ''' </summary>
    Public Function Strings(ByVal FileName As String) As String(,)

        Try
            Dim csv As New Global.Evdavia.NET.IO.CSV()
            Dim arr = csv.ToArray(FileName)
            csv = Nothing
            Return arr
        Catch ex As Exception
            Throw New Exception(String.Format("Load of resource file {0} failed. The error was {1}", FileName, ex.ToString))
        End Try

    End Function

    ''' <summary>
    ''' Path is a workbook path that may arrive as formula text; its file name is dropped and
    ''' BIRES\&lt;LanguageCode&gt;\ is added. Returns True when either Designer.dat or Skin.dat was
    ''' parsed, and False when an exception occurs before either of them is.
    ''' </summary>
    Public Function AttemptLoadResourceFile(ByVal Path As String, ByVal LanguageCode As String) As Boolean

        Dim bSuccess As Boolean = False
        Dim ExcelWBPath As String = ""

        Try
            Dim plugInData As New GlobalResourceForOtherDesignerDLLs
            ' A fresh GlobalResourceForOtherDesignerDLLs object is registered in the AppDomain
            ' under this key on every call, before any path checks, so other assemblies in the
            ' same domain can retrieve it.
            System.AppDomain.CurrentDomain.SetData("GlobalResourceForOtherDesignerDLLs", plugInData)

            If String.IsNullOrEmpty(Path) = False Then

                Path = Path.Replace("""", "")
                Path = Path.Replace("=", "")
                ' "C:\Reports\Book.xlsx" becomes "C:\Reports", giving "C:\Reports\BIRES\fr\" for
                ' language "fr".
                Path = Path.Substring(0, Path.LastIndexOf("\"))
                ExcelWBPath = Path & "\"
                Path = Path & "\BIRES\" & LanguageCode & "\"
                Dim x As Object

                If IO.Directory.Exists(Path) Then

                    If IO.File.Exists(Path & "Designer.dat") Then
                        x = GetResourceStrings(Path & "Designer.dat")
                        If IsArray(x) Then
                            Dim i As Integer
                            Dim j As Integer
                            ' The old strings are cleared only once the new file has parsed as an
                            ' array, so a failed read keeps the previous list.
                            _resourceList.Clear()

                            For i = LBound(x, 1) To UBound(x, 1)
                                Dim u As New ResourceItem
                                For j = LBound(x, 2) To UBound(x, 2)
                                    ' Columns 0, 1 and 2 map to Type, Key and Value; any further
                                    ' columns are ignored.
                                    Select Case j
                                        Case 0
                                            u.Type = CStr(x(i, j))
                                        Case 1
                                            u.Key = CStr(x(i, j))
                                        Case 2
                                            u.Value = CStr(x(i, j))
                                    End Select
                                Next
                                _resourceList.Add(u)

                            Next
                            bSuccess = True
                        End If
                    End If

                    If IO.File.Exists(Path & "Skin.dat") Then
                        Dim s As Object
                        s = GetResourceStrings(Path & "Skin.dat")

                        If IsArray(s) Then
                            Dim i As Integer
                            Dim j As Integer
                            ' The list is cleared only if Designer.dat was not loaded, so skin
                            ' strings are appended after the designer strings.
                            If Not bSuccess Then _resourceList.Clear()
                            For i = LBound(s, 1) To UBound(s, 1)
                                Dim u As New ResourceItem
                                For j = LBound(s, 2) To UBound(s, 2)
                                    Select Case j
                                        Case 0
                                            u.Type = CStr(s(i, j))
                                        Case 1
                                            u.Key = CStr(s(i, j))
                                        Case 2
                                            u.Value = CStr(s(i, j))
                                    End Select
                                Next
                                _resourceList.Add(u)

                            Next
                            bSuccess = True
                        End If
                    End If

                End If
            End If

        Catch ex As Exception

        End Try

        Return bSuccess
    End Function

    Public Function AttemptLoadLocalResourceFile(ByVal LanguageCode As String) As Boolean

        Dim bSuccess As Boolean = False
        Dim ExcelWBPath As String = ""

        Try

            Dim DLLPath As String
            ' The base directory of the add-in's AppDomain is used instead of the workbook folder,
            ' so these strings do not depend on which workbook is open.
            DLLPath = System.AppDomain.CurrentDomain.BaseDirectory()
            ExcelWBPath = DLLPath

            DLLPath = DLLPath & "BIRES\" & LanguageCode & "\"
            Dim x As Object


            If IO.Directory.Exists(DLLPath) And IO.File.Exists(DLLPath & "LocalDesigner.dat") Then
                x = GetResourceStrings(DLLPath & "LocalDesigner.dat")
                If IsArray(x) Then
                    Dim i As Integer
                    Dim j As Integer
                    ' As with the main list, existing entries are replaced only after the file has
                    ' parsed into an array.
                    _resourceListLocal.Clear()

                    For i = LBound(x, 1) To UBound(x, 1)
                        Dim u As New ResourceItem
                        For j = LBound(x, 2) To UBound(x, 2)
                            Select Case j
                                Case 0
                                    u.Type = CStr(x(i, j))
                                Case 1
                                    u.Key = CStr(x(i, j))
                                Case 2
                                    u.Value = CStr(x(i, j))
                            End Select
                        Next
                        _resourceListLocal.Add(u)

                    Next
                    bSuccess = True
                End If
            End If

        Catch ex As Exception

        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' One CSV row: a type tag, the lookup key and the display text.
    ''' </summary>
    Public Class ResourceItem
        Public Property Type As String
        Public Property Key As String
        Public Property Value As String
    End Class

End Module
