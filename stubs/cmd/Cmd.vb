' Stand-in for Windows' cmd.exe, for the one command that the launcher gives it:
'   cmd /C xcopy "<source>" "<target>" /D /S /Y
' copies the source's files and subfolders into the target, each file only where the target
' lacks it or holds an older one, without asking.
Module Cmd
    Sub Main(ByVal args As String())
        XCopy(args(2), args(3))
    End Sub

    Sub XCopy(ByVal source As String, ByVal target As String)
        For Each file As String In Directory.GetFiles(source)
            Dim copy As String = Path.Combine(target, Path.GetFileName(file))
            If Not IO.File.Exists(copy) OrElse IO.File.GetLastWriteTimeUtc(copy) < IO.File.GetLastWriteTimeUtc(file) Then
                Directory.CreateDirectory(target)
                IO.File.Copy(file, copy, True)
            End If
        Next
        For Each folder As String In Directory.GetDirectories(source)
            XCopy(folder, Path.Combine(target, Path.GetFileName(folder)))
        Next
    End Sub
End Module
