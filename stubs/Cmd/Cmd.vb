' Stand-in for Windows' command interpreter: carries out "cmd /c del /f /q FILES" and nothing else.
' Backslashes are read as "/", wildcards in the file name are expanded and a missing file is no error.
Module Cmd
    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 OrElse args(0).ToLower <> "/c" OrElse args(1).ToLower <> "del" Then
            Console.Error.WriteLine("cmd stand-in: only /c del /f /q FILES is carried out")
            Return 1
        End If

        For Each pattern As String In args.Skip(2).Where(Function(a) a.ToLower <> "/f" AndAlso a.ToLower <> "/q")
            pattern = pattern.Replace("\", "/")
            If Directory.Exists(Path.GetDirectoryName(pattern)) Then
                For Each file As String In Directory.GetFiles(Path.GetDirectoryName(pattern), Path.GetFileName(pattern))
                    IO.File.Delete(file)
                Next
            End If
        Next
        Return 0
    End Function
End Module
