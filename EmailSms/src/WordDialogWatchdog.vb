Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Sweeps the visible windows owned by the given Word processes while the splash is showing.
''' A dialog that stays open past a grace period may be hidden behind the splash, so it is
''' shown and brought to the foreground, with the splash lowered from topmost. The splash is
''' put back on top once no dialogs remain or the splash is no longer showing.
''' </summary>
Public Class WordDialogWatchdog
    Implements IDisposable

    'how often the windows are swept
    Private Const PollMs As Integer = 500
    'a dialog open for this long is treated as stuck behind the splash
    Private Const SurfaceThresholdMs As Integer = 1500

    Private ReadOnly _getPids As Func(Of IEnumerable(Of Integer))
    Private ReadOnly _seenDialogs As New Dictionary(Of IntPtr, DateTime)
    ''' <summary>
    ''' One delegate is built once and reused for every EnumWindows call rather than created on each
    ''' sweep.
    ''' </summary>
    Private ReadOnly _enumProc As EnumWindowsProc
    Private _timer As Threading.Timer
    Private _ticking As Integer
    'true once the splash topmost was lowered to surface a dialog; the next restore must
    'bring it back on top
    Private _splashLowered As Boolean
    'per-sweep working state, set at the start of every Tick so the enum callback can use members instead of allocating a closure and new collections for each enumeration pass
    Private _scratchPids As HashSet(Of Integer)
    Private _scratchDialogs As List(Of IntPtr)

#Region "Win32"
    Private Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean
    Private Const SW_SHOWNORMAL As Integer = 1

    <DllImport("user32.dll")> Private Shared Function EnumWindows(proc As EnumWindowsProc, lParam As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef lpdwProcessId As UInteger) As UInteger
    End Function
    <DllImport("user32.dll")> Private Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Auto)> Private Shared Function GetClassName(hWnd As IntPtr, lpClassName As StringBuilder, nMaxCount As Integer) As Integer
    End Function
    <DllImport("user32.dll")> Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")> Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function
#End Region

    ''' <param name="getPids">Supplies the PIDs whose windows to sweep, checked every tick</param>
    Public Sub New(getPids As Func(Of IEnumerable(Of Integer)))
        _getPids = getPids
        _enumProc = New EnumWindowsProc(AddressOf EnumProc)
        'runs on thread-pool threads so Dispose never waits for an in-flight sweep
        _timer = New Threading.Timer(AddressOf Tick, Nothing, PollMs, PollMs)
    End Sub

    Private Sub Tick(state As Object)
        'a single sweep at a time; a callback that fires while one runs is skipped
        If Threading.Interlocked.Exchange(_ticking, 1) = 1 Then Return
        Try
            Dim pids = _getPids.Invoke()
            ' A null result from the PID source counts as no Word processes.
            _scratchPids = New HashSet(Of Integer)(If(pids, Enumerable.Empty(Of Integer)))
            _scratchDialogs = New List(Of IntPtr)

            'with no Word processes or no splash showing, nothing can be hidden behind the splash
            If _scratchPids.Count = 0 OrElse Not TalveFen.Splash.SplashIsShowing() Then
                ' Forgetting seen dialogs here makes the grace period start over the next time the
                ' splash shows.
                _seenDialogs.Clear()
                RestoreSplash()
                Return
            End If

            EnumWindows(_enumProc, IntPtr.Zero)

            'grace the dialogs that are new this sweep; surface one that overshoots, marking
            'it handled so it is surfaced only once
            Dim now = DateTime.UtcNow
            For Each dialog In _scratchDialogs
                If Not _seenDialogs.ContainsKey(dialog) Then
                    ' The first sighting only records the time. With 500 ms polling, a dialog
                    ' first seen at 0 ms is surfaced on the sweep at 1500 ms, unless sweeps were
                    ' skipped.
                    _seenDialogs(dialog) = now
                ElseIf _seenDialogs(dialog) <> DateTime.MaxValue _
                        AndAlso (now - _seenDialogs(dialog)).TotalMilliseconds >= SurfaceThresholdMs Then
                    SurfaceDialog(dialog)
                    ' MaxValue marks the dialog as handled, so the check above never surfaces it
                    ' again while it stays open.
                    _seenDialogs(dialog) = DateTime.MaxValue
                End If
            Next
            'forget dialogs that closed
            For Each dialog In _seenDialogs.Keys.Where(Function(k) Not _scratchDialogs.Contains(k)).ToList()
                _seenDialogs.Remove(dialog)
            Next

            'once no dialogs remain, put the splash back on top
            If _scratchDialogs.Count = 0 Then RestoreSplash()
        Catch ex As Exception
            Config.ReportError("WordDialogWatchdog - Tick", ex)
        Finally
            Threading.Interlocked.Exchange(_ticking, 0)
        End Try
    End Sub

    Private Function EnumProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean
        ' A failure on one window is swallowed so the enumeration goes on to the remaining
        ' windows.
        Try
            If Not IsWindowVisible(hWnd) Then Return True
            Dim pid As UInteger
            GetWindowThreadProcessId(hWnd, pid)
            If Not _scratchPids.Contains(CInt(pid)) Then Return True
            Dim cls As New StringBuilder(64)
            GetClassName(hWnd, cls, cls.Capacity)
            'Word's main window is not a dialog
            If cls.ToString() = "OpusApp" Then Return True
            _scratchDialogs.Add(hWnd)
        Catch
        End Try
        ' Returning True keeps EnumWindows going through every top-level window.
        Return True
    End Function

    Private Sub SurfaceDialog(hWnd As IntPtr)
        Try
            'lower the splash whether or not this raises the dialog; the restore puts it
            'back once the watchdog goes quiet
            If Not _splashLowered Then
                TalveFen.Splash.SplashSetTopmost(False)
                _splashLowered = True
            End If
            ' SW_SHOWNORMAL also restores a minimized dialog before it is brought forward.
            ShowWindow(hWnd, SW_SHOWNORMAL)
            SetForegroundWindow(hWnd)
        Catch ex As Exception
            Config.ReportError("WordDialogWatchdog - SurfaceDialog", ex)
        End Try
    End Sub

    Private Sub RestoreSplash()
        ' Topmost is only set back when this watchdog lowered it.
        If Not _splashLowered Then Return
        Try
            TalveFen.Splash.SplashSetTopmost(True)
        Catch
        End Try
        ' The flag is cleared even if setting topmost failed, so a failed restore is not retried.
        _splashLowered = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dim t = _timer
            _timer = Nothing
            If t IsNot Nothing Then t.Dispose()
            ' Disposing restores the splash, so it is not left lowered when the watchdog stops.
            RestoreSplash()
        Catch
        End Try
    End Sub
End Class
