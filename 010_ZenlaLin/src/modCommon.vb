Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Helpers the add-in's forms and WPF screens share: messages, help, themes, names and paths.
''' </summary>
Public Module modCommon

    ''' <summary>Set by the ribbon (Evo and partner skins colour the screens differently).</summary>
    Public IsEvoMode As Boolean
    Public IsPartnerMode As Boolean

    Public Sub AppErrorHandler(ByVal Message As String, Optional ByVal Title As String = "")
        MessageBox.Show(Message, Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Public Sub AppErrorHandler2(ByVal ex As Exception, Optional ByVal Title As String = "")
        AppErrorHandler(ex.Message, Title)
    End Sub

    Public Sub AppInfoMessage(ByVal Message As String, Optional ByVal Title As String = "")
        MessageBox.Show(Message, Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>Opens the help file the theme's folder holds, else the help page of the bridge.</summary>
    Public Sub ShowHelpFile()
        ShowHelp(Globals.ThisAddIn.HelpFilePath)
    End Sub

    ''' <summary>Opens the help file beside the add-in (the Metro screens' help).</summary>
    Public Sub ShowHelpMetro()
        ShowHelp(Globals.ThisAddIn.HelpFilePathMetro)
    End Sub

    Private Sub ShowHelp(ByVal HelpFile As String)
        Try
            If Not String.IsNullOrEmpty(HelpFile) AndAlso File.Exists(HelpFile) Then
                Process.Start(HelpFile)
            ElseIf Not String.IsNullOrEmpty(Globals.ThisAddIn.HelpPageUrl) Then
                Process.Start(Globals.ThisAddIn.HelpPageUrl)
            Else
                AppErrorHandler(GetResValue("NO_HELP_FILE_FOUND_MODCOMMON_SHOWHELPFILE", "No Help File Found"), GetResValue("HELP_FILE_ERROR_MODCOMMON_SHOWHELPFILE", "Help File Error"))
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message, GetResValue("HELP_CLICK_ERROR_MODCOMMON_SHOWHELPFILE", "Help Click Error"))
        End Try
    End Sub

    ''' <summary>
    ''' The Excel that holds the named workbook: the add-in's own host (a workbook name that is not
    ''' open in it, or none, still gives the host).
    ''' </summary>
    Public Function GetExcelApplication(ByVal WorkbookName As String) As Object
        Return Globals.ThisAddIn.Application
    End Function

    ''' <summary>Reads "12.5" as 12.5 whatever the user's decimal symbol; anything unreadable is 0.</summary>
    Public Function GetDoubleFromStringWithPointAsDecimalSymbol(ByVal Value As Object) As Double
        Dim dbl As Double
        If Value Is Nothing Then Return 0
        Double.TryParse(Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dbl)
        Return dbl
    End Function

    Public Function IsEvo() As Boolean
        Return IsEvoMode
    End Function

    Public Function IsPartner() As Boolean
        Return IsPartnerMode
    End Function

    ''' <summary>
    ''' Recolours a screen for the Evo skin: the blues of its own brushes become the Evo browns and
    ''' oranges (as the tile converters do).
    ''' </summary>
    Public Sub MakeEvo(ByVal Element As System.Windows.FrameworkElement)
        For Each key As Object In Element.Resources.Keys.Cast(Of Object).ToList
            Dim brush = TryCast(Element.Resources(key), System.Windows.Media.SolidColorBrush)
            If brush Is Nothing Then Continue For
            If brush.Color = System.Windows.Media.Colors.PowderBlue Then
                Element.Resources(key) = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Chocolate)
            ElseIf brush.Color = System.Windows.Media.Colors.RoyalBlue Then
                Element.Resources(key) = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Orange)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Takes the screen's built-in (default) styles out of its resources so the loaded theme's
    ''' styles apply: every merged dictionary that is not the theme file itself.
    ''' </summary>
    Public Sub RemoveDefaultThemeFromDictionary(ByVal Resources As System.Windows.ResourceDictionary)
        For Each rd In Resources.MergedDictionaries.ToList
            If rd.Source Is Nothing OrElse Not rd.Source.OriginalString.Equals(Globals.ThisAddIn.ThemePath, StringComparison.OrdinalIgnoreCase) Then
                Resources.MergedDictionaries.Remove(rd)
            End If
        Next
    End Sub

    ''' <summary>Merges the loaded theme (a XAML resource dictionary) into the screen's resources.</summary>
    Public Sub LoadTheme(ByVal Element As System.Windows.FrameworkElement)
        If Not Globals.ThisAddIn.ThemeLoaded OrElse Not File.Exists(Globals.ThisAddIn.ThemePath) Then Exit Sub
        Using fs As New FileStream(Globals.ThisAddIn.ThemePath, FileMode.Open, FileAccess.Read)
            Dim rd = CType(System.Windows.Markup.XamlReader.Load(fs), System.Windows.ResourceDictionary)
            rd.Source = New Uri(Globals.ThisAddIn.ThemePath)
            Element.Resources.MergedDictionaries.Add(rd)
        End Using
    End Sub

    ''' <summary>The heading of the wizard windows under a theme: the theme's name.</summary>
    Public Function GetThemedHeadingText() As String
        Return Path.GetFileNameWithoutExtension(Globals.ThisAddIn.ThemeName)
    End Function

    Public Sub AssignBitmapToFormIcon(ByVal bmp As System.Drawing.Bitmap, ByRef theForm As Form)
        Dim ico As System.Drawing.Icon = System.Drawing.Icon.FromHandle(bmp.GetHicon)
        theForm.Icon = ico
        ico.Dispose()
    End Sub

    ''' <summary>The part of a path after its last backslash ("C:\A\b.xaml" gives "b.xaml").</summary>
    Public Function GetFileNameFromPath(ByVal Path As String) As String
        If String.IsNullOrEmpty(Path) Then Return ""
        Return Path.Substring(Path.LastIndexOf("\") + 1)
    End Function

    ''' <summary>Ensures a trailing backslash ("C:\Data" gives "C:\Data\").</summary>
    Public Function WrapPath(ByVal Path As String) As String
        If String.IsNullOrEmpty(Path) OrElse Path.EndsWith("\") Then Return Path
        Return Path & "\"
    End Function

    Public Function ContainsIllegalFileNameChars(ByVal Value As String) As Boolean
        Return Value.IndexOfAny(Path.GetInvalidFileNameChars) >= 0
    End Function

    ''' <summary>
    ''' Characters a layout or tile name may not hold: those of file names when it names a file,
    ''' else those that break the XML the names are kept in.
    ''' </summary>
    Private Function IllegalChars(ByVal IsFileName As Boolean) As Char()
        Return If(IsFileName, Path.GetInvalidFileNameChars, "<>&""'".ToCharArray)
    End Function

    Public Function ContainsIllegalChars(ByVal Value As String, ByVal IsFileName As Boolean) As Boolean
        Return Value.IndexOfAny(IllegalChars(IsFileName)) >= 0
    End Function

    Public Function StripIllegalChars(ByVal Value As String, ByVal IsFileName As Boolean) As String
        Return String.Concat(Value.Where(Function(c) Not IllegalChars(IsFileName).Contains(c)))
    End Function

End Module
