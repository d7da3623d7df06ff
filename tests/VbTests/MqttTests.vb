Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.IO
Imports MqttSl
Imports Xunit

''' <summary>
''' MqttSl against the local mosquitto (wss): the client's QoS 1 publish that comes back on its own
''' subscription, also after the broker restarts under it; and a typed subscription to the practice topic,
''' which connects again after a connection that failed.
''' </summary>
Public Class MqttTests

    <Fact>
    Public Sub PublishesQos1ReceivesItsOwnMessageAndReconnectsAfterABrokerRestart()
        TestConfig.Use()
        ' A fresh topic means the handler's filter matches only this test's messages.
        Dim topic = $"tests/{Guid.NewGuid()}"
        ' BlockingCollection lets the test wait, with a timeout, for events the client raises.
        Dim received As New BlockingCollection(Of String)
        Dim connected As New BlockingCollection(Of Boolean)
        Using client As New MqttWsClient(ConfigurationManager.AppSettings("MqttEndpoint"), $"tests-{Guid.NewGuid():N}", "tests", "tests")
            AddHandler client.MessageReceived, Sub(t, m) If t = topic Then received.Add(m)
            AddHandler client.Connected, Sub() connected.Add(True)
            ' GetAwaiter().GetResult() blocks and rethrows the task's own exception rather than an
            ' AggregateException.
            client.ConnectAsync().GetAwaiter().GetResult()
            client.SubscribeAsync(topic).GetAwaiter().GetResult()

            client.PublishAsync(topic, "before restart").GetAwaiter().GetResult()   ' returns once the broker's PUBACK is in
            Dim payload As String = Nothing
            ' The client subscribed to the topic it published on, so its own message must come
            ' back.
            Assert.True(received.TryTake(payload, TimeSpan.FromSeconds(10)))
            Assert.Equal("before restart", payload)
            Dim large = New String("x"c, 70000)   ' more than the first 64 KiB receive buffer
            client.PublishAsync(topic, large).GetAwaiter().GetResult()
            Assert.True(received.TryTake(payload, TimeSpan.FromSeconds(10)))
            Assert.Equal(large, payload)

            ' A zero timeout checks that the first connect already raised Connected, and taking it
            ' out makes the next wait see only the reconnect.
            Assert.True(connected.TryTake(Nothing, 0))
            RestartBroker()
            ' Allows up to 40 seconds for the client to reconnect by itself.
            Assert.True(connected.TryTake(Nothing, TimeSpan.FromSeconds(40)), "no reconnect after the broker restarted")
            Assert.True(client.IsConnected)

            ' Connected comes before the client subscribes again, so a message sent in between is not
            ' delivered back to it: the message goes again each second until one arrives.
            Dim deadline = Date.UtcNow.AddSeconds(15)
            Do
                client.QueuePublish(topic, "after restart")
            Loop Until received.TryTake(payload, TimeSpan.FromSeconds(1)) OrElse Date.UtcNow > deadline
            Assert.Equal("after restart", payload)
        End Using
    End Sub

    ''' <summary>
    ''' Payload type that Subscription(Of Ping) and Publish(Of Ping) carry on the practice topic.
    ''' </summary>
    Public Class Ping
        Public Property Text As String
    End Class

    <Fact>
    Public Sub SubscriptionReceivesAPublishedPayloadAndIgnoresAMalformedOne()
        TestConfig.Use()
        Dim subscription As New Subscription(Of Ping)
        Dim received As New BlockingCollection(Of Ping)
        ' The handler is attached before Init, so no message that arrives on connect is missed.
        AddHandler subscription.MessageReceived, Sub(m) received.Add(m)
        subscription.Init()
        Dim publisher As New Publish(Of Ping)
        Dim first = $"first {Guid.NewGuid()}"
        Dim second = $"second {Guid.NewGuid()}"

        publisher.Send(New Ping With {.Text = first})
        ' A raw client puts an unparseable string on the practice topic between the two typed
        ' messages; the subscription must skip it and still deliver the second.
        Using raw As New MqttWsClient(ConfigurationManager.AppSettings("MqttEndpoint"), $"tests-{Guid.NewGuid():N}", "tests", "tests")
            raw.ConnectAsync().GetAwaiter().GetResult()
            raw.PublishAsync(ConfigurationManager.AppSettings("MqttPracticeTopic"), "{not a payload").GetAwaiter().GetResult()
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
        Dim endpoint = ConfigurationManager.AppSettings("MqttEndpoint")
        ' Resetting to Pending lets the later assertion see that Init itself set Listening.
        Config.Status = Config.Statuses.Pending
        ' An endpoint with no broker, so Init must fail.
        TestConfig.SetAppSetting("MqttEndpoint", "127.0.0.1:9")
        Try
            Assert.ThrowsAny(Of Exception)(Sub() Call New Subscription(Of Ping)().Init())
        Finally
            ' Finally restores the endpoint even when the assertion fails, so later tests still
            ' reach the broker.
            TestConfig.SetAppSetting("MqttEndpoint", endpoint)
        End Try

        ' A new subscription after the failed one must connect normally.
        Dim subscription As New Subscription(Of Ping)
        subscription.Init()
        Assert.Equal(Config.Statuses.Listening, Config.Status)
        subscription.Dispose()
    End Sub

    Private Shared Sub RestartBroker()
        ' Walks up from the test assembly's folder until it finds scripts/services.sh.
        Dim dir = New DirectoryInfo(Path.GetDirectoryName(GetType(MqttTests).Assembly.Location))
        While Not File.Exists(Path.Combine(dir.FullName, "scripts", "services.sh"))
            dir = dir.Parent
        End While
        ' Runs the script through bash with "restart-mqtt"; the test waits for it to end and
        ' requires exit code 0.
        Using p = Process.Start(New ProcessStartInfo("bash", $"""{Path.Combine(dir.FullName, "scripts", "services.sh")}"" restart-mqtt") With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub
End Class
