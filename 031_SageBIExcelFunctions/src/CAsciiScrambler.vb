''' <summary>
''' This class both encrypts a string using a key and coverts it into an ASCII string.
''' </summary>
''' <remarks></remarks>
Friend Class CAsciiScrambler

    ''' <summary>
    ''' The key is shared by Scramble and UnScramble, so text only round-trips through instances
    ''' built with the same key.
    ''' </summary>
    Private mstrKey As String

    Public Sub New(ByVal Key As String)
        mstrKey = Key
    End Sub

    Public Function Scramble(ByVal Value As String) As String
        Dim ObjBlowFish As New clsBlowfish
        Dim strEncoded As String

        If String.IsNullOrEmpty(Value) Then
            strEncoded = ""
        Else
            ' Null or empty input skips encryption and returns an empty string; otherwise the
            ' Blowfish output is turned into the semicolon-separated number stream.
            strEncoded = StringToASCStreamString(ObjBlowFish.EncryptString(Value, mstrKey, False, 10))
        End If
        ObjBlowFish = Nothing
        Return strEncoded
    End Function

    Public Function UnScramble(ByVal Value As String) As String
        Dim ObjBlowFish As New clsBlowfish
        Dim strDecoded As String

        If String.IsNullOrEmpty(Value) Then
            strDecoded = ""
        Else
            ' Steps run in the reverse order of Scramble: the number stream is decoded back to the
            ' cipher text first, then decrypted with the same key.
            strDecoded = ObjBlowFish.DecryptString((ASCStreamStringToString(Value)), mstrKey, False)
        End If
        ObjBlowFish = Nothing
        Return strDecoded
    End Function

    ''' <summary>
    ''' Each character becomes its Asc code plus its zero-based position, written in decimal and
    ''' joined by semicolons; for example "AB" gives 65+0 and 66+1, so "65;67".
    ''' </summary>
    Private Function StringToASCStreamString(ByVal DataString As String) As String
        Dim strTemp As String = ""
        Dim lngLoop As Long
        Dim intCharVal As Integer

        For lngLoop = 0 To DataString.Length - 1
            intCharVal = Asc(DataString.Substring(lngLoop, 1))
            intCharVal = intCharVal + lngLoop
            strTemp &= intCharVal.ToString

            If lngLoop <> DataString.Length - 1 Then
                strTemp &= ";"
            End If
        Next
        Return strTemp
    End Function

    Private Function ASCStreamStringToString(ByVal DataString As String) As String
        Dim strTemp As String = ""
        Dim strDataArray() As String
        Dim lngLoop As Long
        Dim lngOffset As Long

        strDataArray = DataString.Split(";"c)
        lngOffset = 0

        For lngLoop = strDataArray.GetLowerBound(0) To strDataArray.GetUpperBound(0)
            ' Subtracting the running offset undoes the position shift, and the byte is mapped
            ' through code page 1252, so "65;67" gives 65 and 66, "AB"; a part that is not
            ' numeric, or that falls outside 0 to 255, throws.
            strTemp &= System.Text.Encoding.GetEncoding(1252).GetString(New Byte() {CByte(CDbl(strDataArray(lngLoop)) - lngOffset)})
            lngOffset += 1
        Next
        Return strTemp
    End Function
End Class
