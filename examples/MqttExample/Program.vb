Imports MqttSl

''' <summary>
''' Connects to the practice topic, publishes one Greeting and waits for it to come back.
''' Usage: MqttExample.exe [text]
''' </summary>
Module Program
    Public Class Greeting
        Public Property Text As String
        Public Property SentAt As Date
    End Class

    Function Main(args As String()) As Integer
        ' Main waits on this event, which the MessageReceived handler sets. It stops waiting as
        ' soon as any Greeting arrives, not only the one sent here.
        Dim arrived As New Threading.ManualResetEventSlim(False)
        Dim subscription As New Subscription(Of Greeting)
        AddHandler subscription.StatusUpdate, Sub(s) Console.WriteLine($"status: {s}")
        AddHandler subscription.MessageReceived, Sub(g)
                                                     Console.WriteLine($"received: {g.Text} (sent {g.SentAt:HH:mm:ss.fff})")
                                                     arrived.Set()
                                                 End Sub
        ' Both handlers are attached before Init, and the subscription is started before Send, so
        ' the greeting's return can be seen.
        subscription.Init()

        Dim publisher As New Publish(Of Greeting)
        AddHandler publisher.PublishError, Sub(ex) Console.WriteLine($"publish failed: {ex.Message}")
        Dim text = If(args.Length > 0, String.Join(" ", args), "Hello from MqttExample")
        publisher.Send(New Greeting With {.Text = text, .SentAt = Now})
        Console.WriteLine($"published: {text}")

        ' The exit code is 0 if something arrived within 15 s and 1 otherwise. The subscription is
        ' disposed either way.
        Dim ok = arrived.Wait(TimeSpan.FromSeconds(15))
        subscription.Dispose()
        If Not ok Then Console.WriteLine("nothing came back within 15 s")
        Return If(ok, 0, 1)
    End Function
End Module
