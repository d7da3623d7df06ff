Imports System.Configuration
Imports System.Globalization
Imports System.Net

Namespace Global.TimeCheck
    ''' <summary>
    ''' The clock check TimeUpdater runs: it reads the current UTC time (ISO 8601 text) from the time
    ''' source at the address in the setting TimeSourceUrl and, when this machine's clock is off by
    ''' more than the allowed span, sets the clock through the command shell's date and time
    ''' commands. It never throws, because it runs on a timer with no Try.
    ''' </summary>
    Public Class BackgroundCheck
        Public Shared Sub CheckAndFix(acceptableDiff As TimeSpan)
            Try
                Dim url = ConfigurationManager.AppSettings("TimeSourceUrl")
                If String.IsNullOrWhiteSpace(url) Then Return
                Dim asked = Date.UtcNow
                Dim answer As String
                Using client As New WebClient
                    answer = client.DownloadString(url)
                End Using
                Dim received = Date.UtcNow
                ' The source's time is taken as of the middle of the round trip.
                Dim sourceUtc = Date.Parse(answer.Trim, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal)
                Dim diff = sourceUtc.AddTicks((received - asked).Ticks \ 2) - received
                If diff.Duration <= acceptableDiff Then Return

                Dim correct = Date.Now + diff
                Dim psi As New ProcessStartInfo("cmd.exe", $"/C date {correct.ToString("d", CultureInfo.CurrentCulture)} && time {correct:HH:mm:ss}") With {
                    .UseShellExecute = False,
                    .CreateNoWindow = True
                }
                Using p = Process.Start(psi)
                    p.WaitForExit(30000)
                End Using
                BrineVio.ztpEventLog.WriteToFileLog($"Clock corrected by {diff.TotalSeconds:0.0} seconds to the time from {url}")
            Catch ex As Exception
                BrineVio.ztpEventLog.WriteToFileLog("TimeCheck - CheckAndFix", ex)
            End Try
        End Sub
    End Class
End Namespace
