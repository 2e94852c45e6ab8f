''' <summary>
''' Folder path helpers.
''' </summary>
Friend Module IOUtilities

    ''' <summary>
    ''' The folder path with a folder separator at its end (an empty path stays empty).
    ''' </summary>
    Public Function WrapPath(ByVal path As String) As String
        If String.IsNullOrEmpty(path) OrElse path.EndsWith("\") OrElse path.EndsWith(IO.Path.DirectorySeparatorChar) Then Return path
        Return path & IO.Path.DirectorySeparatorChar
    End Function
End Module
