' Stand-in for Windows' reg.exe, over Mono's Microsoft.Win32.Registry: string values under HKLM.
'   reg query "HKLM\<key>" /v "<name>"
'   reg add "HKLM\<key>" /v <name> /d <value> /f
Module Reg
    Function Main(ByVal args As String()) As Integer
        Dim key As String = args(1).Substring("HKLM\".Length)
        If args(0) = "add" Then
            Registry.LocalMachine.CreateSubKey(key).SetValue(args(3), args(5))
            Return 0
        End If

        Dim found As RegistryKey = Registry.LocalMachine.OpenSubKey(key)
        Dim value As Object = If(found Is Nothing, Nothing, found.GetValue(args(3)))
        If value Is Nothing Then
            Console.Error.Write("ERROR: The system was unable to find the specified registry key or value." & vbCrLf)
            Return 1
        End If
        Console.Write(vbCrLf & "HKEY_LOCAL_MACHINE\" & key & vbCrLf & "    " & args(3) & "    REG_SZ    " & value & vbCrLf & vbCrLf)
        Return 0
    End Function
End Module
