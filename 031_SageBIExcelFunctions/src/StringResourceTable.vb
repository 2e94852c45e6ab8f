Imports System.Text.RegularExpressions

''' <summary>
''' Process-wide table shared by every caller. Keys are stored upper-cased, so lookups ignore
''' case.
''' </summary>
Friend Class StringResourceTable
    ''' <summary>The start of the answer for a key that the table lacks (or holds empty).</summary>
    Friend Const MissingResource As String = "MISSING RESOURCE: "
    Private Shared _stringtable As Dictionary(Of String, String)
    Private Shared _languageCode As String

    Public Shared ReadOnly Property LanguageCode As String
        Get
            Return _languageCode
        End Get
    End Property
    'static constructor - always 
    Shared Sub New()
        _stringtable = New Dictionary(Of String, String)
        'Use english strings by default
        Dim defaultstrings As Dictionary(Of String, String) = DefaultEnglishStrings.GetStrings()
        For Each key As String In defaultstrings.Keys
            Add(key, defaultstrings(key))
        Next
    End Sub

    Friend Shared Sub Load(ByVal languageCode As String, ByVal strings As List(Of KeyValuePair(Of String, String)))
        ' Clearing drops the English defaults, so any key missing from the loaded list is then
        ' reported as a missing resource.
        _stringtable.Clear()
        _languageCode = languageCode
        For Each resource As KeyValuePair(Of String, String) In strings
            Add(resource.Key, resource.Value)
        Next
    End Sub

    Private Shared Function GetKey(ByVal resourceID As String) As String
        Return resourceID.ToUpper
    End Function

    Private Shared Sub Add(ByVal resourceID As String, ByVal value As String)
        If String.IsNullOrEmpty(resourceID) Then Return
        ' A repeated key, including keys that differ only in case, keeps the last value given.
        _stringtable(GetKey(resourceID)) = value
    End Sub


    Friend Shared Function GetStringByResourceID(ByVal resourceID As String, ByVal ParamArray replacePlaceHoldersWithValues() As String) As String
        If String.IsNullOrEmpty(resourceID) Then Return "BLANK_RESOURCE_ID"

        Dim key As String = GetKey(resourceID)
        Dim resourceString As String = ""
        If _stringtable.TryGetValue(key, resourceString) Then
            If Not String.IsNullOrEmpty(resourceString) Then
                ' Stored text holds backslash-n and backslash-r as two literal characters.
                ' They become real line breaks here, before any values are inserted.
                resourceString = resourceString.Replace("\n", ControlChars.Lf)
                resourceString = resourceString.Replace("\r", ControlChars.Cr)
                'Replace placeholders with real values... %1->value1, %2->value2
                If Not replacePlaceHoldersWithValues Is Nothing Then
                    ' Values fill %1, %2... in order, e.g. "%1 of %2" with ("3","5") gives
                    ' "3 of 5". All placeholders are filled in one pass, so "%10" is read whole
                    ' and inserted values are not scanned again.
                    resourceString = Regex.Replace(resourceString, "%(\d+)",
                        Function(m As Match)
                            Dim index As Integer
                            If Integer.TryParse(m.Groups(1).Value, index) AndAlso index >= 1 AndAlso index <= replacePlaceHoldersWithValues.Length Then
                                Return replacePlaceHoldersWithValues(index - 1)
                            End If
                            Return m.Value
                        End Function)
                End If
            End If
        End If
        ' An empty stored value is reported the same way as an absent key.
        If String.IsNullOrEmpty(resourceString) Then
            resourceString = MissingResource & key
        End If
        Return resourceString
    End Function
End Class
