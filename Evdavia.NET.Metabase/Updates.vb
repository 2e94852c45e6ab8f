Imports System.IO
Imports Evdavia.NET.Interfaces.Metabase

''' <summary>
''' The updates that give a repository metabase (evdavia.svd) the tables and columns the code uses: the
''' statements of the metabase script (ALDATA\Metabase.sql, built in), one CREATE TABLE per table, in order.
''' A caller runs those whose table the metabase lacks.
''' </summary>
Public Class Updates
    Implements IMetabaseUpdateSet

    Public Function All() As String() Implements IMetabaseUpdateSet.All
        Dim script As String
        Using reader As New StreamReader(GetType(Updates).Assembly.GetManifestResourceStream("Metabase.sql"))
            script = reader.ReadToEnd()
        End Using
        ' Comment lines are dropped; each statement ends with ";".
        Dim lines = script.Split({vbCrLf, vbLf}, StringSplitOptions.None).Where(Function(l) Not l.TrimStart().StartsWith("--"))
        Return String.Join(vbLf, lines).Split(";"c).Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToArray()
    End Function
End Class
