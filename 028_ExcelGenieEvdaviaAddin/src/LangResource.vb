' Supplies localized strings for the add-in. It prefers a shared resource object stored in the
' AppDomain under a fixed name and otherwise falls back to a list loaded from a per-language file.
' GetResValue calls that shared object by late-bound reflection when it is present; if not, it
' reads the local list only after LoadResourceFile has run, and otherwise returns the caller's
' default. LoadResourceFile reads a workbook's defined names for the executable path and language
' code, then parses BIRES\<code>\Designer.dat beside that path through a CSV reader into
' Type/Key/Value rows. The list and the loaded flag are shared by all callers.
Imports System.Reflection
Imports Evdavia.NET.IO

Friend Class LangResource
    Private Shared _localResourceLoaded As Boolean = False
    Private Shared _resourceList As New List(Of ResourceItem)

    Friend Shared Function GetResValue(ByVal key As String, ByVal defaultValue As String) As String
        Dim globalResource As Object = AppDomain.CurrentDomain.GetData("GlobalResourceForOtherDesignerDLLs")
        If globalResource IsNot Nothing Then
            Dim result As Object
            result = globalResource.GetType().InvokeMember("GetResValue", BindingFlags.InvokeMethod, Nothing, globalResource, New Object() {key, defaultValue})
            ' If the shared object answers Nothing, the result is an empty string, not
            ' defaultValue.
            If result IsNot Nothing Then
                Return result.ToString()
            End If
            Return ""
        End If
        ' LoadResourceFile sets this flag even when no file was found; in that case the list is
        ' empty and GetResValueInternal falls back to the default.
        If _localResourceLoaded Then
            Return GetResValueInternal(key, defaultValue)
        End If
        Return defaultValue
    End Function

    Friend Shared ReadOnly Property LocalResourceLoaded() As Boolean
        Get
            Return _localResourceLoaded
        End Get
    End Property

    Friend Shared ReadOnly Property LocalResourceRequired() As Boolean
        Get
            Dim globalResource As Object = AppDomain.CurrentDomain.GetData("GlobalResourceForOtherDesignerDLLs")
            Return globalResource Is Nothing
        End Get
    End Property

    Friend Shared Sub LoadResourceFile(ByRef TheBook As Object)
        Dim rangeExists As Boolean = False
        Dim languageCode As String
        Dim exePath As String = GetExecutablePath(TheBook, rangeExists)
        languageCode = GetLanguageCode(TheBook)
        ' Loading is tried only when a path name could be read and a language code is present.
        ' GetLanguageCode falls back to "en" if its name is missing.
        If rangeExists AndAlso Not String.IsNullOrEmpty(languageCode) Then
            AttemptLoadResourceFile(exePath, languageCode)
            _localResourceLoaded = True
        End If
    End Sub

    Private Shared Function GetResValueInternal(ByVal Key As String, ByVal DefaultValue As String) As String
        Dim items As IEnumerable(Of ResourceItem) = _resourceList.Where(Function(p) p.Key = Key)
        ' Only the first entry with a matching key is used. Literal \r\n sequences in the stored
        ' text become real line breaks.
        If items.Count() > 0 Then
            Return items.ElementAtOrDefault(0).Value.Replace("\r\n", vbCrLf)
        End If
        Return DefaultValue
    End Function

    Private Shared Function GetExecutablePath(ByRef TheBook As Object, Optional ByRef RangeExists As Boolean = False) As String
        Dim exePath As String = ""
        RangeExists = False
        Try
            Try
                exePath = CStr(TheBook.Names.Item("ENG_BI_EXE_FULL_PATH").Value)
            Catch innerEx As Exception
            End Try
            ' An unreadable or empty full-path name falls through to the server-path name. If that
            ' name also throws, RangeExists stays False.
            If String.IsNullOrEmpty(exePath) Then
                exePath = CStr(TheBook.Names.Item("INFO_EXE_SERVER_PATH").Value)
            End If
            RangeExists = True
        Catch ex As Exception
        End Try
        Return exePath
    End Function

    Private Shared Function GetLanguageCode(ByRef TheBook As Object) As String
        Dim languageCode As String = "en"
        Try
            languageCode = CStr(TheBook.Names.Item("ENG_BI_LANG_CODE").Value)
            ' A defined name's value can come back as formula text, so quotes and equals signs are
            ' stripped: ="fr" becomes fr.
            languageCode = languageCode.Replace("""", "")
            languageCode = languageCode.Replace("=", "")
        Catch ex As Exception
        End Try
        Return languageCode
    End Function

    Private Shared Function AttemptLoadResourceFile(ByVal Path As String, ByVal LanguageCode As String) As Boolean
        Dim loaded As Boolean = False
        Dim basePath As String = ""
        Dim resourceData As Object
        Dim item As ResourceItem
        Dim row, col As Integer
        Try
            If Not String.IsNullOrEmpty(Path) Then
                ' Example: ="C:\App\Tool.exe" becomes C:\App\Tool.exe and is cut at the last
                ' backslash to C:\App. The file sought is then C:\App\BIRES\en\Designer.dat. A
                ' path with no backslash makes Substring throw, and the Catch below absorbs that.
                Path = Path.Replace("""", "")
                Path = Path.Replace("=", "")
                Path = Path.Substring(0, Path.LastIndexOf("\"))
                basePath = Path & "\"
                Path = Path & "\BIRES\" & LanguageCode & "\"
                If System.IO.Directory.Exists(Path) AndAlso System.IO.File.Exists(Path & "Designer.dat") Then
                    resourceData = GetResourceStrings(Path & "Designer.dat")
                    If IsArray(resourceData) Then
                        ' The list is replaced only after a file yields an array, so a failed read
                        ' keeps any earlier entries.
                        _resourceList.Clear()
                        For row = LBound(resourceData, 1) To UBound(resourceData, 1)
                            item = New ResourceItem
                            For col = LBound(resourceData, 2) To UBound(resourceData, 2)
                                ' Columns 0, 1 and 2 map to Type, Key and Value. Any further
                                ' columns are ignored.
                                Select Case col
                                    Case 0
                                        item.Type = CStr(resourceData(row, col))
                                    Case 1
                                        item.Key = CStr(resourceData(row, col))
                                    Case 2
                                        item.Value = CStr(resourceData(row, col))
                                End Select
                            Next
                            _resourceList.Add(item)
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Return loaded
    End Function

    Private Shared Function GetResourceStrings(ByVal File As String) As Object
        Dim result As Object = Nothing
        Try
            result = Strings(File)
        Catch ex As Exception
            ' A read failure is shown to the user and yields Nothing, which the caller treats as
            ' no data.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, GetResValue("ERROR_LOADING_RESOURCE_STRINGS_MODRESOURCE_GETRESOURCESTRINGS", "Error Loading Resource Strings"))
        End Try
        Return result
    End Function

    Private Shared Function Strings(ByVal FileName As String) As String(,)
        Dim result As String(,)
        Try
            Dim data As String(,)
            Dim csvReader As New CSV
            data = csvReader.ToArray(FileName)
            csvReader = Nothing
            result = data
        Catch ex As Exception
            Throw New Exception(String.Format("Load of resource file {0} failed. The error was {1}", FileName, ex.ToString))
        End Try
        Return result
    End Function

    Public Class ResourceItem
        Public Property [Type] As String
        Public Property Key As String
        Public Property Value As String
    End Class
End Class
