Imports System.Reflection
Imports Xunit

''' <summary>
''' XeroSl and Accounts' ToXero against the Xero handler of the local web stand-in.
''' </summary>
Public Class XeroTests
    ' RateLimit is XeroSl's Friend module; its list of earlier calls is filled here to stand for calls
    ' made a while ago, so that a rule can be met without waiting a minute or a day.
    Private Shared ReadOnly RateLimitType As Type = GetType(XeroSl.Auth).Assembly.GetType("XeroSl.RateLimit")

    Private Shared Function CallItems() As IList
        Return CType(RateLimitType.GetField("_callItems", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), IList)
    End Function

    Private Shared Sub AddEarlierCalls(count As Integer, age As TimeSpan)
        Dim itemType = RateLimitType.GetNestedType("CallItem", BindingFlags.NonPublic)
        Dim at = Now - age
        For i = 1 To count
            Dim item = Activator.CreateInstance(itemType, "earlier")
            itemType.GetProperty("Date").SetValue(item, at)
            CallItems().Add(item)
        Next
    End Sub

    ''' <summary>Seconds one OrganizationSl call takes with the given earlier calls recorded.</summary>
    Private Shared Function SecondsForOneCall(token As String, earlierCalls As Integer, age As TimeSpan) As Double
        CallItems().Clear()
        Try
            AddEarlierCalls(earlierCalls, age)
            Dim sw = Stopwatch.StartNew()
            XeroSl.OrganizationSl.GetOrganizations(token)
            Return sw.Elapsed.TotalSeconds
        Finally
            CallItems().Clear()
        End Try
    End Function

    <Fact>
    Public Sub RateLimit_SixtyFirstCallInAMinuteWaitsForTheWindow()
        Dim token = XeroSl.Auth.GetToken($"rate-{Guid.NewGuid()}", "secret")
        Assert.True(SecondsForOneCall(token, 59, TimeSpan.FromSeconds(58.5)) < 0.5)
        Dim waited = SecondsForOneCall(token, 60, TimeSpan.FromSeconds(58.5))
        Assert.InRange(waited, 1.2, 3)
    End Sub

    <Fact>
    Public Sub RateLimit_CallAfterFiveThousandInADayWaitsForTheDay()
        Dim token = XeroSl.Auth.GetToken($"rate-{Guid.NewGuid()}", "secret")
        Dim almostADay = TimeSpan.FromDays(1) - TimeSpan.FromSeconds(1.5)
        Assert.True(SecondsForOneCall(token, 4999, almostADay) < 0.5)
        Dim waited = SecondsForOneCall(token, 5000, almostADay)
        Assert.InRange(waited, 1.2, 3)
    End Sub
End Class
