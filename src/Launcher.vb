Imports System.Net
Imports System.IO
Imports System.IO.Compression
Imports System.Management
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Module Launcher
    ''' <summary>
    ''' Registry key read on 32-bit Windows, relative to HKLM.
    ''' </summary>
    Private ReadOnly m_strUnicentaKeyReg As String = "SOFTWARE\uniCenta\uniCenta oPOS"
    ''' <summary>
    ''' Registry key read on 64-bit Windows, where 32-bit installs are registered under WOW6432Node.
    ''' </summary>
    Private ReadOnly m_strUnicentaKeyReg64 As String = "SOFTWARE\WOW6432Node\uniCenta\uniCenta oPOS"
    Private ReadOnly m_strUrlInfo As String = My.Settings.UrlInfo
    Private UnicentaInstalled As Boolean = False
    Private UnicentaPath As String
    Private UnicentaVersion As String
    ''' <summary>
    ''' The only uniCenta version this launcher updates. The registry "Version" value must equal
    ''' this text exactly, so "4.5.1" would count as not installed.
    ''' </summary>
    Private ReadOnly CurrentVersion As String = "4.5"
    Private InstalledUnicentaUpdateVersion As Version
    Private PublishedUnicentaUpdateVersion As Version
    Private UpdateZipName As String
    Private ZipFileName As String
    Private TempFolderPath As String

    ''' <summary>
    ''' Server info and registry info fill the fields that every later step reads, so both run
    ''' first. Any exception ends in the support message, and uniCenta is then not launched.
    ''' </summary>
    Sub Main()
        Try
            GetUnicentaServerInfo()
            getUnicentaRegistryInfo()

            If UnicentaInstalled Then
                ' Loops until no matching process remains. Cancel calls End, which stops the
                ' program at once.
                While IsUnicentaRunning()
                    If MsgBox("Unicenta se esta ejecutando actualmente. Debe cerrar la aplicación antes de continuar", MsgBoxStyle.RetryCancel, "Actualización Unicenta") = MsgBoxResult.Cancel Then End
                End While

                ' Version compares field by field as numbers, so installed 1.2 against published
                ' 1.10 gives 2 < 10 and the update runs.
                If (InstalledUnicentaUpdateVersion.CompareTo(PublishedUnicentaUpdateVersion) < 0) Then
                    ' For example, UpdateZipName "upd", uniCenta version "4.5" and published
                    ' version 1.3 give "upd-4.5-1.3.zip".
                    ZipFileName = UpdateZipName + "-" & UnicentaVersion & "-" & PublishedUnicentaUpdateVersion.ToString() & ".zip"
                    TempFolderPath = Path.GetTempPath & UpdateZipName
                    If Not Directory.Exists(TempFolderPath) Then
                        Directory.CreateDirectory(TempFolderPath)
                    End If

                    Using client As New WebClient()
                        client.DownloadFile(m_strUrlInfo & ZipFileName, TempFolderPath & "\" & ZipFileName)
                    End Using

                    ExtractRequirements()
                    UpdateUnicentaFolder()

                    ' Reached only if the download, extraction and copy all succeeded. If any of
                    ' them throws, the stored version stays the same and the next run tries again.
                    My.Settings.InstalledUnicentaUpdateVersion = PublishedUnicentaUpdateVersion.ToString()
                    My.Settings.Save()
                End If
                ' uniCenta is started whether or not an update was applied.
                ExecuteUnicenta()
            Else
                ShowMessageError("Unicenta no esta instalado. Debe instalar la versión " & CurrentVersion & " para completar la actualización.")
                End
            End If
        Catch ex As Exception
            ShowMessageError("Ha ocurrido un error. Por favor comuniquese con el área de soporte." & vbCrLf & ex.Message)
        End Try
    End Sub

    Public Function IsUnicentaRunning() As Boolean

        Dim searcher As New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_Process")
        For Each proc As ManagementObject In searcher.Get()
            ' WMI returns Nothing for CommandLine on processes it cannot read, so those are
            ' skipped.
            If Not proc("CommandLine") Is Nothing Then
                If proc("CommandLine").ToString().IndexOf(UnicentaPath + "\unicentaopos.jar") > 0 Then
                    Return True
                End If
            End If
        Next proc
        Return False
    End Function

    Public Sub ExecuteUnicenta()
        Dim proc As New Process()
        proc.StartInfo.RedirectStandardOutput = False
        proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        ' start.bat is launched and not waited on, so the launcher can exit right away.
        proc.StartInfo.FileName = UnicentaPath + "\start.bat"
        proc.Start()
    End Sub

    Sub UpdateUnicentaFolder()
        Dim psi As New ProcessStartInfo("cmd.exe")
        Dim proc As Process

        psi.WindowStyle = ProcessWindowStyle.Hidden
        ' The runas verb needs UseShellExecute set to True, and it triggers an elevation prompt so
        ' that xcopy can write to the install folder.
        psi.Verb = "runas"
        psi.UseShellExecute = True
        ' /D copies only files newer than the ones at the destination, /S includes non-empty
        ' subfolders, and /Y overwrites without asking.
        psi.Arguments = "/C xcopy """ + TempFolderPath + "\UnicentaRoot"" """ & UnicentaPath & """ /D /S /Y"

        proc = New Process()
        proc.StartInfo = psi
        proc.Start()
        proc.WaitForExit()
        ' The exception reaches Main's handler, which keeps the stored update version from being
        ' saved.
        If proc.ExitCode <> 0 Then Throw New Exception("No se pudo copiar la actualización en " & UnicentaPath)
    End Sub

    Public Function GetRegValueCMD(ByVal RegKey As String, ByVal KeyValue As String) As String
        Try
            Dim Arguments As String = "query """ & "HKLM\" & RegKey & """ /v """ & KeyValue & """"
            ' The third line of reg.exe output holds the value row. The regex strips the name and
            ' type columns, leaving the data. Any failure returns "", and an empty Version then
            ' makes uniCenta count as not installed.
            Return Regex.Replace(GetExecAppWithParams("reg.exe", Arguments, False).Split(vbCrLf)(2), "\n.+" & KeyValue & "\ +.+\  ", "")
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Function GetExecAppWithParams(ByVal AppExe As String, ByVal Arguments As String, AdminAccess As Boolean) As String

        Dim exec As New Process()
        Dim psi As New ProcessStartInfo(AppExe, Arguments)

        If AdminAccess Then
            psi.Verb = "runas"
        End If

        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True

        exec.StartInfo = psi
        exec.Start()

        Dim value As String = ""
        ' Reads the whole of standard output, which returns only once the process has closed it.
        Using reader As StreamReader = exec.StandardOutput
            value = reader.ReadToEnd()
        End Using

        Return value
    End Function

    Public Sub GetUnicentaServerInfo()
        Dim request As HttpWebRequest
        Dim response As HttpWebResponse = Nothing
        Dim reader As StreamReader
        Dim jsonData As String

        request = DirectCast(WebRequest.Create(m_strUrlInfo & "/UnicentaUpdateInfo.json"), HttpWebRequest)

        response = DirectCast(request.GetResponse(), HttpWebResponse)

        reader = New StreamReader(response.GetResponseStream())
        jsonData = reader.ReadToEnd()
        reader.Close()
        response.Close()
        Dim jsonDataObject = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(jsonData)
        ' A missing key or a malformed version throws, and Main reports it.
        PublishedUnicentaUpdateVersion = Version.Parse(jsonDataObject("PublishedUnicentaUpdateVersion"))
        UpdateZipName = jsonDataObject("UpdateZipName")
    End Sub

    Public Sub getUnicentaRegistryInfo()
        Dim strKey As String
        If Environment.Is64BitOperatingSystem Then
            strKey = m_strUnicentaKeyReg64
        Else
            strKey = m_strUnicentaKeyReg
        End If
        UnicentaPath = GetRegValueCMD(strKey, "Location")
        UnicentaVersion = GetRegValueCMD(strKey, "Version")
        ' Throws if the stored setting is not a parsable version such as "1.0".
        InstalledUnicentaUpdateVersion = Version.Parse(My.Settings.InstalledUnicentaUpdateVersion)

        UnicentaInstalled = (UnicentaVersion = CurrentVersion)

    End Sub

    Public Sub ExtractRequirements()
        ' ExtractToDirectory fails if a destination file already exists, so any earlier extraction
        ' is removed first.
        If Directory.Exists(TempFolderPath + "\UnicentaRoot") Then
            Directory.Delete(TempFolderPath + "\UnicentaRoot", True)
        End If
        ZipFile.ExtractToDirectory(TempFolderPath + "\" + ZipFileName, TempFolderPath + "\UnicentaRoot")
    End Sub

    Public Sub ShowMessageError(ByVal MessageContent As String)
        MsgBox(MessageContent, MsgBoxStyle.Critical, "Actualización Unicenta")
    End Sub

End Module
