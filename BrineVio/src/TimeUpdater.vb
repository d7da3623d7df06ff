' Runs BackgroundCheck.CheckAndFix with a 30-second tolerance on a thread-pool timer that fires at
' once and then every four hours. InitNistTimeChecker starts or restarts that timer, and the debug
' intervals currently equal the normal ones.
Imports System.Threading
Imports TimeCheck

Module TimeUpdater

    Private _nistTimer As Timer

    ReadOnly RecheckInterval As TimeSpan = New TimeSpan(4, 0, 0)
    ReadOnly InitialCheckInterval As TimeSpan = TimeSpan.Zero
    ReadOnly DebugRecheckInterval As TimeSpan = RecheckInterval
    ReadOnly DebugInitialCheckInterval As TimeSpan = InitialCheckInterval

    ReadOnly AcceptableDiff As TimeSpan = TimeSpan.FromSeconds(30)

    Public Sub InitNistTimeChecker()
        Dim cb As New TimerCallback(AddressOf CheckTime)

        Dim initialTime As TimeSpan = If(IsDebugMode(), DebugInitialCheckInterval, InitialCheckInterval)
        Dim recheckTime As TimeSpan = If(IsDebugMode(), DebugRecheckInterval, RecheckInterval)

        ' Disposing any earlier timer keeps repeated calls from leaving two timers running.
        _nistTimer?.Dispose()
        _nistTimer = New Timer(cb, Nothing, initialTime, recheckTime)
    End Sub

    Private Sub CheckTime(state As Object)
        BackgroundCheck.CheckAndFix(AcceptableDiff)
    End Sub
End Module
