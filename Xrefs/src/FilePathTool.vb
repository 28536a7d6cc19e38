Namespace Global.FENROTOR.FixRefs.Core
    ''' <summary>
    ''' Turns reference paths absolute or relative to a drawing's folder. Both "\" and "/" separate
    ''' folders in what it reads; what it builds uses the system's separator. Folder names compare
    ''' ignoring case.
    ''' </summary>
    Public NotInheritable Class FilePathTool
        ''' <summary>
        ''' How a relative path to a file in the folder or below it is written: ".\sub\a.dwg" (Dot) or
        ''' "sub\a.dwg" (DotDotSlash). A path above the folder starts with "..\" in both.
        ''' </summary>
        Public Enum RelativePathFormat
            Dot
            DotDotSlash
        End Enum

        Private Shared ReadOnly Separators As Char() = {"\"c, "/"c}

        ''' <summary>A path is relative unless it starts with a separator or a drive, as "C:".</summary>
        Public Shared Function PathIsRelative(path As String) As Boolean
            Return Not (path.StartsWith("\") OrElse path.StartsWith("/") OrElse (path.Length >= 2 AndAlso path(1) = ":"c))
        End Function

        ''' <summary>An absolute path stays as it is; a relative one is made absolute against the folder.</summary>
        Public Shared Function FixPath2Abs(path As String, folder As String) As String
            If Not PathIsRelative(path) Then Return path
            Return FixRelativePath2Abs(path, folder, RelativePathFormat.Dot)
        End Function

        ''' <summary>
        ''' Joins a relative path to the folder, "." and ".." worked out. Both formats read the same way.
        ''' </summary>
        Public Shared Function FixRelativePath2Abs(path As String, folder As String, format As RelativePathFormat) As String
            Return String.Join(IO.Path.DirectorySeparatorChar, Segments(folder & "/" & path))
        End Function

        ''' <summary>
        ''' The path of an absolute file or folder as seen from the folder, written in the format. A
        ''' path on another drive than the folder's stays absolute; the folder itself is ".".
        ''' </summary>
        Public Shared Function FixPath2Relative(path As String, folder As String, format As RelativePathFormat) As String
            Dim target As List(Of String) = Segments(path)
            Dim base As List(Of String) = Segments(folder)
            Dim common As Integer = 0
            While common < target.Count AndAlso common < base.Count AndAlso String.Equals(target(common), base(common), StringComparison.OrdinalIgnoreCase)
                common += 1
            End While
            If common = 0 Then Return path
            Dim parts As New List(Of String)
            For i As Integer = common To base.Count - 1
                parts.Add("..")
            Next
            If parts.Count = 0 AndAlso format = RelativePathFormat.Dot Then parts.Add(".")
            parts.AddRange(target.Skip(common))
            If parts.Count = 0 Then Return "."
            Return String.Join(IO.Path.DirectorySeparatorChar, parts)
        End Function

        ''' <summary>The folders and name of a path: the first is its root ("" for "/"), "." and ".." are worked out.</summary>
        Private Shared Function Segments(path As String) As List(Of String)
            Dim result As New List(Of String)
            For Each part In path.Split(Separators)
                If part = "." OrElse (part = "" AndAlso result.Count > 0) Then Continue For
                If part = ".." Then
                    If result.Count > 1 Then result.RemoveAt(result.Count - 1)
                    Continue For
                End If
                result.Add(part)
            Next
            Return result
        End Function
    End Class
End Namespace
