' Periodically samples the current process's memory, handle, GDI and User object counts and
' appends each sample to a daily log file. DoMemCheck compares a MemCheckResults snapshot against
' fixed limits. Crossing 80% of any limit starts a one-time full memory dump on a
' BackgroundWorker, which uploads it by FTP and raises RaiseTicket. Crossing a full limit sends a
' report and, at most once an hour, asks the user whether to restart, raising RestartIxmenex on
' OK. DoGdiCensusCheck separately reports GDI growth past each of two levels once, attaching
' per-form control counts and the OpenFormsProvider text.
Imports System.ComponentModel
Imports DAL
Imports DAL.Models

Public Class MemWatcher
  Public Delegate Sub RaiseTicketEventHandler(subject As String, body As String)
  Public Event RestartIxmenex() ' have to raise it in the form that instantiated this object
  Public Event RaiseTicket As RaiseTicketEventHandler
  Public Property ErrorSender As ErrorReporter.ErrorReporter
  ''' <summary>
  ''' MemCheckResults measures uptime from this value, so the owner may assign an earlier start time
  ''' before the first check.
  ''' </summary>
  Public Property LoadTime As Date = Now
  Public Property OpenFormsProvider As Func(Of String) 'provides the block of open-forms text for reports

  ''' <summary>
  ''' errSender receives every report and error, so it is needed before any check runs; the user
  ''' name only appears in the dump ticket.
  ''' </summary>
  Public Sub New(userName As String, errSender As ErrorReporter.ErrorReporter)
    ErrorSender = errSender
    _userName = userName
  End Sub

  ' --- Diagnostics & Thresholds ---
  Private Const GR_GDIOBJECTS As Integer = 0
  ''' <summary>
  ''' Together with GR_GDIOBJECTS, these are the uiFlags values for GetGuiResources: 0 counts GDI
  ''' objects and 1 counts User objects.
  ''' </summary>
  Private Const GR_USEROBJECTS As Integer = 1
  ''' <summary>
  ''' 1 GiB (1073741824 bytes); at the 0.8 dump fraction a dump triggers above about 858993459
  ''' bytes.
  ''' </summary>
  Private Const PrivateMemoryThreshold As Long = 1024 * 1024 * 1024

  ''' <summary>
  ''' About 921.6 MiB; the dump trigger is 80% of this, about 773094114 bytes.
  ''' </summary>
  Private Const WorkingSetThreshold As Long = 966367642
  Private Const EnvWorkingSetThreshold As Long = 966367642


  ''' <summary>
  ''' 512 MiB of managed heap; the dump trigger is about 409.6 MiB.
  ''' </summary>
  Private Const ManagedMemoryThreshold As Long = 512 * 1024 * 1024
  ''' <summary>
  ''' At 0.8 a dump triggers above 8000 handles or 4000 GDI objects; GdiCountThreshold is also the
  ''' first GDI census level.
  ''' </summary>
  Private Const HandleCountThreshold As Integer = 10000
  Private Const GdiCountThreshold As Integer = 5000
  Private Const DumpThreshold As Double = 0.8 ' Drop dump if above this fraction
  ' --- Rate Limiting for User Warnings ---
  Private _dumpDropped As Boolean
  ''' <summary>
  ''' Starts as Date.MinValue, so the first over-limit check warns immediately; after that, warnings
  ''' are at least _minWarningInterval apart.
  ''' </summary>
  Private _userWarnedDate As Date
  Private ReadOnly _minWarningInterval As New TimeSpan(1, 0, 0) ' 1 hour
  Private ReadOnly _userName As String
  Private _isFirstCheck As Boolean = True

  ''' <summary>
  ''' Values are captured once in the constructor, but uptime is recomputed on every call, so
  ''' ToString and UptimeStr show the time of the call rather than the time of the sample.
  ''' </summary>
  Private Class MemCheckResults
    Public Property PrivateMemory As Long
    Public Property WorkingSet As Long
    Public Property EnvWorkingSet As Long
    Public Property ManagedMemory As Long
    Public Property HandleCount As Integer
    Public Property GdiCount As Integer
    Public Property UserCount As Integer
    Public Property Gen2Collections As Integer
    Private ReadOnly _loadTime As Date
    Private Function UpTime() As TimeSpan
      Return Now.Subtract(_loadTime)
    End Function
    Public Function UptimeStr() As String
      Return $"{UpTime().TotalHours:F1}h"
    End Function
    Public Overrides Function ToString() As String
      Return $"Uptime (h): {UpTime().TotalHours,5:F1}, " &
                                 $"Private Memory: {FileUtils.BytesToString(PrivateMemory),8}, " &
                                 $"Working Set: {FileUtils.BytesToString(WorkingSet),8}, " &
                                 $"Env Working Set: {FileUtils.BytesToString(EnvWorkingSet),8}, " &
                                 $"Managed Memory: {FileUtils.BytesToString(ManagedMemory),8}, " &
                                 $"Gen 2 Collections: {Gen2Collections,5}, " &
                                $"Handles: {HandleCount,5}, " &
                                 $"Gdi Objects: {GdiCount,5}, " &
                                 $"User Objects: {UserCount,5}"
    End Function
    Public Sub New(loadTime As Date)
      _loadTime = loadTime
      Using curProc = Process.GetCurrentProcess
        PrivateMemory = curProc.PrivateMemorySize64
        WorkingSet = curProc.WorkingSet64
        EnvWorkingSet = Environment.WorkingSet

        ' False returns the current estimate without waiting for a collection, which keeps each
        ' sample cheap.
        ManagedMemory = GC.GetTotalMemory(False)
        HandleCount = curProc.HandleCount
        ' Either count is 0 when GetGuiResources cannot be read, so the GDI comparisons then stay
        ' false.
        GdiCount = GetGuiResources(curProc.Handle, GR_GDIOBJECTS)
        UserCount = GetGuiResources(curProc.Handle, GR_USEROBJECTS)
      End Using
      ' Cumulative count of generation-2 collections since the process started, not a count per
      ' interval.
      Gen2Collections = GC.CollectionCount(2)

    End Sub
  End Class

  'run on timer
  Public Sub DoMemCheck()
    ' Marks each app run in the daily log on the first call only.
    If _isFirstCheck Then
      LogToFile($"App started {Now:s}")
      _isFirstCheck = False
    End If
    Dim memCheckRes = New MemCheckResults(LoadTime)
    ' Log current memory status
    LogToFile(memCheckRes.ToString)

    ' Check memory against the dump fraction of the thresholds and drop dump (whether we warn or not)
    If (
      (
      memCheckRes.WorkingSet > WorkingSetThreshold * DumpThreshold OrElse
          memCheckRes.PrivateMemory > PrivateMemoryThreshold * DumpThreshold OrElse
          memCheckRes.EnvWorkingSet > EnvWorkingSetThreshold * DumpThreshold OrElse
          memCheckRes.ManagedMemory > ManagedMemoryThreshold * DumpThreshold OrElse
          memCheckRes.HandleCount > HandleCountThreshold * DumpThreshold) OrElse
          memCheckRes.GdiCount > GdiCountThreshold * DumpThreshold) AndAlso Not _dumpDropped Then
      ' Set before the attempt, so at most one dump is ever requested per watcher, even if it
      ' fails. Example: a working set of 800000000 bytes exceeds 773094113.6 and triggers this
      ' once.
      _dumpDropped = True
      ' This catch only sees errors raised while starting the worker; errors inside the dump work
      ' arrive in _bwMiniDump_RunWorkerCompleted.
      Try
        CreateAndPostMiniDump(memCheckRes)
        LogToFile("Mini dump created successfully.")
      Catch ex As Exception
        LogToFile($"Error creating mini dump: {ex.Message}{vbCrLf}{ex.StackTrace}")
        ErrorSender.SendError("Failed to create mini dump.", ex, Nothing)
      End Try
    End If

    ' True when any metric is strictly above its full limit; a value exactly equal to a limit does
    ' not warn.
    Dim memWarn = Not (memCheckRes.WorkingSet <= WorkingSetThreshold AndAlso
                  memCheckRes.PrivateMemory <= PrivateMemoryThreshold AndAlso
                  memCheckRes.EnvWorkingSet <= EnvWorkingSetThreshold AndAlso
                  memCheckRes.ManagedMemory <= ManagedMemoryThreshold AndAlso
                  memCheckRes.HandleCount <= HandleCountThreshold) OrElse
               memCheckRes.GdiCount > GdiCountThreshold

    ' Warn user if memory is high and last warning was more than 1 hour ago
    If (Now - _userWarnedDate >= _minWarningInterval AndAlso memWarn) Then
      ' Updated before warning, so the hour is counted from this moment whatever the user answers.
      _userWarnedDate = Now
      LogToFile("User warned about high memory usage.")
      DoWarnUser(memCheckRes)
    End If
  End Sub

  ''' <summary>
  ''' Uses a fresh Process object so DoGdiCensusCheck can read one count without building a full
  ''' MemCheckResults.
  ''' </summary>
  Private Shared Function GuiResourceCount(flag As Integer) As Integer
    Using curProc = Process.GetCurrentProcess
      Return GetGuiResources(curProc.Handle, flag)
    End Using
  End Function

  ''' <summary>
  ''' 0 when the count cannot be read, as where user32 has no GetGuiResources (Mono).
  ''' </summary>
  Private Shared Function GetGuiResources(hProcess As IntPtr, uiFlags As Integer) As Integer
    Try
      Return GetGuiResourcesUser32(hProcess, uiFlags)
    Catch
      Return 0
    End Try
  End Function

  <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="GetGuiResources", SetLastError:=True)>
  Private Shared Function GetGuiResourcesUser32(ByVal hProcess As IntPtr, ByVal uiFlags As Integer) _
  As Integer
  End Function

  ''' <summary>
  ''' Ranks open forms by their total nested control count and returns the eight largest as
  ''' Name=count, so the text names forms, not control types. Any failure during enumeration returns
  ''' a message instead.
  ''' </summary>
  Private Shared Function GetControlCensus() As String 'expensive to run
    Try
      Dim topTypes = Application.OpenForms.Cast(Of Form) _
                         .Select(Function(f) New With {.Name = f.Name, .Count = CountControls(f)}) _
                         .OrderByDescending(Function(x) x.Count) _
                         .Take(8) _
                         .Select(Function(x) $"{x.Name}={x.Count}")
      Return "Controls: " & String.Join(", ", topTypes)
    Catch ex As Exception
      Return $"Control census unavailable: {ex.Message}"
    End Try
  End Function

  ''' <summary>
  ''' Counts every descendant but not c itself: a form holding a panel with three buttons gives 1 +
  ''' 3 = 4.
  ''' </summary>
  Private Shared Function CountControls(c As Control) As Integer
    Dim total = c.Controls.Count
    For Each child As Control In c.Controls
      total += CountControls(child)
    Next
    Return total
  End Function

  ''' <summary>
  ''' Never throws: a missing provider or an exception from it becomes the returned text.
  ''' </summary>
  Private Function GetOpenForms() As String 'fast
    If OpenFormsProvider Is Nothing Then Return "No forms provider"
    Try
     Return OpenFormsProvider.Invoke()
    Catch ex As Exception
      Return $"Open forms unavailable: {ex.Message}"
    End Try
    
  End Function
  ' --- GDI Census Peak Tracking ---
  Private ReadOnly _gdiCensusThresholds As Integer() = {GdiCountThreshold, 8000}
  ''' <summary>
  ''' Index of the next census level still to report; once it passes the last level the check does
  ''' nothing.
  ''' </summary>
  Private _gdiCensusNextIdx As Integer = 0
  Public Sub DoGdiCensusCheck()
    If _gdiCensusNextIdx >= _gdiCensusThresholds.Length Then Return
    Dim gdiCount = GuiResourceCount(GR_GDIOBJECTS)
    Dim threshold = _gdiCensusThresholds(_gdiCensusNextIdx)
    If gdiCount < threshold Then Return
    ' Skips levels already exceeded, so one report covers the highest level crossed. Example: at
    ' index 0 with 8500 objects the loop moves to index 1, the report names 8000 and the index
    ' becomes 2. With 6000 objects it reports 5000 and then waits for 8000.
    Do While _gdiCensusNextIdx < _gdiCensusThresholds.Length - 1 AndAlso gdiCount >= _gdiCensusThresholds(_gdiCensusNextIdx + 1)
      _gdiCensusNextIdx += 1
    Loop
    threshold = _gdiCensusThresholds(_gdiCensusNextIdx)
    _gdiCensusNextIdx += 1

    Dim openForms As String = GetOpenForms()
    LogToFile($"GDI census: {gdiCount} objects crossed {threshold}.{vbCrLf}{openForms}")
    ErrorSender.SendMessage($"MemWatcher - GDI census {threshold}", _
                            {$"Gdi Objects: {gdiCount}",
                             $"User Objects: {GuiResourceCount(GR_USEROBJECTS)}",
                             GetControlCensus(), openForms}, 3)
  End Sub


  ''' <summary>
  ''' The report is sent before the modal OK/Cancel dialog, so it goes out whatever the user
  ''' chooses; only OK raises RestartIxmenex.
  ''' </summary>
  Private Sub DoWarnUser(memCheckRes As MemCheckResults)
    Dim message = _
      $"Memory usage is high ({FileUtils.BytesToString(memCheckRes.WorkingSet)}).{vbCrLf}" &
      $"Please consider restarting Ixmenex to prevent crashes.{vbCrLf}{vbCrLf}" &
      "Restart now?"

    ' Send error reports
    ErrorSender.SendMessage("MemWatcher - high memory usage",
                            {$"Working Set: {FileUtils.BytesToString(memCheckRes.WorkingSet)}",
                            $"Private Memory: {FileUtils.BytesToString(memCheckRes.PrivateMemory)}",
                            $"Env Working Set: {FileUtils.BytesToString(memCheckRes.EnvWorkingSet)}",
                             $"Managed Memory: {FileUtils.BytesToString(memCheckRes.ManagedMemory)}",
                             $"Handles: {memCheckRes.HandleCount}",
                             $"Gdi Objects: {memCheckRes.GdiCount}",
                             $"User Objects: {memCheckRes.UserCount}",
                             $"Gen 2 Collections: {memCheckRes.Gen2Collections}",
                             $"Uptime: {memCheckRes.UptimeStr}",
                             GetControlCensus(),
                             GetOpenForms()},
                            3)

    If RaldaRix.OkCancelMsg(message, "Ixmenex Memory Warning") = MsgBoxResult.Ok Then
      RaiseEvent RestartIxmenex()
    End If
  End Sub

  ''' <summary>
  ''' The file is named by local date, while each line carries the time from
  ''' MyDateAndTime.GetServerTime. Failures are swallowed so logging never interrupts a check.
  ''' </summary>
  Private Sub LogToFile(msg As String)
    Try
      Dim fn = FileUtils.GetSpecialDir(FileUtils.SpecialDirs.Logs, $"{Now:yyyyMMdd} MemWatcher.txt")
      Using w As IO.StreamWriter = IO.File.AppendText(fn)
        w.WriteLine($"{MyDateAndTime.GetServerTime:s} {msg}")
      End Using
    Catch
      ' Ignore logging errors
    End Try
  End Sub

  Private WithEvents _bwMiniDump As New BackgroundWorker

  Private Sub CreateAndPostMiniDump(mcr As MemCheckResults)
    ' A request arriving while a dump is still running is dropped rather than queued.
    If _bwMiniDump.IsBusy Then Return
    _bwMiniDump.RunWorkerAsync(mcr)
End Sub


  Private Sub _bwMiniDump_DoWork(sender As Object, e As DoWorkEventArgs) Handles _bwMiniDump.DoWork
    Dim mcr As MemCheckResults = DirectCast(e.Argument, MemCheckResults)
    ' Builds a ticket whose subject is the dump file name without extension, with the size, upload
    ' outcome and snapshot text in the body. This runs on the worker thread, so RaiseTicket
    ' handlers run there too.
    Dim postDump = Sub(gfn As String, outcome As String)
                     Dim sysSs = SystemSettings.GetCachedSystemSettings(10)
                     Dim ticketName As String = IO.Path.GetFileNameWithoutExtension(gfn)
                     Dim msg = $"Mini dump created in response to high memory usage.{vbCrLf}" &
                                 $"Compressed filename: {gfn}{vbCrLf}" &
                                 $"Compressed Size: {FileUtils.BytesToString(New IO.FileInfo(gfn).Length)} - {outcome}{vbCrLf}{vbCrLf}" &
                                 $"Practice: {sysSs.PracticeName}{vbCrLf}" &
                                 $"Machine: {Environment.MachineName}{vbCrLf}" &
                                 $"User: {_userName}{vbCrLf}" &
                                 $"Version: {Application.ProductVersion}{vbCrLf}{vbCrLf}" &
                                  $"MemCheckResults:{vbCrLf}" &
                                $"{mcr}{vbCrLf}{vbCrLf}" &
                                 $"Please assign to Bug/Urgent."
                     RaiseEvent RaiseTicket(ticketName, msg)
                   End Sub
    ' If this throws, the upload and ticket are skipped and the exception surfaces as e.Error in
    ' RunWorkerCompleted.
    Dim dumpPath As String = FileUtils.GenerateFullMemoryDump(True)

    Dim ftpOutcome As String
    ' An upload failure does not stop the ticket; its outcome text gives the local dump path
    ' instead.
    Try
      'FTP can take a LONG time so better not to block the ErrorSender.
      Dim ftp As New FtpTransfer
      ftp.UploadToIxmenex(dumpPath)
      ftpOutcome = "uploaded to FTP."
    Catch ex As Exception
      LogToFile($"Mini dump FTP upload failed: {ex.Message}")
      ftpOutcome = $"FTP upload FAILED ({ex.Message}). Dump retained on the machine at {dumpPath}."
    End Try
    postDump(dumpPath, ftpOutcome)
  End Sub

  Private Sub _bwMiniDump_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles _bwMiniDump.RunWorkerCompleted
    ' Exceptions thrown in DoWork arrive here and are reported through ErrorSender.
    If e.Error IsNot Nothing Then
      ErrorSender.SendError(e.Error, Nothing, 3)
    End If
  End Sub
End Class
