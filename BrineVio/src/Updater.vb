Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports DAL

''' <summary>
''' Periodically fetches a version string from a configurable URL, compares it with the installed
''' version, and when it is newer downloads the installer package into the install folder under the
''' "-New" file name, then raises ShutDownZt. StartUpdater stops the timer, copies the updater
''' executable out of the service subfolder and launches it with the current and new package paths;
''' if that fails, the timer restarts. ReportFailedUpdate reads the updater's log from the same
''' folder, reports it when it records a failure, and renames it so it is handled only once.
''' Connectivity errors are dropped silently, so an offline machine sends no error reports.
''' </summary>
Public Class Updater

    Private Const ZtLocalNameNew As String = "ZTSetup-New.msi"
    ''' <summary>
    ''' Every local file used here (both packages, the updater copy and its log) lives directly
    ''' under this folder.
    ''' </summary>
    Private ReadOnly _slInstallPath As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.ProgramFiles, "Ixmenex")
    ''' <summary>
    ''' 4 hours becomes 4 * 60 * 60 * 1000 = 14,400,000 ms, which fits in an Integer.
    ''' </summary>
    Private Const CheckIntervalHours As Single = 4

    ''' <summary>
    ''' AppSettings returns Nothing for a missing key, so the If falls back to the built-in address.
    ''' </summary>
    Private ReadOnly _ztVersionUri As New Uri(If(System.Configuration.ConfigurationManager.AppSettings("ZtVersionUri"), "https://ixmenex.org/install/ZTVersion.txt"))
    Private ReadOnly _ztUpdateUri As New Uri(If(System.Configuration.ConfigurationManager.AppSettings("ZtUpdateUri"), "https://ixmenex.org/install/ZTSetup.msi"))

    Private ReadOnly _timer As AsyncTimer

    Public Event ShutDownZt()

    Public Sub New()
        Net.ServicePointManager.Expect100Continue = True 'turn on Expect100Continue
        ' ServicePointManager settings are process-wide, so this TLS 1.2 choice also applies to
        ' every other web request the process makes.
        Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        ' In debug mode the check repeats every 5 seconds instead of every 4 hours.
        Dim intervalMs As Integer = If(IsDebugMode(), 5000, CInt(CheckIntervalHours * 60 * 60 * 1000))
        _timer = New AsyncTimer(intervalMs)
        With _timer
            .AddTickHandler(AddressOf CheckForUpdateAsync)
            .TickNow()
        End With

    End Sub

    ''' <summary>
    ''' Walks the InnerException chain, so a wrapper such as HttpRequestException counts as
    ''' connectivity when any inner exception is a web, socket or cancellation error.
    ''' </summary>
    Private Shared Function ExceptionIsConnectivity(ex As Exception) As Boolean
        Do Until ex Is Nothing
            If TypeOf ex Is WebException _
                OrElse TypeOf ex Is SocketException _
                OrElse TypeOf ex Is TaskCanceledException Then

                Return True
            End If
            ex = ex.InnerException
        Loop
        Return False
    End Function

    Public Sub ReportFailedUpdate()
        Try
            Dim logName = Path.Combine(_slInstallPath, "ZTUpdaterLog.txt")
            If Not File.Exists(logName) Then Return

            Dim logLines = File.ReadAllLines(logName)

            ' A report is sent only when some line contains the failure marker, but the log is
            ' renamed either way.
            If logLines.Any(Function(l) l.Contains("UPDATE FAILED")) Then
                ErrorSender.SendError("Updater - ReportFailedUpdate", New Exception("ZT Service update failed"), logLines)
            End If

            Dim renamedLogName = Path.Combine(_slInstallPath, "ZTUpdaterLog.reported.txt")
            ' File.Move throws if the destination exists, so an older reported log is deleted
            ' first.
            If File.Exists(renamedLogName) Then File.Delete(renamedLogName)
            File.Move(logName, renamedLogName)

        Catch ex As Exception
            ErrorSender.SendError("Updater - ReportFailedUpdate", ex)
        End Try

    End Sub

    Private Const ZtLocalName As String = "ZTSetup.msi"
    Private Const ZtUpdaterName As String = "ZTUpdater1.exe"

    Private Async Function CheckForUpdateAsync(sender As Object, e As EventArgs) As Task
        Await CheckForUpdateAsync()
    End Function

    Public Async Function CheckForUpdateAsync() As Task
        Try
            Dim versionAvailable As String = ""
            Using http As New HttpClient()
                versionAvailable = Await http.GetStringAsync(_ztVersionUri)
            End Using

            ' Text that is not a valid version makes this throw; that is not a connectivity error,
            ' so it is reported together with the URL.
            Dim vAvailable As New Version(versionAvailable)
            Dim vCurrent As Version = GetZtVersion()

            If FileUtils.VersionGreater(vAvailable, vCurrent) Then
                Await DownloadUpdateAsync()
            End If

        Catch ex As Exception
            If ExceptionIsConnectivity(ex) Then Exit Function
            ErrorSender.SendError("Updater - CheckForUpdateAsync", ex, {$"ZTVersionURI: {_ztVersionUri}"})
        End Try

    End Function

    Private Async Function DownloadUpdateAsync() As Task

        Try
            Dim newMsiPath As String = Path.Combine(_slInstallPath, ZtLocalNameNew)
            ' Removes any leftover package from an earlier attempt before downloading again.
            If File.Exists(newMsiPath) Then File.Delete(newMsiPath)
            Await DownloadFileToDiskAsync(_ztUpdateUri, newMsiPath)

            ' Signal main program to commence shutdown
            RaiseEvent ShutDownZt()
        Catch ex As Exception
            If ExceptionIsConnectivity(ex) Then Exit Function
            ErrorSender.SendError("Updater - DownloadUpdateAsync", ex)
        End Try

    End Function

    Public Async Function DownloadFileToDiskAsync(ByVal uri As Uri, ByVal filePath As String) As Task

        Using client As New HttpClient()

            ' Send the request and get the response.
            Using response As HttpResponseMessage = Await client.GetAsync(uri, HttpCompletionOption.ResponseHeadersRead)
                ' A non-success status throws here, before any file is created.
                response.EnsureSuccessStatusCode()

                Using incomingStream As IO.Stream = Await response.Content.ReadAsStreamAsync()
                    ' FileMode.Create truncates an existing file of the same name.
                    Using fileStream As New IO.FileStream(filePath, IO.FileMode.Create, IO.FileAccess.Write)
                        Await incomingStream.CopyToAsync(fileStream)
                    End Using
                End Using
            End Using
        End Using

    End Function

    Public Async Function StartUpdater() As Task(Of Boolean)

        ' Stopping the timer keeps checks and downloads from running while the updater replaces
        ' files.
        Await _timer.Stop()

        Dim ztUpdaterPath As String = Path.Combine(_slInstallPath, "VelbeDex Service", ZtUpdaterName)
        Dim ztUpdaterCopyPath As String = Path.Combine(_slInstallPath, ZtUpdaterName)

        Try
            ' Kill the ZTUpdater
            FileUtils.KillProcessesByName(Path.GetFileNameWithoutExtension(ZtUpdaterName))
            ' Killing processes with the updater's name first keeps the copy from failing on a
            ' running executable, and True overwrites an earlier copy.
            File.Copy(ztUpdaterPath, ztUpdaterCopyPath, True)

            ' Give time for previous update program to exit
            Thread.Sleep(5000)

            ' Quotes keep paths with spaces as single arguments, giving for example
            ' "…\ZTSetup.msi" "…\ZTSetup-New.msi".
            Dim ztCurrentMsi As String = """" & Path.Combine(_slInstallPath, ZtLocalName) & """"
            Dim ztNewMsi As String = """" & Path.Combine(_slInstallPath, ZtLocalNameNew) & """"
            Dim args As New StringBuilder
            args.Append(ztCurrentMsi)
            args.Append(" " & ztNewMsi)

            Dim updater As New Process
            With updater.StartInfo
                .FileName = ztUpdaterCopyPath
                .CreateNoWindow = True
                .UseShellExecute = True
                .Arguments = args.ToString
            End With
            updater.Start()

            ' True means only that the updater process was started, not that the update succeeded.
            Return True

        Catch ex As Exception
            ErrorSender.SendError("Updater - InstallUpdate", ex)
            ' Resumes periodic checks so a later attempt can run.
            _timer.Start()
            Return False
        End Try

    End Function

End Class
