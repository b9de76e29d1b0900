' Stand-in for WMI's System.Management on machines without WMI: every query lists this machine's
' running processes (Win32_Process), read from /proc, each answering only "CommandLine".
Public Class ManagementObjectSearcher
    Public Sub New(ByVal scope As String, ByVal query As String)
    End Sub

    Public Function [Get]() As List(Of ManagementObject)
        Dim processes As New List(Of ManagementObject)
        For Each proc As Process In Process.GetProcesses()
            Try
                processes.Add(New ManagementObject(IO.File.ReadAllText("/proc/" & proc.Id & "/cmdline")))
            Catch ex As IO.IOException
                ' The process has ended since it was listed.
            End Try
        Next
        Return processes
    End Function
End Class

Public Class ManagementObject
    Private ReadOnly m_strCommandLine As String

    Public Sub New(ByVal cmdline As String)
        ' /proc ends each argument with a NUL; WMI answers Nothing for a process without arguments.
        If cmdline <> "" Then m_strCommandLine = cmdline.TrimEnd(vbNullChar).Replace(vbNullChar, " ")
    End Sub

    Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
        Get
            If propertyName = "CommandLine" Then Return m_strCommandLine
            Return Nothing
        End Get
    End Property
End Class
