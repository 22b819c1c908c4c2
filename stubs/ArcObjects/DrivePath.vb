' Part of the stand-in for the GIS host's object model: maps the Windows paths that the code names
' (c:\apps\ARDemo\...) to the folder that the environment variable DRIVE_C names.
Imports System.IO

Friend Module DrivePath

    ''' <summary>
    ''' Turns "c:\a\B" into "$DRIVE_C/a/b", each part matched without regard to case; parts that do
    ''' not exist yet are kept as written.
    ''' </summary>
    Friend Function Map(path As String) As String
        If path.Length < 2 OrElse path(1) <> ":"c Then Return path
        Dim root As String = Environment.GetEnvironmentVariable("DRIVE_C")
        If String.IsNullOrEmpty(root) Then Throw New IOException("DRIVE_C names no folder for " & path)
        Dim result As String = root
        For Each part As String In path.Substring(2).Split({"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim found As String = Nothing
            If Directory.Exists(result) Then
                found = Directory.GetFileSystemEntries(result).FirstOrDefault(
                    Function(e) String.Equals(IO.Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase))
            End If
            result = If(found, IO.Path.Combine(result, part))
        Next
        Return result
    End Function

End Module
