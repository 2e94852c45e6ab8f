''' <summary>
''' Each detail property that is set is written back into the simple StyleInfo, so that the two
''' stay in step (a StyleInfo is made when there was none).
''' </summary>
Partial Public Class StyleInfoDetail
    ''' <summary>
    ''' Every handler below reads and writes through Simple, so all of them change the one StyleInfo
    ''' held in mobjStyleInfo.
    ''' </summary>
    Private ReadOnly Property Simple As StyleInfo
        Get
            If mobjStyleInfo Is Nothing Then mobjStyleInfo = New StyleInfo
            Return mobjStyleInfo
        End Get
    End Property

    ''' <summary>
    ''' Replaces the value of the entry whose key matches (ignoring case and spaces), or adds the
    ''' entry at the end.
    ''' </summary>
    Private Shared Function SetEntry(description As String, key As String, value As String) As String
        ' Split keeps empty pieces and String.Join puts them back, so a trailing ";" is still
        ' there after a replacement.
        Dim entries As List(Of String) = If(description, "").Split(";"c).ToList
        For i As Integer = 0 To entries.Count - 1
            Dim intColon As Integer = entries(i).IndexOf(":"c)
            ' Only entries with a key before the colon are checked, and only the first match is
            ' replaced, so a later entry with the same key is left as it is.
            If intColon > 0 AndAlso entries(i).Substring(0, intColon).Trim.ToUpper = key.ToUpper Then
                ' The stored key keeps its own spelling, so " size:10" with Size 12 becomes "
                ' size:12".
                entries(i) = entries(i).Substring(0, intColon + 1) & value
                Return String.Join(";", entries)
            End If
        Next
        ' With no description there is no leading separator: only "key:value" is returned.
        If String.IsNullOrEmpty(description) Then Return key & ":" & value
        ' Adding Size 10 to "Name:Arial" or to "Name:Arial;" gives "Name:Arial;Size:10" either
        ' way.
        Return description & If(description.EndsWith(";"), "", ";") & key & ":" & value
    End Function

    Private Sub StyleInfoDetail_FontFamilySet(fontFamily As String) Handles Me.FontFamilySet
        Simple.Font = SetEntry(Simple.Font, "Name", fontFamily)
    End Sub

    Private Sub StyleInfoDetail_FontSizeSet(fontSize As String) Handles Me.FontSizeSet
        Simple.Font = SetEntry(Simple.Font, "Size", fontSize)
    End Sub

    Private Sub StyleInfoDetail_FontStyleSet(fontStyle As System.Drawing.FontStyle) Handles Me.FontStyleSet
        ' Combined flags give text such as "Bold, Italic"; the comma is not ";", so it stays one
        ' entry.
        Simple.Font = SetEntry(Simple.Font, "FontStyle", fontStyle.ToString)
    End Sub

    Private Sub StyleInfoDetail_BackColorSet(backColor As System.Drawing.Color) Handles Me.BackColorSet
        ' Alpha is dropped; R 255, G 0, B 16 gives "#FF0010", and an empty colour clears the value
        ' to "".
        Simple.BackColor = If(backColor.IsEmpty, "", String.Format("#{0:X2}{1:X2}{2:X2}", backColor.R, backColor.G, backColor.B))
    End Sub

    Private Sub StyleInfoDetail_HorizontalAlignmentSet(hAlign As HAlign?) Handles Me.HorizontalAlignmentSet
        Simple.HAlign = If(hAlign.HasValue, hAlign.Value.ToString, "")
    End Sub

    Private Sub StyleInfoDetail_VerticalAlignmentSet(vAlign As VAlign?) Handles Me.VerticalAlignmentSet
        Simple.VAlign = If(vAlign.HasValue, vAlign.Value.ToString, "")
    End Sub

    Private Sub StyleInfoDetail_LeftBorderSet(leftBorder As Border) Handles Me.LeftBorderSet
        ' The border name is upper-cased to match stored entries such as "LEFTWEIGHT:THICK".
        Simple.Border = SetEntry(Simple.Border, "LEFTWEIGHT", leftBorder.ToString.ToUpper)
    End Sub

    Private Sub StyleInfoDetail_RightBorderSet(rightBorder As Border) Handles Me.RightBorderSet
        Simple.Border = SetEntry(Simple.Border, "RIGHTWEIGHT", rightBorder.ToString.ToUpper)
    End Sub

    Private Sub StyleInfoDetail_TopBorderSet(topBorder As Border) Handles Me.TopBorderSet
        Simple.Border = SetEntry(Simple.Border, "TOPWEIGHT", topBorder.ToString.ToUpper)
    End Sub

    Private Sub StyleInfoDetail_BottomBorderSet(bottomBorder As Border) Handles Me.BottomBorderSet
        Simple.Border = SetEntry(Simple.Border, "BOTTOMWEIGHT", bottomBorder.ToString.ToUpper)
    End Sub

    Private Sub StyleInfoDetail_WidthSet(width As String) Handles Me.WidthSet
        Simple.Width = width
    End Sub

    Private Sub StyleInfoDetail_TextFormatSet(format As String) Handles Me.TextFormatSet
        Simple.Format = format
    End Sub
End Class
