Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.Net
Imports Xunit

''' <summary>
''' PubnubSl: a typed subscription to the practice channel gets what Publish sends through the relay
''' and passes over a message that is not a payload; a connection that failed is tried again.
''' </summary>
Public Class PubnubTests
    Public Class Ping
        Public Property Text As String
    End Class

    <Fact>
    Public Sub SubscriptionReceivesAPublishedPayloadAndIgnoresAMalformedOne()
        TestConfig.Use()
        Dim subscription As New PubnubSl.Subscription(Of Ping)
        Dim received As New BlockingCollection(Of Ping)
        AddHandler subscription.MessageReceived, Sub(m) received.Add(m)
        subscription.Init()
        Dim first = $"first {Guid.NewGuid()}"
        Dim second = $"second {Guid.NewGuid()}"

        Dim publisher As New PubnubSl.Publish(Of Ping)
        publisher.Send(New Ping With {.Text = first})
        ' A message straight to the relay, as curl would send it: a JSON string that is no payload.
        Dim s = ConfigurationManager.AppSettings
        Using wc As New WebClient
            wc.UploadString($"http://{s("PubnubOrigin")}/publish/{s("PubnubPublishKey")}/{s("PubnubSubscribeKey")}/{s("PubnubChannel")}", """{not a payload""")
        End Using
        publisher.Send(New Ping With {.Text = second})

        Dim p As Ping = Nothing
        Assert.True(received.TryTake(p, TimeSpan.FromSeconds(15)))
        Assert.Equal(first, p.Text)
        Assert.True(received.TryTake(p, TimeSpan.FromSeconds(15)))
        Assert.Equal(second, p.Text)
        subscription.Dispose()
    End Sub

    <Fact>
    Public Sub InitAfterAFailedConnection_ConnectsAgain()
        TestConfig.Use()
        Dim origin = ConfigurationManager.AppSettings("PubnubOrigin")
        ' As at the service's start with the relay down: no connection yet, and nothing answers.
        PubnubSl.Config.Status = PubnubSl.Config.Statuses.Pending
        TestConfig.SetAppSetting("PubnubOrigin", "127.0.0.1:9")
        Try
            Assert.Throws(Of Exception)(Sub() Call New PubnubSl.Subscription(Of Ping)().Init())
        Finally
            TestConfig.SetAppSetting("PubnubOrigin", origin)
        End Try

        ' The relay is back: the next start attempt's Init connects.
        Dim subscription As New PubnubSl.Subscription(Of Ping)
        subscription.Init()
        Assert.Equal(PubnubSl.Config.Statuses.Listening, PubnubSl.Config.Status)
        subscription.Dispose()
    End Sub
End Class
