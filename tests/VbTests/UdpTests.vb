Imports System.Collections.Concurrent
Imports System.Collections.Specialized
Imports DAL.Models
Imports Udp
Imports Xunit

''' <summary>
''' Udp: the wire form of an event, events crossing between two services through the Pubnub relay,
''' and a save that is broadcast to the practice.
''' </summary>
Public Class UdpTests

    <Fact>
    Public Sub EventArgsRoundTripThroughTheirWireForm()
        Dim id = Guid.NewGuid()
        ' The Data value holds "|", "&" and "=", and Collection has two values, so the wire form
        ' must keep separators inside values and repeated keys.
        Dim parameters As New NameValueCollection From {{"Data", "{""a"":""x|y&z=1""}"}, {"Collection", "PatientDocument"}, {"Collection", "Second value"}}
        Dim args As New SlEventArgs(SlEventTypes.LingoUserOnline, id, parameters)

        Dim wire = args.ToString()
        ' The args go through SlEventArgsString and are parsed back, the same path as between
        ' services.
        Dim back As New SlEventArgs(New SlEventArgsString(args).StringData)

        ' The wire form begins with the command's integer value and a "|".
        Assert.StartsWith("11|", wire)
        Assert.Equal(SlEventTypes.LingoUserOnline, back.Command)
        Assert.Equal(id, back.Id)
        Assert.Equal("{""a"":""x|y&z=1""}", back.Parameters("Data"))
        Assert.Equal({"PatientDocument", "Second value"}, back.Parameters.GetValues("Collection"))
        ' A wire string of command and id with nothing after the last "|" gives zero parameters.
        Assert.Equal(0, New SlEventArgs($"{CInt(SlEventTypes.Shutdown)}|{Guid.Empty}|").Parameters.Count)
    End Sub

    <Fact>
    Public Sub SendInOneServiceReachesAnother()
        TestConfig.Use()
        ' Two separate service instances, so the event must travel through the relay to reach the
        ' receiver.
        Dim sender As New SlEventsService()
        Dim receiver As New SlEventsService()
        Dim received As New BlockingCollection(Of SlEventArgs)
        AddHandler receiver.SlEventReceived, Sub(a) received.Add(a)
        Dim id = Guid.NewGuid()

        sender.Send(SlEventTypes.Test, id, New NameValueCollection From {{"From", "sender"}})

        ' Events are matched by their Id, so other events arriving on the relay are skipped.
        Dim got = WaitFor(received, Function(a) a.Id = id)
        Assert.Equal(SlEventTypes.Test, got.Command)
        Assert.Equal("sender", got.Parameters("From"))
        sender.Close()
        receiver.Close()
    End Sub

    <Fact>
    Public Sub DoUdpSaveSavesTheEntityAndBroadcastsItsCreation()
        TestConfig.Use()
        InitSlEventsSrvc()
        Dim received As New BlockingCollection(Of SlEventArgs)
        Dim handler As SlEventsService.SlEventReceivedEventHandler = Sub(a) received.Add(a)
        AddHandler SlEventsService.SharedSlEventsService.SlEventReceived, handler
        Try
            Dim ledger As New Ledger With {.PatientID = Guid.NewGuid(), .Total = 12.5D, .Quantity = 1}

            ' DoUdpSave saves the ledger and broadcasts a notice that the shared service,
            ' subscribed above, receives too.
            UdpSave.DoUdpSave(ledger)

            Assert.Equal(12.5D, ObjectCrud(Of Ledger).GetOneById(ledger.LedgerID).Total)
            Dim got = WaitFor(received, Function(a) a.Id = ledger.LedgerID)
            Assert.Equal(SlEventTypes.Ledgers, got.Command)
            Dim ocd = UdpSave.ParamsToObjectChangeDetails(got.Parameters)
            Assert.Equal(UdpSave.SaveTypes.Create, ocd.SaveType)
            Assert.Equal(ledger.LedgerID, ocd.Id)

            ' A notice whose handling throws does not stop the next from being handled.
            Dim handled As New List(Of Guid)
            ' The handler throws only on the first notice; the exception comes out of Enqueue, and
            ' the second Enqueue is still handled, giving a count of 2.
            Dim queue As New UdpSave.OcdQueue(Sub(o)
                                                  handled.Add(o.Id)
                                                  If handled.Count = 1 Then Throw New InvalidOperationException("first notice fails")
                                              End Sub)
            Assert.Throws(Of InvalidOperationException)(Sub() queue.Enqueue(got))
            queue.Enqueue(got)
            Assert.Equal(2, handled.Count)
        Finally
            ' The handler is removed so that events from later tests do not feed this collection.
            RemoveHandler SlEventsService.SharedSlEventsService.SlEventReceived, handler
        End Try
    End Sub

    ''' <summary>
    ''' Takes events until one matches, with a 15 second deadline; each TryTake waits at most the
    ''' time left, and events that do not match are dropped.
    ''' </summary>
    Private Shared Function WaitFor(received As BlockingCollection(Of SlEventArgs), match As Func(Of SlEventArgs, Boolean)) As SlEventArgs
        Dim a As SlEventArgs = Nothing
        Dim deadline = Date.UtcNow.AddSeconds(15)
        While received.TryTake(a, deadline - Date.UtcNow)
            If match(a) Then Return a
        End While
        Throw New TimeoutException("the event did not arrive")
    End Function
End Class
