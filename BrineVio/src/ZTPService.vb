' Runs a Windows service that repeatedly takes pending NeedsToPay records from the database and
' passes each to ZTPayments.ProcessVelbeDexPayment, and also runs daily jobs that queue scheduled
' and membership charges. Startup goes OnStart, StartZtp, AttemptStart and then InitZtp; a failed
' start is retried on a one-shot five-minute timer, and the process is ended after MaxTries
' failures. Once started, a five-second AsyncTimer drives CheckForItemsToProcessAsync. Each tick
' holds _semaphore, may hand over to the Updater, refreshes practice settings, runs the once-a-day
' work, and then processes pending records through ProcessPendingNtpsAsync, which merges
' overlapping requests into one run. Pause and stop wait while _isProcessingPendingNtps is set,
' and _throttleItems keeps card descriptors and record ids out of the pending query for three
' minutes.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports CRM
Imports DAL
Imports DAL.DatabaseUtils
Imports DAL.Models
Imports EmailSms
Imports EmailSms.Ses
Imports ErrorReporter
Imports Newtonsoft.Json
Imports PubnubSl
Imports Udp

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class ZTPService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Recreated on every successful InitZtp. Daily jobs and payment processing all go through this
    ''' one instance.
    ''' </summary>
    Dim _ztPayment As ZTPayments
    ''' <summary>
    ''' Main five-second work timer. It is created only outside debug mode, so code that uses it
    ''' must allow for Nothing.
    ''' </summary>
    Private _tmrZt As AsyncTimer
    ReadOnly _tmrZtpCheckInterval = New TimeSpan(0, 1, 0)
    ''' <summary>
    ''' Period of the auto-resetting email status poll started in InitEmailStatusProcessing.
    ''' </summary>
    ReadOnly _tmrEmailStatusCheckInterval = New TimeSpan(24, 0, 0) '24 hours
    WithEvents _myUpdater As Updater
    ''' <summary>
    ''' Set when the Updater raises ShutDownZt. It is consumed either by ApplyUpdateWhileNotStarted
    ''' or by the next tick that finds no payment in progress.
    ''' </summary>
    Dim _updateReady As Boolean = False
    Private _serviceStartTime As DateTime
    ''' <summary>
    ''' Used twice: as the limit on start attempts before FailFast, and as the batch size in
    ''' DoProcessPendingNtpsAsync.
    ''' </summary>
    Const MaxTries As Integer = 10
    ''' <summary>
    ''' Delay between failed start attempts. The retry timer is one-shot, so each retry has to be
    ''' re-armed explicitly.
    ''' </summary>
    ReadOnly _retryStartInterval As New TimeSpan(0, 5, 0)
    ''' <summary>
    ''' Counts start attempts since the process began. StartZtp does not reset it, so attempts after
    ''' OnContinue add to the earlier total.
    ''' </summary>
    Private _startAttempts As Integer = 0
    Private _tmrRetryStart As Timers.Timer
    ''' <summary>
    ''' Guards AttemptStart against being entered twice, for example by the retry timer firing while
    ''' an update-triggered attempt is still running.
    ''' </summary>
    Private _attemptingStart As Boolean
    Private _started As Boolean
    Private _stopReason As String = ""
    Private _restartAfterStop As Object = False
    ''' <summary>
    ''' Makes PrepareForStop run once, even though it is reached both from StopZtp and from the
    ''' OnStop that Me.Stop triggers.
    ''' </summary>
    Private _cleanedUp As Boolean = False
    Private _crmHost As Host
    Private _tmrEmailStatusCheck As Timers.Timer
    Private WithEvents _subSes As Subscription(Of SesItem)
    Private _srm As StripeResponseMonitor '30/10/2024
    Private ReadOnly _semaphore As New SemaphoreSlim(1, 1) 'to prevent CheckForItemsToProcess() from being re-entered before the current run has completed
    Private ReadOnly _processPendingNtpsLock As New SemaphoreSlim(1, 1) ' to coalesce multiple requests to the db to reset processing NTPs
    ''' <summary>
    ''' Number of processing requests refused while a run held _processPendingNtpsLock. Any non-zero
    ''' value makes the active run loop once more.
    ''' </summary>
    Private _pendingReRun As Integer = 0
    ''' <summary>
    ''' True for the whole of ProcessPendingNtpsAsync, including the reset step. IsProcessingPayment
    ''' reports it, and OnPause, PrepareForStop and the update check all wait on it.
    ''' </summary>
    Private _isProcessingPendingNtps As Boolean = False

    ''' <summary>
    ''' One throttle entry keyed by a descriptor string, holding the ids to exclude from GetNextNtp.
    ''' The three-minute window counts from construction only, so adding more ids never extends it.
    ''' </summary>
    Private Class ThrottleItem
        Public Property CardDescriptor As String
        Public Property NtpIds As List(Of Guid)
        ReadOnly _timeStamp As Date
        ReadOnly _minWaitOnCard As TimeSpan = New TimeSpan(0, 3, 0)

        Public Sub New(cd As String, ntpId As Guid)
            CardDescriptor = cd
            NtpIds = New List(Of Guid) From {ntpId}
            _timeStamp = Now
        End Sub

        ''' <summary>
        ''' Example: an entry created at 10:00:00 is still current at 10:02:59 and is old from just
        ''' after 10:03:00, when RemoveOldThrottleItems drops it.
        ''' </summary>
        Public Function IsOld() As Boolean
            Return _timeStamp < Now - _minWaitOnCard
        End Function

        ''' <summary>
        ''' Ignores duplicates, so the same record being parked repeatedly within the window adds
        ''' its id only once.
        ''' </summary>
        Public Sub AddNtpId(ntpId As Guid)
            If NtpIds.Contains(ntpId) Then Return
            NtpIds.Add(ntpId)
        End Sub
    End Class

    ''' <summary>
    ''' Both overloads forward to the shared logger, which writes to the event log and to the file
    ''' log.
    ''' </summary>
    Private Shared Sub AddToLog(msg As String, Optional type As EventLogEntryType = EventLogEntryType.Information)
        WriteToEventAndFileLogs(msg, type)
    End Sub

    Private Shared Sub AddToLog(msg As String, ex As Exception)
        WriteToEventAndFileLogs(msg, ex)
    End Sub

    ''' <summary>
    ''' InitZtp returns Retry for any exception. AttemptStart then decides whether to apply an
    ''' update, retry, or end the process.
    ''' </summary>
    Public Enum InitResults
        Success
        Retry
    End Enum

    ''' <summary>
    ''' Records the start time that CheckAndRestartAt3Am uses through UpTimeHours before starting
    ''' the init sequence.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        WriteToFileLog(NameOf(OnStart))
        _serviceStartTime = Now
        StartZtp()
    End Sub

    ''' <summary>
    ''' Hours since the last OnStart. The 3 AM restart needs more than four, so a service restarted
    ''' at 3:00 does not restart again in the same hour.
    ''' </summary>
    Private Function UpTimeHours() As Double
        Return (Now - _serviceStartTime).TotalHours
    End Function

    ''' <summary>
    ''' Blocks the pause request, polling every ten seconds, until no pending-payment run is active.
    ''' Each delay is logged.
    ''' </summary>
    Protected Overrides Sub OnPause()
        Do While IsProcessingPayment()
            Dim msg1 As String = "VelbeDex Service: attempt to pause service delayed at " & FormatLocalDateTime(Now) & ". Reason: Processing payment"
            ZTPayments.LogInVelbeDexTrials(Nothing, msg1, ZtMessageTypes.Service)
            AddToLog(msg1)
            Threading.Thread.Sleep(10000)
        Loop
        ' Disposing the work and retry timers stops new ticks. OnContinue rebuilds them through
        ' StartZtp.
        DisposeObjects(_tmrRetryStart, _tmrZt)
        Dim msg As String = "BrineVio manually paused at " & FormatLocalDateTime(Now)
        ZTPayments.LogInVelbeDexTrials(Nothing, msg, ZtMessageTypes.Service)
        AddToLog(msg)
    End Sub

    ''' <summary>
    ''' Resumes by rerunning the whole StartZtp sequence. Errors are only logged, so a failed resume
    ''' leaves the service paused.
    ''' </summary>
    Protected Overrides Sub OnContinue()
        Try
            Dim msg As String = "BrineVio resumed at " & FormatLocalDateTime(Now)
            ZTPayments.LogInVelbeDexTrials(Nothing, msg, ZtMessageTypes.Service)
            AddToLog(msg)
            StartZtp()
        Catch ex As Exception
            AddToLog(NameOf(OnContinue), ex)
        End Try
    End Sub

    ''' <summary>
    ''' The retry timer has to exist before the first AttemptStart, because both branches of
    ''' AttemptStart use _tmrRetryStart. Each call to this method creates a new retry timer.
    ''' </summary>
    Sub StartZtp()
        Dim initTmrRetryStart =
                Sub()
                    _tmrRetryStart = New Timers.Timer(_retryStartInterval.TotalMilliseconds)
                    With _tmrRetryStart
                        .AutoReset = False
                        AddHandler .Elapsed, AddressOf AttemptStart
                    End With
                End Sub

        ' Exception handling, error sending and the updater are set up before any database work,
        ' so that failures in the later steps can be reported and updates can still arrive.
        InitUnhandledExceptionHandling()
        InitErrorSender()
        InitUpdater()
        ' Create tables used to store saved data for failed updates
        CreateDbUpdateFailedTables()
        ' Builds the retry timer before the first attempt, which runs synchronously on this
        ' thread.
        initTmrRetryStart()
        AttemptStart()
    End Sub

    ''' <summary>
    ''' Created only once per process. On creation it reports any update that failed earlier.
    ''' </summary>
    Private Sub InitUpdater()
        If _myUpdater IsNot Nothing Then Return
        _myUpdater = New Updater
        _myUpdater.ReportFailedUpdate()
    End Sub


    ''' <summary>
    ''' Timer Elapsed signature adapter for the retry timer. It delegates to the parameterless
    ''' overload.
    ''' </summary>
    Private Sub AttemptStart(state As Object, e As System.Timers.ElapsedEventArgs)
        AttemptStart()
    End Sub

    Private Sub AttemptStart()
        ' Makes a re-entrant call a no-op. The Finally block clears the flag even when FailFast is
        ' not reached.
        If _attemptingStart Then Return
        _attemptingStart = True
        Try
            ' Example: with MaxTries = 10, failures 1 to 9 each re-arm the five-minute timer, and
            ' the tenth failure ends the process, roughly 45 minutes of waiting after the first
            ' attempt.
            _startAttempts += 1
            AddToLog($"Start attempt {_startAttempts} of {MaxTries}", EventLogEntryType.Information)
            Select Case InitZtp()
                Case InitResults.Success
                    _started = True
                    AddToLog($"Success starting ZT Service {GetZtVersion()} on '{My.Computer.Name}'")
                    ' The service is running, so no further retries are needed.
                    _tmrRetryStart.Dispose()

                Case InitResults.Retry
                    ' A pending update takes priority over counting towards MaxTries, because the
                    ' update may fix the cause of the failure.
                    If _updateReady Then
                        ApplyUpdateWhileNotStarted() 'use the update to try and fix whatever went wrong
                    ElseIf _startAttempts >= MaxTries Then
                        AddToLog($"Failed to start on '{My.Computer.Name}'. MaxTries exceeded.", EventLogEntryType.Error)
                        FailZtp("Max start tries exceeded")
                    Else
                        AddToLog($"Start attempt {_startAttempts} of {MaxTries} failed... Retrying in {_retryStartInterval.TotalMinutes} minute(s)", EventLogEntryType.Warning)
                        ' One-shot timer, AutoReset False, so exactly one more attempt follows
                        ' unless something stops it.
                        _tmrRetryStart.Start()
                    End If
            End Select

        Catch ex As Exception
            AddToLog(NameOf(AttemptStart), ex)
            FailZtp("AttemptStart Exception")
        Finally
            _attemptingStart = False
        End Try
    End Sub

    ''' <summary>
    ''' Environment.FailFast ends the process at once without running Finally blocks or OnStop, so
    ''' no backup tables are saved on this path.
    ''' </summary>
    Private Sub FailZtp(reason As String)
        Environment.FailFast(reason)
    End Sub

    ''' <summary>
    ''' Sets shared DatabaseUtils settings, so they apply to every later database call in the
    ''' process, not only to this service's calls.
    ''' </summary>
    Private Shared Sub InitSchemaTolerance()
        ' Some features — e.g. Membership, course pricing, Pcp2 — may exist in some
        ' practices but not others. At non-updated practices, a few workstations
        ' call this service, which reads the same shared database but doesn't
        ' receive the db updates that add new columns to it. Missing columns are
        ' skipped (logged and reported) rather than crashing. Don't manually add a
        ' missing column just to silence its warning — instead, if the feature is
        ' important, add the column to ApplyDbUpdates so every workstation picks it
        ' up. When tolerance kicks in, it means a practice's database is behind the
        ' service.
        DatabaseUtils.TolerateMissingColumns = True
        ' Each skipped column is logged as a warning and sent through ErrorSender. The reporter
        ' therefore relies on InitErrorSender having run first, which InitZtp ensures.
        DatabaseUtils.MissingColumnReporter = Sub(tableName, columnName)
                                                  Dim msg = $"Column {tableName}.{columnName} does not exist at this practice (workstations behind the service); the field was skipped. Add it to ApplyDbUpdates if the service needs it."
                                                  AddToLog(msg, EventLogEntryType.Warning)
                                                  ErrorSender.SendError("ZT Service - missing column", New MissingFieldException(msg))
                                              End Sub
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: database and error reporting first, then schema updates,
    ''' payments, background monitors, and finally the work timer, so no tick can start before
    ''' everything it uses exists. A failure at any step returns Retry, and the next attempt repeats
    ''' the earlier steps.
    ''' </summary>
    Function InitZtp() As InitResults
        Try
            InitialiseSldb()
            InitDsp()

            ' Opening and disposing a connection here checks the connection string early. Failures
            ' fall into the Catch below and give Retry.
            Using sqlCon As New SqlConnection(GetConnectionString)
                AddToLog($"Connected to database '{sqlCon.Database}'", EventLogEntryType.Information)
            End Using
            Properties.SlbeConnectionString = conSLDBConnectionString
            InitErrorSender()
            InitSchemaTolerance()
            InitSlEventsSrvc()
            InitUdp(Me)

            ApplyDbUpdates() 'important to run this before we init _ztPayments, which will init db rows if they don't exist
            ' Replaces any instance left by an earlier attempt, after ApplyDbUpdates has run.
            _ztPayment = New ZTPayments 'new copy of ztpayments on every run
            InitNistTimeChecker()
            InitEmailStatusProcessing()
            InitStripeResponseMonitor() '30/10/2024
            InitCrms()
            ' Started last, so the first tick sees every other component already initialised.
            InitTmrZt()
            Return InitResults.Success

        Catch ex As Exception
            AddToLog(NameOf(InitZtp), ex)
            ErrorSender?.SendError($"BrineVio failed to start on '{My.Computer.Name}' due to an exception", ex)
            Return InitResults.Retry
        End Try
    End Function

    ''' <summary>
    ''' In debug mode no timer is created, so work must be driven by calling
    ''' CheckForItemsToProcessAsync directly.
    ''' </summary>
    Private Sub InitTmrZt()
        If IsDebugMode() Then Return
        _tmrZt = New AsyncTimer(5000) '5 seconds 
        With _tmrZt
            .AddTickHandler(AddressOf CheckForItemsToProcessAsync)
            .Start()
        End With
    End Sub

    ''' <summary>
    ''' Stores the reason and the restart flag for OnStop to read, because Me.Stop reaches OnStop
    ''' through the service controller rather than directly.
    ''' </summary>
    Private Sub StopZtp(reason As String, Optional restartAfterStop As Boolean = False)
        _stopReason = reason
        _restartAfterStop = restartAfterStop
        PrepareForStop()
        Me.Stop()
    End Sub

    ''' <summary>
    ''' Waits for an active payment run, then stops timers, the CRM host and the UDP channel, and
    ''' writes the backup tables. The _cleanedUp flag keeps the second call from OnStop from
    ''' repeating this.
    ''' </summary>
    Private Sub PrepareForStop()
        If _cleanedUp Then Return
        _cleanedUp = True
        Dim waitStart As DateTime = Now
        ' Polls once a minute. Example: a run still active after 30 one-minute sleeps no longer
        ' holds the stop back, and shutdown proceeds.
        Do While IsProcessingPayment() AndAlso (Now - waitStart).TotalMinutes < 30
            AddToLog("Attempt to stop ZT Service delayed: Processing payment")
            Threading.Thread.Sleep(60000) 'wait at most for 30 minutes to avoid updates screwing up patients' payments
        Loop

        ' The work timer is stopped rather than disposed, and may be Nothing in debug mode.
        If _tmrZt IsNot Nothing Then _tmrZt.Stop()
        DisposeObjects(_tmrRetryStart, _tmrEmailStatusCheck)
        StopCrms()
        CloseUdp()
        SaveBackupTables()
    End Sub

    ''' <summary>
    ''' Runs for both Windows-initiated stops and StopZtp. A blank _stopReason marks the Windows
    ''' case in the log message.
    ''' </summary>
    Protected Overrides Sub OnStop()
        PrepareForStop()
        Dim msg As String = $"VelbeDex Service stopped. Reason: {If(String.IsNullOrWhiteSpace(_stopReason), "Windows request", _stopReason)}"
        AddToLog(msg)
        ' The service cannot start itself from inside OnStop, so a separate process does the
        ' restart once this one has stopped.
        If _restartAfterStop Then RestartViaExternalProcess()
    End Sub

    'Call Dispose on all objs in the array, ignoring Nothing items
    Private Sub DisposeObjects(ParamArray objs() As IDisposable)
        ' Nothing entries are skipped, so callers can pass fields that were never created.
        For Each item As IDisposable In objs
            If item Is Nothing Then Continue For
            item.Dispose()
        Next item
    End Sub

    ''' <summary>
    ''' Raised by the Updater when an update is waiting to install.
    ''' </summary>
    Private Sub MyUpdater_ShutDownZT() Handles _myUpdater.ShutDownZt
        _updateReady = True
        ' Applies the update at once only when startup has failed at least once and no attempt is
        ' running. Otherwise the flag is picked up by AttemptStart or by the next tick.
        If Not _started AndAlso Not _attemptingStart AndAlso _startAttempts > 0 Then ApplyUpdateWhileNotStarted()
    End Sub

    ''' <summary>
    ''' Requests a stop with the restart flag set, so OnStop launches the external restart.
    ''' </summary>
    Private Sub ReStartService()
        AddToLog("Restarting...")
        StopZtp("Restart requested", True)
    End Sub

    Private Sub RestartViaExternalProcess()
        Try
            AddToLog("Initiating self-restart via external process...")

            Const svcName As String = "VelbeDexService"
            ' cmd waits ten seconds without accepting key presses, then starts the service by
            ' name. The name matches the ServiceName set in InitializeComponent.
            Dim restartCommand = $"/C timeout /t 10 /nobreak > nul && net start ""{svcName}"""

            Dim psi As New ProcessStartInfo With {
                .FileName = "cmd.exe",
                .Arguments = restartCommand,
                .WindowStyle = ProcessWindowStyle.Hidden,
                .UseShellExecute = False,
                .CreateNoWindow = True
            }

            Process.Start(psi)
            AddToLog("External restart process initiated")
        Catch ex As Exception
            AddToLog($"Error starting external restart process: {ex.Message}", EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Stops any host left by an earlier init attempt before creating a new one, so retries do not
    ''' leave two hosts running.
    ''' </summary>
    Private Sub InitCrms()
        StopCrms()
        _crmHost = New Host
        _crmHost.Start()
    End Sub
    ''' <summary>
    ''' Only stops the host. The reference is kept and is replaced by the next InitCrms.
    ''' </summary>
    Private Sub StopCrms()
        If _crmHost Is Nothing Then Return
        _crmHost.Stop()
    End Sub
    ''' <summary>
    ''' Two sources feed email status updates: a 24-hour polling timer and a subscription that
    ''' delivers pushed items. Both are disposed first, so calling this again does not double them.
    ''' </summary>
    Public Sub InitEmailStatusProcessing()
        DisposeObjects(_tmrEmailStatusCheck, _subSes)
        _tmrEmailStatusCheck = New Timers.Timer(_tmrEmailStatusCheckInterval.TotalMilliseconds)
        With _tmrEmailStatusCheck
            .AutoReset = True
            AddHandler .Elapsed, AddressOf CheckEmailStatus
            .Start()
        End With
        _subSes = New Subscription(Of SesItem)
        _subSes.Init()
    End Sub

    ''' <summary>
    ''' Each poll builds a new client. Errors are reported and never propagate into the timer.
    ''' </summary>
    Private Shared Sub CheckEmailStatus()
        Try
            Dim sesClient As New EmailSms.Ses
            sesClient.CheckForAndApplyUpdates()
        Catch ex As Exception
            ErrorSender.SendError("ZtpService - CheckEmailStatus", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies one pushed status item. Errors are reported so a bad message does not break the
    ''' subscription handler.
    ''' </summary>
    Private Shared Sub SubSes_MessageReceived(item As SesItem) Handles _subSes.MessageReceived
        Try
            ApplyUpdate(item)
        Catch ex As Exception
            ErrorSender.SendError("ZtpService - SubSes_MessageReceived", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Skipped for practices whose version is not above the minimum. Once created, the monitor is
    ''' kept across later init attempts.
    ''' </summary>
    Private Sub InitStripeResponseMonitor()
        If Not VersionOkForSrm() Then Return
        'all due spztts added to ntp, so can init srm now
        Try
            If _srm Is Nothing Then _srm = New StripeResponseMonitor
        Catch ex As Exception
            ErrorSender.SendError("ZtpService - InitStripeResponseMonitor", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Compares the version in cached system settings with the fixed minimum through
    ''' VersionGreater.
    ''' </summary>
    Private Function VersionOkForSrm() As Boolean
        Dim minVersion = "3.2.0.157"
        Dim sst = SystemSettings.GetCachedSystemSettings()
        Dim practiceVersion = sst.UnpackedVersion
        Return VersionGreater(practiceVersion, minVersion)
    End Function

    ''' <summary>
    ''' Creates the in-memory tables that hold data saved from failed updates. Any exception is
    ''' written to the file log only, so startup continues.
    ''' </summary>
    Sub CreateDbUpdateFailedTables()
        Try
            createLedgerTable()
            createLedgerPaymentJunctionTable()
            createPaymentTable()
            NeedsToPayTableForApprovedDeclined()
            NeedsToPayTableForErroredRejected()
            createNeedsToPayTable()
        Catch ex As Exception
            WriteToFileLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Writes each table saved from failed updates to its own XML file. Each call has its own Try,
    ''' so one failure does not block the others.
    ''' </summary>
    Private Sub SaveBackupTables()
        SaveBackupTable("Payment")
        SaveBackupTable("LedgerPaymentJunctions")
        SaveBackupTable("Ledger")
        SaveBackupTable("NeedToPayApproved")
        SaveBackupTable("NeedToPayErrored")
        SaveBackupTable("NeedToPay")
    End Sub

    ''' <summary>
    ''' Empty tables are skipped, which leaves any file from an earlier stop in place. A non-empty
    ''' table replaces its file completely.
    ''' </summary>
    Private Sub SaveBackupTable(tableName As String)
        Try
            If Not Directory.Exists("C:\ZTDBUpdateFailed") Then Directory.CreateDirectory("C:\ZTDBUpdateFailed")
            Dim filePath As String = "C:\ZTDBUpdateFailed\" & tableName & ".xml"
            If DsDbupdateFailed.Tables(tableName).Rows.Count > 0 Then
                If File.Exists(filePath) Then File.Delete(filePath)
                DsDbupdateFailed.Tables(tableName).WriteXml(filePath)
            End If
        Catch ex As Exception
            WriteToFileLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Evaluated on every tick. During the 3 o'clock hour, the first tick after more than four
    ''' hours of uptime triggers a stop with restart.
    ''' </summary>
    Private Sub CheckAndRestartAt3Am()
        If Now.Hour = 3 AndAlso UpTimeHours() > 4 Then ReStartService()
    End Sub

    ''' <summary>
    ''' Runs at most once per calendar day, from 8:00 onwards because hours up to 7 return early.
    ''' Example: a tick at 7:59 does nothing, and the first tick at 8:00 or later runs the jobs.
    ''' </summary>
    Sub ProcessOnceADayItems()
        If checkingDate.Date = Now.Date Then Return
        ''4/8/2023 changed from 3am to 7am to avoid controversy 
        If Now.Hour <= 7 Then Return
        ' The date is recorded before the jobs run, so a job that throws is not retried later the
        ' same day.
        checkingDate = Now.Date
        CheckForSpztDue()
        CheckForMembershipDue()
        CheckRenvodex()
        _ztPayment.CheckForAutoBills()
    End Sub

    ''' <summary>
    ''' Errors are reported and swallowed so the remaining daily jobs still run.
    ''' </summary>
    Private Sub CheckRenvodex()
        Try
            Dim ps As New ClsRenvodex
            ps.CheckForPayments()
        Catch ex As Exception
            ErrorSender.SendError("ZTPService - CheckRenvodex", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Covers the entire pending-record run, not only the time spent charging.
    ''' </summary>
    Private Function IsProcessingPayment() As Boolean
        Return _isProcessingPendingNtps
    End Function

    ''' <summary>
    ''' Sets the status and detail and saves immediately, so each state change is persisted on its
    ''' own.
    ''' </summary>
    Private Shared Sub SetNtpStatus(ntp As NeedsToPay, status As NeedsToPay.Statuses, detailedStatus As String)
        With ntp
            .SetStatus(status)
            .DetailedStatus = detailedStatus
            .Save()
        End With
    End Sub

    Private ReadOnly _minWaitForRetry As New TimeSpan(0, 3, 0)
    ReadOnly _throttleItems As New List(Of ThrottleItem)
    ''' <summary>
    ''' Builds the filter for the next eligible record: Pending, under the attempt limit, not
    ''' throttled, last attempted more than three minutes ago by server time, and either due for
    ''' retry or never scheduled, with 1900-01-01 as the unscheduled value.
    ''' </summary>
    Private Function GetNextNtp() As NeedsToPay
        Dim where As New WhereElements
        With where
            .Add("Status = 'Pending'")
            .Add($"NoOfAttempts < {ZTMaximumAttempts}") 'changed from = when shifted the > logic in DoProcessPendingNtps to here 28/12/2020
            ' Expired throttle entries are removed before their ids are read, so records leave the
            ' exclusion list as soon as the three minutes pass.
            RemoveOldThrottleItems()
            Dim excludeNtps = GetThrottledNtpIds()
            ' The throttle list changes between calls, so this exclusion is rebuilt for every
            ' record fetched.
            If excludeNtps.Any Then .Add(CreateWhereInClause("NeedsToPayID", excludeNtps, True))
            Dim date1 = ToSqlQueryDate(MyDateAndTime.GetServerTime - _minWaitForRetry)
            .Add($"LastAttemptOn < {date1}")
            Dim date2 = ToSqlQueryDate(MyDateAndTime.GetServerTime)
            .Add($"(ZtNextRetryAt <= {date2} OR ZtNextRetryAt = '1900-01-01')")
        End With
        ' The filter and both statuses go to GetOneWithStatus, with results ordered by the Date
        ' column.
        Return NeedsToPay.GetOneWithStatus(NeedsToPay.Statuses.Pending, NeedsToPay.Statuses.Processing, where.GetWhereClause(True), OrderBy:="Date")
    End Function

    ''' <summary>
    ''' Collects the ids from every current throttle entry, whether it was parked for card reuse or
    ''' after an exception.
    ''' </summary>
    Private Function GetThrottledNtpIds() As List(Of Guid)
        'get ntpids for each throttleItem created in the last few minutes
        Dim lst As New List(Of Guid)
        _throttleItems.ForEach(Sub(ti) lst.AddRange(ti.NtpIds))
        Return lst.Distinct.ToList 'remove any dups
    End Function

    ''' <summary>
    ''' If this card entry has been used recently, then parking its associated ntpId 
    ''' on the same throttleItem as the previously used card delays the next payment 
    ''' attempt, to reduce the possibility that the bank might see the subsequent
    ''' card transaction as a Duplicate.
    ''' If this card hasn't been used recently, 
    ''' then adding a throttleItem to the list allows subsequent ntps to use the same card.
    ''' </summary>
    Private Function CardRecentlyUsed(ntp As NeedsToPay) As Boolean
        ' The first record using a card starts a three-minute window. Later records on the same
        ' card in that window are parked on the same entry and excluded until the entry expires.
        Try
            RemoveOldThrottleItems()
            Dim cardDescriptor As String = GetCardDescriptor(ntp)
            ' A record with no usable descriptor is never throttled.
            If String.IsNullOrWhiteSpace(cardDescriptor) Then Return False
            Dim existingItem = _throttleItems.FirstOrDefault(Function(ti1) ti1.CardDescriptor = cardDescriptor)
            If existingItem Is Nothing Then
                _throttleItems.Add(New ThrottleItem(cardDescriptor, ntp.NeedstoPayID))
                Return False
            Else
                existingItem.AddNtpId(ntp.NeedstoPayID)
                Return True
            End If
        Catch ex As Exception
            ErrorSender.SendError("ZTPService - CardRecentlyUsed", ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds a descriptor of the last four digits plus expiry, so the same card matches across
    ''' records. Each account type reads the card from a different place, and unknown types or
    ''' missing data give Nothing.
    ''' </summary>
    Public Function GetCardDescriptor(ntp As NeedsToPay) As String
        Dim ba = ntp.BankAccount()
        Dim pat = ntp.Patient() 'before fix, on the thurday the ntp were changed to eway from bank but the patients were allocated a bank account Number (ccNumber) but no bank account id (EwayToken}
        Select Case ba.AccountType
            Case "Bank"
                If String.IsNullOrWhiteSpace(ntp.CCNumber) Then Return Nothing
                Dim m As Integer
                ' Unparsable expiry fields give Nothing rather than throwing, so throttling is
                ' skipped for that record.
                If Not Integer.TryParse(ntp.CCExpiryMonth, m) Then Return Nothing
                Dim y As Integer
                If Not Integer.TryParse(ntp.CCExpiryYear, y) Then Return Nothing
                '6/4/2024 crashing on unable to retrieve credit card (new info in expiry card field)
                Return FormatCardDescriptor(ntp.CCNumber, m, y)

            Case "stripe"
                Dim stripeSettings = PatientStripeSettings.GetOne(ntp.PatientID, ntp.ZTPaymentAccount)
                If stripeSettings.Card Is Nothing Then Return Nothing
                With stripeSettings.Card
                    Return FormatCardDescriptor(.Number, .ExpMonth, .ExpYear)
                End With
            ' When the patient has a token but no cached card details, they are fetched once and
            ' saved on the patient, so later calls read the stored copy.
            Case "eWay"
                If String.IsNullOrWhiteSpace(pat.eWayToken) Then Return Nothing
                If String.IsNullOrEmpty(pat.EwaySettings) Then UpdateEwaySettings(pat, ba)
                If String.IsNullOrEmpty(pat.EwaySettings) Then Return Nothing
                Dim cd = JsonConvert.DeserializeObject(Of eWayTokenAPI.CardDetails)(pat.EwaySettings)
                Return FormatCardDescriptor(cd.Number, cd.ExpiryMonth, cd.ExpiryYear)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Does nothing if the customer query fails. The caller then finds the settings still empty and
    ''' returns Nothing.
    ''' </summary>
    Private Sub UpdateEwaySettings(pat As Patient, account As BankAccount)
        Dim tokenApi As New eWayTokenAPI.Token(conSLDBConnectionString)
        Dim qc = tokenApi.QueryCustomer(pat.PatientID, account.BankAccountID)
        If Not qc.Success Then Return
        Dim cardDetails = qc.CardDetails
        pat.EwaySettings = JsonConvert.SerializeObject(cardDetails)
        pat.Save()
    End Sub

    ''' <summary>
    ''' Example: number " 4111111111111234 ", month 3, year 27 gives "1234 03/2027". Numbers shorter
    ''' than four characters after trimming give Nothing.
    ''' </summary>
    Private Function FormatCardDescriptor(cardNumber As String, expiryMonth As Integer, expiryYear As Integer)
        If String.IsNullOrWhiteSpace(cardNumber) OrElse cardNumber.Trim.Length < 4 Then Return Nothing
        ' Two-digit years are moved into the 2000s so that both formats of the same card produce
        ' the same descriptor.
        If expiryYear < 2000 Then expiryYear += 2000
        Dim lastFour = cardNumber.Trim.Substring(cardNumber.Trim.Length - 4)

        Return $"{lastFour} {expiryMonth:D2}/{expiryYear:D2}"
    End Function

    ''' <summary>
    ''' Called before every read of the list, so expired entries never affect a decision.
    ''' </summary>
    Private Sub RemoveOldThrottleItems()
        _throttleItems.RemoveAll(Function(ti) ti.IsOld)
    End Sub

    ''' <summary>
    ''' Scheduled items that are due and have no linked record are queued. Linking each one, or
    ''' saving its validation error, keeps it out of tomorrow's query.
    ''' </summary>
    Private Sub CheckForSpztDue()
        Try
            ' An all-zero NeedsToPayID counts the same as Null, meaning not yet queued.
            Dim spzts = ObjectCrud(Of Spzt).GetList("(NeedsToPayID IS Null OR NeedsToPayID = '00000000-0000-0000-0000-000000000000') AND PaymentDate <= GetDate() AND (Error IS NULL OR Error = '')", "PaymentDate")
            Dim validSpzts As New List(Of Spzt)
            spzts.ForEach(Sub(item)
                              ' Validate fills Error. Items with an error are saved so the Error
                              ' filter excludes them next time.
                              item.Validate()
                              If item.Error Is Nothing Then
                                  validSpzts.Add(item)
                              Else
                                  item.Save()
                                  ' Items rejected only as too old are saved silently. Any other
                                  ' error also creates a departure stop for the patient.
                                  Dim tooOld = item.Error.Contains("is too old")
                                  If Not tooOld Then
                                      Dim spztPcp = Pcp.GetOneByIds(item.PCPID, item.PatientID)
                                      Dim msg = $"Scheduled-Pay VelbeDex Item Skipped for {spztPcp?.GetDescription}: {item.Error}"
                                      ZTPayments.CreateDepartureStop(item.PatientID, msg)
                                  End If
                              End If
                          End Sub)

            ' Each valid item is linked to the record id returned by AddSpztToNeedToPay and saved,
            ' which marks it as queued.
            For Each validSpzt In validSpzts
                Dim ntpid = _ztPayment.AddSpztToNeedToPay(validSpzt)
                validSpzt.NeedsToPayID = ntpid
                validSpzt.Save()
            Next
        Catch ex As Exception
            ErrorSender.SendError("ZTPService - InitialiseScheduledZTPayment", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Combines program-level and patient-level memberships due today or earlier. Invalid ones
    ''' raise a departure stop and keep their date, so they come up again the next day. Valid ones
    ''' are queued and then advanced by one period.
    ''' </summary>
    Sub CheckForMembershipDue()
        Try
            Dim pcpmemberships = GetPcpMembershipDue()
            Dim patientMemberships = GetPatientMembershipsDue()
            Dim memberships As New List(Of Membership)
            memberships.AddRange(pcpmemberships)
            memberships.AddRange(patientMemberships)

            ' Except removes the valid instances from the combined list, leaving only the invalid
            ' ones.
            Dim validMemberships = memberships.Where(Function(m) m.IsValid).ToList()
            Dim invalidMemberships = memberships.Except(validMemberships).ToList()
            invalidMemberships.ForEach(Sub(m)
                                           Dim errors = m.GetErrors()
                                           Dim msg = $"Unable to process membership: {String.Join("; ", errors)}"
                                           ZTPayments.CreateDepartureStop(m.PatientId, msg)
                                       End Sub)
            ' Queueing comes before advancing the date. Because of that order, if queueing throws,
            ' the date is left unchanged and the membership is picked up the next day.
            validMemberships.ForEach(Sub(m)
                                         AddToNtp(m)
                                         UpdateNextPaymentDate(m)
                                     End Sub)

        Catch ex As Exception
            ErrorSender.SendError("ZTPService - CheckForMembershipDue2", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Due rows are those whose next pay date is before tomorrow, on an uncancelled Membership
    ''' program whose start to end period covers today. A query failure returns an empty list, so
    ''' patient-level memberships can still be processed.
    ''' </summary>
    Private Function GetPcpMembershipDue() As List(Of Membership)
        Try
            Dim dtMemberships As New DataTable
            Using conn As New SqlClient.SqlConnection(GetConnectionString())
                Const sqlPcp As String = "SELECT PatientsCareProgramID, PatientID, ZTPaymentAccount as BankAccountID, MembershipFee, MembershipFrequency, MembershipNextPayDate" &
                                      " FROM PatientsCarePrograms as pcp Inner Join paymentclass as pc on pcp.PaymentClassID = pc.PaymentClassID" &
                                      " WHERE MembershipNextPayDate < @Tomorrow AND pc.Name = 'Membership' AND Cancelled = 0" &
                                      " AND StartDate < @Tomorrow AND EndDate >= @Today"

                Dim daPcp As New SqlClient.SqlDataAdapter(sqlPcp, conn)
                daPcp.SelectCommand.Parameters.Add("@Today", SqlDbType.DateTime).Value = Now.Date
                daPcp.SelectCommand.Parameters.Add("@Tomorrow", SqlDbType.DateTime).Value = Now.Date.AddDays(1)
                daPcp.Fill(dtMemberships)
            End Using
            ' Each row keeps its PatientsCareProgramID, and UpdateNextPaymentDate uses that id to
            ' choose the program table.
            Return (From drPcp As DataRow In dtMemberships.Rows
                    Select New Membership(drPcp, drPcp("PatientsCareProgramID"))).ToList()
        Catch ex As Exception
            ErrorSender.SendError("ZTPService - GetPcpsDue", ex)
            Return New List(Of Membership)
        End Try
    End Function

    ''' <summary>
    ''' Patient-level memberships are excluded when the patient also has an active Membership
    ''' program today, so the same patient is not billed at both levels.
    ''' </summary>
    Private Function GetPatientMembershipsDue() As List(Of Membership)
        Try
            Const sqlPatient As String = "SELECT PatientID, ZTPaymentAccount as BankAccountID, MembershipFee, MembershipFrequency, MembershipNextPayDate" &
                  " FROM Patients as p Inner Join paymentclass as pc on p.OffProgramPaymentClassID = pc.PaymentClassID" &
                  " WHERE InActive = 0 AND MembershipNextPayDate < @Tomorrow AND pc.Name = 'Membership'" &
                  " AND PatientID not in (select patientid from patientscareprograms as pcp inner join paymentclass as pc on pc.paymentclassid = pcp.paymentclassid where StartDate < @Tomorrow AND EndDate >= @Today and cancelled = 0 and pc.name = 'Membership')"

            Dim dtMemberships As New DataTable
            Using conn As New SqlClient.SqlConnection(GetConnectionString())
                Dim daPatient As New SqlDataAdapter(sqlPatient, conn)
                daPatient.SelectCommand.Parameters.Add("@Today", SqlDbType.DateTime).Value = Now.Date
                daPatient.SelectCommand.Parameters.Add("@Tomorrow", SqlDbType.DateTime).Value = Now.Date.AddDays(1)
                daPatient.Fill(dtMemberships)
            End Using
            ' Guid.Empty as the program id marks a patient-level membership for
            ' UpdateNextPaymentDate and AddToNtp.
            Return (From drPatient As DataRow In dtMemberships.Rows
                    Select New Membership(drPatient, Guid.Empty)).ToList()

        Catch ex As Exception
            ErrorSender.SendError("ZTPService - GetpatientsDue", ex)
            Return New List(Of Membership)
        End Try
    End Function

    ''' <summary>
    ''' Advances from the stored next date, not from today. Example: a weekly membership that is
    ''' three weeks overdue moves forward one week, is still before tomorrow, and so is billed again
    ''' on each following day until it catches up.
    ''' </summary>
    Private Sub UpdateNextPaymentDate(dueMembership As Membership)
        Dim nextDate As DateTime = GetNextDate(dueMembership)

        Using conn As New SqlClient.SqlConnection(GetConnectionString())
            Dim comm As New SqlCommand("", conn)
            ' An empty program id sends the update to the Patients row. Otherwise the
            ' PatientsCareProgram row is updated.
            If dueMembership.PcpId = Guid.Empty Then
                comm.CommandText = "Update Patients Set MembershipNextPayDate = @MembershipNextPayDate Where PatientID = @PatientID"
                comm.Parameters.Add("@PatientID", SqlDbType.UniqueIdentifier).Value = dueMembership.PatientId
            Else
                comm.CommandText = "Update PatientsCarePrograms Set MembershipNextPayDate = @MembershipNextPayDate Where PatientsCareProgramID = @PatientsCareProgramID"
                comm.Parameters.Add("@PatientsCareProgramID", SqlDbType.UniqueIdentifier).Value = dueMembership.PcpId
            End If

            comm.Parameters.Add("@MembershipNextPayDate", SqlDbType.DateTime).Value = nextDate

            conn.Open()
            ' The UPDATE is run through ExecuteScalar and its result is ignored.
            comm.ExecuteScalar()
        End Using

    End Sub

    ''' <summary>
    ''' Unrecognised frequency text falls back to one month. Month and year steps clamp to the end
    ''' of the month, so 31 January plus one month gives the last day of February.
    ''' </summary>
    Private Shared Function GetNextDate(dueMembership As Membership) As DateTime
        Select Case dueMembership.MembershipFrequency
            Case "Weekly"
                Return DateAdd(DateInterval.Day, 7, dueMembership.MembershipNextPayDate)
            Case "Once every 2 weeks"
                Return DateAdd(DateInterval.Day, 14, dueMembership.MembershipNextPayDate)
            Case "Once every 3 weeks"
                Return DateAdd(DateInterval.Day, 21, dueMembership.MembershipNextPayDate)
            Case "Once every 4 weeks"
                Return DateAdd(DateInterval.Day, 28, dueMembership.MembershipNextPayDate)
            Case "Monthly"
                Return DateAdd(DateInterval.Month, 1, dueMembership.MembershipNextPayDate)
            Case "Once every 6 weeks"
                Return DateAdd(DateInterval.Day, 42, dueMembership.MembershipNextPayDate)
            Case "Once every 8 weeks"
                Return DateAdd(DateInterval.Day, 56, dueMembership.MembershipNextPayDate)
            Case "Once every 12 weeks"
                Return DateAdd(DateInterval.Day, 84, dueMembership.MembershipNextPayDate)
            Case "Quarterly"
                Return DateAdd(DateInterval.Month, 3, dueMembership.MembershipNextPayDate)
            Case "Annually"
                Return DateAdd(DateInterval.Year, 1, dueMembership.MembershipNextPayDate)
            Case Else
                Return DateAdd(DateInterval.Month, 1, dueMembership.MembershipNextPayDate)
        End Select
    End Function

    ''' <summary>
    ''' Memberships with a zero or negative fee are not queued, but the caller still advances their
    ''' date.
    ''' </summary>
    Private Sub AddToNtp(dueMembership As Membership)
        ' Builds an in-memory scheduled item with the patient, program and fee, and queues it
        ' under the "Membership" label.
        If dueMembership.MembershipFee <= 0 Then Return
        Dim newSpzt As New Spzt
        With newSpzt
            .PatientID = dueMembership.PatientId
            .PCPID = dueMembership.PcpId
            .PaymentAmount = dueMembership.MembershipFee
        End With
        _ztPayment.AddSpztToNeedToPay(newSpzt, "Membership")
    End Sub

    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()>
    <DebuggerNonUserCode()>
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ZTPService}

        ' Blocks for the life of the process, dispatching service control requests to the OnStart,
        ' OnStop, OnPause and OnContinue overrides.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ServiceName = "VelbeDexService"
    End Sub

    ''' <summary>
    ''' Async Sub, so callers do not wait for it and exceptions are only logged here. The retry
    ''' timer is held off while the updater runs.
    ''' </summary>
    Private Async Sub ApplyUpdateWhileNotStarted()
        Try
            ' Clearing the flag first stops MyUpdater_ShutDownZT and AttemptStart from starting
            ' the updater a second time.
            _updateReady = False
            _tmrRetryStart?.Stop()
            AddToLog("Applying update while the service is failing to start", EventLogEntryType.Information)
            'updater may find that there is no update needed (in which case result will return False and we will come back to AttemptStart(). Else, the service will shut down.
            If Await _myUpdater.StartUpdater() Then StopZtp("Update starting") Else _tmrRetryStart?.Start()
        Catch ex As Exception
            AddToLog(NameOf(ApplyUpdateWhileNotStarted), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tick-handler signature adapter for AsyncTimer.
    ''' </summary>
    Private Async Function CheckForItemsToProcessAsync(sender As Object, e As EventArgs) As Task
        Await CheckForItemsToProcessAsync()
    End Function

    'Prevent concurrent execution
    Friend Async Function CheckForItemsToProcessAsync() As Task
        ' Ticks that overlap wait here instead of running at the same time, and run in order once
        ' the current tick finishes.
        Await _semaphore.WaitAsync
        Try
            ' An update waits until no payment run is active. If StartUpdater returns False, the
            ' tick carries on with normal work.
            If _updateReady And Not IsProcessingPayment() Then
                _updateReady = False
                If Await _myUpdater.StartUpdater() Then
                    StopZtp("Update starting")
                    Return
                End If
            End If

            ' Order matters: practice settings, including ZTMaximumAttempts, are loaded before the
            ' daily jobs and pending processing that use them.
            CheckAndRestartAt3Am()
            Await GetPracticeInfoAsync()
            ProcessOnceADayItems()
            Await ProcessPendingNtpsAsync()
        Catch ex As Exception
            ' Transient SQL errors are only written to the file log. The next tick five seconds
            ' later tries again.
            If IsTransientSqlError(ex) Then
                WriteToFileLog(ex.ToString)
            Else
                ErrorSender.SendError("CheckForItemsToProcess", ex)
            End If
        Finally
            _semaphore.Release()
        End Try
    End Function

    ''' <summary>
    ''' Copies practice settings into shared values on every tick, so changes take effect without a
    ''' restart.
    ''' </summary>
    Private Async Function GetPracticeInfoAsync() As Task
        Dim sst = Await SystemSettings.GetOneAsync()
        PracticeName = sst.PracticeName
        PracticeAddress = sst.PracticeAddress
        PracticeEmail = sst.PracticeEmail
        PracticeWebAddress = sst.PracticeWeb
        PracticeTelephone = sst.PracticeTelephone
        PracticeFax = sst.PracticeFax
        ZTMaximumAttempts = sst.ZTMaximumAttempts
        ZTRetryInverval = sst.ZTRetryInverval
        ZTTransFrequency = sst.ZTTransFrequency
        ZTCCExpiryNotification = sst.ZTCreditCardExpiryNotification
        ' The module value is stored in encrypted form and converted to a SKU by the client
        ' library.
        CurrentIxmenexSku = SlClient.SkuFromEncrypted(sst.SLModule)
    End Function

    'Prevent concurrent execution of ProcessPendingNtps()
    Private Async Function ProcessPendingNtpsAsync() As Task
        'If ntp changes, but cannot lock semaphore, increase pendingReRun to ensure re-run
        If Not Await _processPendingNtpsLock.WaitAsync(0) Then
            ' Zero timeout: a caller that finds a run active returns at once and leaves a request
            ' for the active run to pick up.
            Interlocked.Increment(_pendingReRun)
            Return
        End If

        Try
            ' Set inside the Try so the Finally block always clears it and releases the lock, even
            ' when a step throws.
            _isProcessingPendingNtps = True
            Do
                'Process changes to NeedsToPay that have occured while this procedure was executing
                'Before beginning, capture the number of pending re-runs that we've delegated to this call, and reset the pending re-run counter
                '(pendingReRun.InterLocked.Exchange() is atomic, preventing race condition)
                Await ResetProcessingItemsAsync()
                Await DoProcessPendingNtpsAsync()
            Loop While Interlocked.Exchange(_pendingReRun, 0) > 0
        Finally
            ' Example: two requests arrive during a pass, the counter reaches 2, Exchange returns
            ' 2 and resets it to 0, and exactly one more pass runs.
            _isProcessingPendingNtps = False
            _processPendingNtpsLock.Release()
        End Try
    End Function

    ''' <summary>
    ''' Records stuck in Processing for over five minutes by local time are returned to Pending with
    ''' their attempt count reset. If no order number can be recovered from the log, the record is
    ''' set to Errored instead.
    ''' </summary>
    Shared Async Function ResetProcessingItemsAsync() As Task
        Dim minElapsedTime = New TimeSpan(0, 5, 0)
        Dim ntps = Await ObjectCrud(Of NeedsToPay).GetListAsync($"Status = 'Processing' AND LastAttemptOn < {ToSqlQueryDate(Now - minElapsedTime)}")
        For Each ntp In ntps
            Dim msg() = {$"Resetting 5+ minutes older 'Processing' records to 'Pending': {ntp.ToString}"}
            ErrorSender.SendMessage("ZTPService - ResetProcessingItems", Nothing, msg)
            ZTPayments.LogInVelbeDexTrials(ntp.NeedstoPayID, "Reset from 'Processing'", ZtMessageTypes.ZtError)
            ' The order number is recovered from the newest log message that mentions an order,
            ' taking the first run of 10 to 20 digits. Example: a message containing "order
            ' 12345678901" gives "12345678901".
            If String.IsNullOrWhiteSpace(ntp.OrderNumber) Then
                Dim velbeDexTrialsMessage = Await ExecuteScalarAsStringAsync($"Select top(1) message from VelbeDexTrials where NeedstoPayID = '{ntp.NeedstoPayID}' and message like '%order%' order by date desc")
                Dim orderNo = Regex.Match(velbeDexTrialsMessage, "\d{10,20}")
                If Not orderNo.Success Then
                    Await ZTPayments.LogInVelbeDexTrialsAsync(ntp.NeedstoPayID, "Processing failed - can't retrieve order number", ZtMessageTypes.Payment)
                    ' Without an order number the record is not returned to the queue, and
                    ' Continue For skips the reset below.
                    SetNtpStatus(ntp, NeedsToPay.Statuses.Errored, "Processing failed")
                    Continue For
                Else
                    ntp.OrderNumber = orderNo.Value
                End If
            End If

            ' Resetting NoOfAttempts to zero gives the record the full retry allowance again.
            With ntp
                .SetStatus(NeedsToPay.Statuses.Pending)
                .NoOfAttempts = 0
                .DetailedStatus = "Retrieved from 'Processing'"
                .Save()
            End With
        Next
    End Function

    ''' <summary>
    ''' Processes eligible records in background batches of up to MaxTries and logs a single
    ''' statistics line at the end. The nested lambda checks each record, charges it, and counts the
    ''' outcome.
    ''' </summary>
    Public Async Function DoProcessPendingNtpsAsync() As Task
        Try
            Dim pTotal As Integer = 0
            Dim pSuccess As Integer = 0
            Dim pPending As Integer = 0
            Dim pFailed As Integer = 0
            ' Each check that fails sets the record to Errored or leaves it Pending and returns
            ' before any charge is attempted. Only the final branch contacts the payment path.
            Dim processNtp = Sub(ntp As NeedsToPay)
                                 pTotal += 1
                                 ' A record with no positive amount is failed without retry. Later
                                 ' correcting the amount does not by itself requeue it.
                                 If ntp.Amount <= 0 Then
                                     ZTPayments.LogInVelbeDexTrials(ntp.NeedstoPayID, "Invalid amount to bill. Must be greater than zero. Unable to process this transaction.", ZtMessageTypes.ZtError)
                                     SetNtpStatus(ntp, NeedsToPay.Statuses.Errored, "Invalid amount")
                                     pFailed += 1 'Can't proceed. assumes that if amount is now greater than zero, we can proceed wihtout retry which is the case
                                     Return
                                 End If
                                 ' Sets the holder name from the patient before the bank account
                                 ' lookup, so it is stored even if the account check then fails.
                                 Dim ntpPatient = ObjectCrud(Of Patient).GetOneById(ntp.PatientID)
                                 If ntpPatient Is Nothing Then
                                     ZTPayments.LogInVelbeDexTrials(ntp.NeedstoPayID, $"Invalid PatientID {ntp.PatientID}. Unable to process this transaction.", ZtMessageTypes.ZtError)
                                     SetNtpStatus(ntp, NeedsToPay.Statuses.Errored, "Patient not found")
                                     pFailed += 1 'Can't proceed. assumes that if patientid field now contains a valid patientid, we wouldn't be here, can proceed wihtout retry which is the case
                                     Return
                                 Else
                                     ntp.SetCcHolderName(ntpPatient.FullName)
                                     ntp.Save()
                                 End If
                                 Dim ba = ObjectCrud(Of BankAccount).GetOneById(ntp.ZTPaymentAccount)
                                 If ba Is Nothing Then
                                     ZTPayments.LogInVelbeDexTrials(ntp.NeedstoPayID, $"No bank account set for {ntpPatient.FullName}. Unable to process this transaction.", ZtMessageTypes.ZtError)
                                     SetNtpStatus(ntp, NeedsToPay.Statuses.Errored, "No bank account set")
                                     pFailed += 1 'Can't proceed, assume if exception is not thrown when bank set, we can proceed wihtout retry which is the case
                                     Return
                                 ElseIf CardRecentlyUsed(ntp) Then
                                     ZTPayments.LogInVelbeDexTrials(ntp.NeedstoPayID, "Card recently used, payment delayed", ZtMessageTypes.Checking)
                                     SetNtpStatus(ntp, NeedsToPay.Statuses.Pending, "Card recently used")
                                     pPending += 1
                                     Return
                                 Else
                                     'If the same ntp is added multiple times (via multiple appointments the same day) then
                                     'after the first ntp fails and increments NoOfAttempts, the subsequent ntp
                                     'gets reset to zero (see spzt Save) even though its Orders aren't actually
                                     'reissued and the ZtNextRetryAt setting is wiped out. So set ZtRetryCount
                                     'back to zero so that ntp can proceed. ZtRetryCount will be incremented
                                     'by ProcessVelbeDexPayment.
                                     If ntp.NoOfAttempts = 0 AndAlso String.IsNullOrWhiteSpace(ntp.OrderNumber) AndAlso ntp.ZtRetryCount > 0 Then
                                         ntp.ZtRetryCount = 0
                                         ntp.ZtNextRetryAt = New Date(1900, 1, 1)
                                         ZTPayments.LogInVelbeDexTrials(ntp.NeedstoPayID, $"Retry state cleared (manual reissue detected)", ZtMessageTypes.Checking)
                                     End If

                                     '----------------------------------------
                                     'Process the payment
                                     '----------------------------------------
                                     ZTPayments.LogInVelbeDexTrials(ntp.NeedstoPayID, "Payment process started", ZtMessageTypes.Payment)
                                     ' The attempt count and time are saved before charging.
                                     ' LastAttemptOn then keeps the record out of GetNextNtp for
                                     ' three minutes and lets ResetProcessingItemsAsync spot it if
                                     ' it stays Processing.
                                     With ntp
                                         .NoOfAttempts += 1
                                         .LastAttemptOn = Now
                                         .Save()
                                     End With
                                     ' The outcome is counted as success, still retryable while
                                     ' under the attempt limit, or failed.
                                     Dim success = _ztPayment.ProcessVelbeDexPayment(ntp)
                                     If success Then
                                         pSuccess += 1
                                     ElseIf _ztPayment.RetryOk AndAlso ntp.NoOfAttempts < ZTMaximumAttempts Then
                                         pPending += 1
                                     Else 'payment failed or retries exceeded
                                         pFailed += 1
                                     End If
                                     ZTPayments.LogInVelbeDexTrials(ntp.NeedstoPayID, "Payment process finished", ZtMessageTypes.Payment)
                                     ' After each attempt, a UDP event is sent with the ledger id,
                                     ' but only if a ledger entry exists for this record.
                                     Dim ntpLedger = ObjectCrud(Of Ledger).GetOne($"NeedsToPayID = '{ntp.NeedstoPayID}'")
                                     If ntpLedger IsNot Nothing Then SendUdp(SlEventTypes.velbeDexPayment, ntpLedger.LedgerID)
                                 End If
                             End Sub
            ' Each batch fetches and processes up to MaxTries records on a thread-pool thread. A
            ' full batch sets hasMore and another batch follows.
            Dim hasMore As Boolean = True

            Do While hasMore
                Await Task.Run(Sub()
                                   Dim count As Integer = 0
                                   Dim nextNtp = GetNextNtp()
                                   ' Example with MaxTries = 10 and 23 eligible records: batches
                                   ' of 10, 10 and 3. The short third batch clears hasMore. With
                                   ' exactly 20, an empty third batch ends the loop.
                                   Do While count < MaxTries AndAlso nextNtp IsNot Nothing
                                       Try
                                           processNtp(nextNtp)
                                       Catch ex As Exception
                                           ' The failed record is held out of queries for a few
                                           ' minutes so the rest of the batch can proceed.
                                           _throttleItems.Add(New ThrottleItem(nextNtp.NeedstoPayID.ToString, nextNtp.NeedstoPayID))
                                           ' A record left in Processing by the failure is put
                                           ' back to Pending, so it is not stranded until the
                                           ' five-minute reset.
                                           If nextNtp.GetStatus = NeedsToPay.Statuses.Processing Then
                                               With nextNtp
                                                   .SetStatus(NeedsToPay.Statuses.Pending)
                                                   .Save()
                                               End With
                                           End If
                                           ErrorSender.SendError("ZTPService - DoProcessPendingNtps 1", ex, {nextNtp.NeedstoPayID.ToString})
                                       End Try
                                       count += 1
                                       ' The next record is fetched only when the batch has room,
                                       ' so no record is claimed that this batch would not
                                       ' process.
                                       If count < MaxTries Then nextNtp = GetNextNtp()
                                   Loop
                                   ' Reaching the limit means more records may be waiting.
                                   ' Stopping short means the query returned Nothing.
                                   hasMore = count >= MaxTries
                               End Sub)
            Loop

            ' The statistics line is written only when at least one record was examined.
            If pTotal > 0 Then
                Dim msg = $"Statistics: Total = {pTotal}, Success = {pSuccess}, Pending = {pPending}, Failed = {pFailed}"
                ZTPayments.LogInVelbeDexTrials(Nothing, msg, ZtMessageTypes.Checking)
            End If
        Catch ex As Exception
            ' Written to the file log first, because ErrorSender may fail for the same reason as
            ' the original exception.
            WriteToFileLog($"ZTPService - DoProcessPendingNtps: {ex.Message}") 'log to file in case logging to db fails
            ErrorSender.SendError("ZTPService - DoProcessPendingNtps 2", ex)
        End Try
    End Function

End Class
