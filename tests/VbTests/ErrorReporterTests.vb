Imports System.IO
Imports Sentry
Imports Xunit

''' <summary>
''' ErrorReporter: an error sent through the process's reporter is written to the file log by
''' BeforeSend with the additional info on the event, and a repeat within the hour is dropped.
''' </summary>
Public Class ErrorReporterTests

    <Fact>
    Public Sub ErrorLandsInTheFileLogAndARepeatIsThrottled()
        TestConfig.Use()
        ' The reporter is one per process, so both tests share its throttle state.
        Dim reporter = ErrorReporter.ErrorReporterSingleton.GetInstance()
        Dim seen As New Concurrent.ConcurrentQueue(Of SentryEvent)
        ' An event processor on the scope sees each event, which lets the test read its contexts;
        ' a concurrent queue keeps the test independent of the thread that runs it.
        SentrySdk.ConfigureScope(Sub(s) s.AddEventProcessor(Function(e)
                                                                       seen.Enqueue(e)
                                                                       Return e
                                                                   End Function))
        ' The GUID keeps throttling from earlier runs off this first send, and it lets searches of
        ' the shared daily log match only this test's lines.
        Dim text = $"test failure {Guid.NewGuid()}"

        reporter.SendError("ErrorReporterTests", New InvalidOperationException(text), "first info", "second info")
        ' The same type and message again within the hour must be logged as throttled.
        reporter.SendError("ErrorReporterTests", New InvalidOperationException(text), "again")

        Dim log = String.Join(vbLf, SentryLogLines())
        Assert.Contains($"Type=System.InvalidOperationException Msg={text}", log)
        Assert.Contains($"BeforeSend suppressed (throttled <= 1/hr) Type=System.InvalidOperationException Msg={text}", log)
        ' The extra-info arguments become AdditionalInfo entries Item0, Item1, … in the order they
        ' were passed.
        Dim sent = seen.First(Function(e) e.SentryExceptions.Any(Function(x) x.Value = text) AndAlso e.Contexts.ContainsKey("AdditionalInfo"))
        Dim info = DirectCast(sent.Contexts("AdditionalInfo"), IDictionary(Of String, String))
        Assert.Equal("first info", info("Item0"))
        Assert.Equal("second info", info("Item1"))
    End Sub

    <Fact>
    Public Sub SentinelErrorsAreDroppedBeforeTheThrottle()
        TestConfig.Use()
        Dim reporter = ErrorReporter.ErrorReporterSingleton.GetInstance()

        ' It counts matching lines rather than testing for one, because the day's log may already
        ' hold lines from earlier runs.
        Dim suppressed = Function() SentryLogLines().Count(Function(l) l.EndsWith("BeforeSend suppressed (sentinel) Type=System.Exception Msg=Don't report"))
        Dim before = suppressed()

        reporter.SendError("ErrorReporterTests", New Exception("Don't report"))
        reporter.SendError("ErrorReporterTests", New Exception("Don't report"))

        ' Both sends count, so the sentinel check runs before the throttle; otherwise the second
        ' would be logged as throttled.
        Assert.Equal(before + 2, suppressed())
    End Sub

    Private Shared Function SentryLogLines() As String()
        Dim path = DAL.FileUtils.GetSpecialDir(DAL.FileUtils.SpecialDirs.Logs, $"{Now:yyyyMMdd} ErrorReporter.Sentry.txt")
        ' With no log file yet, an empty array makes the count 0 instead of throwing.
        Return If(File.Exists(path), File.ReadAllLines(path), New String() {})
    End Function
End Class
