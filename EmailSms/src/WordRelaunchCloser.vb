Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' For a limited time after start, closes Word instances that Windows relaunched after
''' sign-in: a visible Word main window with no document in its title, older than a short
''' age, whose command line holds /restore and is not an automation (-Embedding) launch.
''' </summary>
Public Class WordRelaunchCloser
    Implements IDisposable

    'how often the Word processes are checked
    Private Const PollMs As Integer = 5000
    'stop watching this long after start
    Private Const SweepDurationMs As Integer = 180000
    'Word processes younger than this are left alone
    Private Const MinProcessAgeMs As Integer = 15000

    ''' <summary>
    ''' The sweep window is measured from construction.
    ''' </summary>
    Private ReadOnly _startedUtc As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' PIDs already sent a close are skipped on later sweeps.
    ''' </summary>
    Private ReadOnly _handledPids As New HashSet(Of Integer)()
    Private _timer As Threading.Timer
    Private _ticking As Integer

#Region "Win32"
    Private Const WM_CLOSE As Integer = &H10

    <DllImport("user32.dll")> Private Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Auto)> Private Shared Function GetClassName(hWnd As IntPtr, lpClassName As StringBuilder, nMaxCount As Integer) As Integer
    End Function
    <DllImport("user32.dll")> Private Shared Function PostMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean
    End Function
#End Region

    Public Sub New()
        'runs on thread-pool threads so it never shares the UI thread; a sweep is skipped if
        'the previous one is still running
        _timer = New Threading.Timer(AddressOf Tick, Nothing, PollMs, PollMs)
    End Sub

    Private Sub Tick(state As Object)
        If Threading.Interlocked.Exchange(_ticking, 1) = 1 Then Return
        Try
            'only watch for a limited time after start
            If (DateTime.UtcNow - _startedUtc).TotalMilliseconds > SweepDurationMs Then
                ' Disposing from inside the callback stops further ticks once the sweep window
                ' ends.
                Dispose()
                Return
            End If

            For Each wp In Process.GetProcessesByName("WINWORD")
                ' Using disposes every Process returned, including those skipped with Continue
                ' For.
                Using wp
                    If _handledPids.Contains(wp.Id) Then Continue For
                    If Not IsEmptyRelaunchedWord(wp) Then Continue For

                    ' The PID is recorded before posting, so a Word that ignores WM_CLOSE is not
                    ' asked again on later sweeps.
                    _handledPids.Add(wp.Id)
                    ' PostMessage does not wait for Word to process the close, so an unresponsive
                    ' Word cannot stall the sweep.
                    PostMessage(wp.MainWindowHandle, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
                    ErrorReporter.ErrorLogger.LogToFile("WordRelaunch", $"Closed empty Word relaunched by Windows after sign-in (PID {wp.Id})", Nothing, False, 3)
                End Using
            Next
        Catch ex As Exception
            Config.ReportError("WordRelaunchCloser - Tick", ex)
        Finally
            Threading.Interlocked.Exchange(_ticking, 0)
        End Try
    End Sub

    Private Shared Function IsEmptyRelaunchedWord(wp As Process) As Boolean
        ' Any failure reading the process, for instance if it exits mid-check, means it is left
        ' running.
        Try
            If wp.HasExited Then Return False
            'too new; may still be starting up
            If (DateTime.Now - wp.StartTime).TotalMilliseconds < MinProcessAgeMs Then Return False

            Dim mainWindow = wp.MainWindowHandle
            If mainWindow = IntPtr.Zero OrElse Not IsWindowVisible(mainWindow) Then Return False
            Dim cls As New StringBuilder(64)
            GetClassName(mainWindow, cls, cls.Capacity)
            'only Word's main window
            If cls.ToString() <> "OpusApp" Then Return False

            'a Word with a document open shows it in the title
            If wp.MainWindowTitle.Contains(" - ") Then Return False

            'an automation instance is launched with -Embedding; a Word relaunched by Windows
            'carries /restore instead
            Dim commandLine = DAL.FileUtils.GetProcessCommandLine(wp.Id)
            ' An unreadable command line counts as not relaunched. -Embedding is checked first, so
            ' a command line that also holds /restore is still left alone.
            If commandLine Is Nothing _
                    OrElse commandLine.IndexOf("-Embedding", StringComparison.OrdinalIgnoreCase) >= 0 Then Return False
            Return commandLine.IndexOf("/restore", StringComparison.OrdinalIgnoreCase) >= 0
        Catch
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dim t = _timer
            _timer = Nothing
            If t IsNot Nothing Then t.Dispose()
        Catch
        End Try
    End Sub
End Class
