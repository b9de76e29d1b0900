' The launcher's jobs as the program joins them: TalviTix.exe through the start command stubs/run,
' with user settings of its own, and Launcher's registry and running checks beside the stand-in reg.exe.
Public Class LauncherTests
    Implements IDisposable

    Private Const PosKey As String = "SOFTWARE\WOW6432Node\uniCenta\uniCenta oPOS"
    Private Const Work As String = "/tmp/talvitix"
    Private ReadOnly Repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Private ReadOnly UserSettings As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Environment.SetEnvironmentVariable("PATH", AppDomain.CurrentDomain.BaseDirectory & ":" & Environment.GetEnvironmentVariable("PATH"))
        EndPos()
    End Sub

    <Fact>
    Public Sub UpdatesThePosFolderAndStartsIt()
        ' A 64-bit till holds the POS program's version beside its folder, under WOW6432Node alone.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\uniCenta", False)
        Start()
        Assert.Contains("GET /TalviTixUpdate-4.5-1.0.0.3.zip", File.ReadAllText(Work & "/server.log"))
        Assert.True(File.Exists(Work & "/pos/lib/talvitix-update.txt"))
        Dim config As String = Directory.GetFiles(UserSettings, "user.config", SearchOption.AllDirectories).Single()
        Assert.Contains("<value>1.0.0.3</value>", File.ReadAllText(config))
        ' The update's version is recorded once its copy has ended.
        Assert.True(Directory.GetLastWriteTimeUtc(Work & "/pos/lib") <= File.GetLastWriteTimeUtc(config))
    End Sub

    <Fact>
    Public Sub StartsWithoutDownloadWhenUpToDate()
        Start()
        EndPos()
        Start()
        Assert.DoesNotContain(".zip", File.ReadAllText(Work & "/server.log"))
    End Sub

    <Fact>
    Public Sub SeesThePosProgramRunning()
        Dim pos As String = Work & "/running"
        Directory.CreateDirectory(pos)
        File.Copy(Repo & "/stubs/pos/start.bat", pos & "/start.bat", True)
        SeedLocation(pos)
        Launcher.getUnicentaRegistryInfo()
        Assert.False(Launcher.IsUnicentaRunning())

        Using proc As Process = Process.Start("sh", pos & "/start.bat")
            Assert.True(Eventually(AddressOf Launcher.IsUnicentaRunning))
            proc.Kill()
            proc.WaitForExit()
        End Using
        Assert.False(Launcher.IsUnicentaRunning())
    End Sub

    <Fact>
    Public Sub ReadsRegistryValuesThroughRegExe()
        SeedLocation("C:\Program Files (x86)\unicentaopos-4.5")
        Assert.Equal("C:\Program Files (x86)\unicentaopos-4.5", Launcher.GetRegValueCMD(PosKey, "Location"))
        Assert.Equal("", Launcher.GetRegValueCMD(PosKey, "Missing"))
        Assert.Equal("", Launcher.GetRegValueCMD("SOFTWARE\TalviTix\Missing", "Location"))
    End Sub

    ' Runs the start command to its end, then waits until the POS stand-in has noted its start.
    Private Sub Start()
        Dim psi As New ProcessStartInfo("bash", Repo & "/stubs/run") With {.UseShellExecute = False}
        psi.EnvironmentVariables("XDG_DATA_HOME") = UserSettings
        Using run As Process = Process.Start(psi)
            Assert.True(run.WaitForExit(300000))
            Assert.Equal(0, run.ExitCode)
        End Using
        Assert.True(Eventually(Function() File.Exists(Work & "/pos/starts.log")))
    End Sub

    ' Writes the POS folder into the stand-in registry at once, for reg.exe to read.
    Private Shared Sub SeedLocation(ByVal value As String)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(PosKey)
            key.SetValue("Location", value)
            key.Flush()
        End Using
    End Sub

    Private Shared Function Eventually(ByVal condition As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 100
            If condition() Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

    Private Shared Sub EndPos()
        Process.Start("pkill", "-f " & Work & "/.*unicentaopos.jar").WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        EndPos()
    End Sub
End Class
