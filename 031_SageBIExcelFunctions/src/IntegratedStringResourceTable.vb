''' <summary>
''' Starts empty until Load is called. Unlike StringResourceTable it has no English defaults,
''' and an empty id returns "".
''' </summary>
Public Class IntegratedStringResourceTable
    Private Shared _stringtable As Dictionary(Of String, String)
    Private Shared _languageCode As String

    Friend Shared ReadOnly Property LanguageCode As String
        Get
            Return _languageCode
        End Get
    End Property
    'static constructor - always 
    Shared Sub New()
        _stringtable = New Dictionary(Of String, String)
    End Sub

    Friend Shared Sub Load(ByVal languageCode As String, ByVal strings As List(Of KeyValuePair(Of String, String)))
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
        _stringtable.Add(GetKey(resourceID), value)
    End Sub


    Public Shared Function GetStringByResourceID(ByVal resourceID As String, ByVal ParamArray replacePlaceHoldersWithValues() As String) As String
        If String.IsNullOrEmpty(resourceID) Then Return ""

        Dim key As String = GetKey(resourceID)
        ' TryGetValue sets resourceString to Nothing on a miss, so this start value is lost.
        ' The Else branch below sets the message again.
        Dim resourceString As String = "MISSING RESOURCE: " & key
        If _stringtable.TryGetValue(key, resourceString) Then
            ' An empty stored value is returned as empty, not reported as missing.
            If Not String.IsNullOrEmpty(resourceString) Then
                resourceString = resourceString.Replace("\n", ControlChars.Lf)
                resourceString = resourceString.Replace("\r", ControlChars.Cr)
                'Replace placeholders with real values... %1->value1, %2->value2
                If Not replacePlaceHoldersWithValues Is Nothing Then
                    For placeHolder As Integer = replacePlaceHoldersWithValues.Length - 1 To 0 Step -1
                        resourceString = resourceString.Replace("%" & (placeHolder + 1), replacePlaceHoldersWithValues(placeHolder))
                    Next
                End If
            End If
        Else
            resourceString = "MISSING RESOURCE: " & key
        End If
        Return resourceString
    End Function

    Friend Shared Function ReplaceTemplateStringResourceID(ByVal template As String) As String
        Dim replaced As String = template
        For Each key As String In _stringtable.Keys
            replaced = replaced.Replace("@@STRINGRESOURCE:" & key & "@@", _stringtable(key))
        Next
        Return replaced
    End Function
End Class
