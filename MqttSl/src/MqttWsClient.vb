Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.WebSockets
Imports System.Threading
Imports System.Text

''' <summary>
''' MQTT client over WebSockets with one subscribed topic and QoS 1 publishes. Incoming messages go
''' out on a dispatch thread, outgoing ones go through a publish thread, and a lost connection
''' reconnects itself until Dispose or DisconnectAsync.
''' </summary>
Public Class MqttWsClient
    Implements IDisposable

    '----------------------------------------------------------------
    ' Events
    '----------------------------------------------------------------
    Public Event MessageReceived(topic As String, payload As String)
    Public Event Connected()
    Public Event Disconnected(reason As String)

    '----------------------------------------------------------------
    ' Fields
    '----------------------------------------------------------------
    ' WebSocket and cancellation source of the current connection.
    Private _ws As ClientWebSocket
    Private _cts As CancellationTokenSource
    Private _receiveTask As Task
    Private _keepAliveTask As Task

    ' Connection parameters
    Private ReadOnly _endpoint As String        ' host of the MQTT-over-WebSocket bridge
    Private ReadOnly _clientId As String
    Private ReadOnly _username As String
    Private ReadOnly _password As String
    Private ReadOnly _keepAliveSec As Integer   ' in seconds for MQTT
    Private ReadOnly _upgradeHeaders As IDictionary(Of String, String)  ' Optional custom WebSocket upgrade request headers

    ' Connection state
    Private _isConnected As Boolean
    Private _disposed As Boolean
    Private _reconnecting As Boolean
    Private _subscribedTopic As String

    ' Thread-safety
    Private ReadOnly _sync As New Object()      ' For _isConnected and _reconnecting state
    Private ReadOnly _sendSync As New SemaphoreSlim(1, 1)  ' For WebSocket.SendAsync busy crash prevention

    ' Packet identifier
    Private _nextPacketId As Integer = 0

    ' Pending PUBLISH acks (packetId -> TaskCompletionSource)
    Private ReadOnly _pendingPublishes As New ConcurrentDictionary(Of UShort, TaskCompletionSource(Of Boolean))()

    ' Last time a PINGRESP was received from MQTT bridge
    Private _lastPingRespTime As DateTime = DateTime.UtcNow

    ' Message queues
    Private ReadOnly _dispatchQueue As New BlockingCollection(Of Tuple(Of String, String))(1000)
    ''' <summary>
    ''' Both queues hold at most 1000 items. TryAdd past that drops rather than blocks.
    ''' </summary>
    Private ReadOnly _publishQueue As New BlockingCollection(Of PublishItem)(1000)

    ' PublishLoop blocks on this until a CONNACK is received.
    ' On connection loss (Cleanup) it is reset so PublishLoop idles instead of
    ' dequeuing and failing. Wait includes a timeout so items don't rot forever
    ' if the process is in a bad state (e.g. disposed without the event set).
    ' Do NOT wait on this inside PublishAsync - it must complete the PUBACK handshake.
    Private ReadOnly _connectedEvent As New ManualResetEventSlim(False)

    ' Consumer threads
    Private _dispatchThread As Thread
    Private _publishThread As Thread

    ' Rate-limit alerts so a sustained burst doesn't spam every time the
    ' queue crosses the watermark or the drop handler fires.
    Private _lastHighWatermarkAlert As DateTime = DateTime.MinValue
    Private _lastDispatchDropAlert As DateTime = DateTime.MinValue
    Private _lastPublishDropAlert As DateTime = DateTime.MinValue

    ' Running totals of dropped messages (for diagnostic logging/alerting).
    Private _publishDropCount As Integer
    Private _dispatchDropCount As Integer

    ' Maximum number of publish attempts before an item is dropped.
    Private Const MaxPublishAttempts As Integer = 3

    ' Wraps a queued publish with a retry counter so PublishLoop
    ' can re-queue safely without risking an infinite loop.
    Private Class PublishItem
        Public ReadOnly Property Topic As String
        Public ReadOnly Property Payload As String
        Public Property Attempts As Integer
        Public Sub New(topic As String, payload As String)
            Me.Topic = topic
            Me.Payload = payload
        End Sub
    End Class

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _isConnected
        End Get
    End Property

    '----------------------------------------------------------------
    ' Constructor
    '----------------------------------------------------------------
    Public Sub New(endpoint As String,
                   clientId As String,
                   username As String,
                   password As String,
                   Optional keepAliveSec As Integer = 30,
                   Optional upgradeHeaders As IDictionary(Of String, String) = Nothing)
        _endpoint = endpoint
        _clientId = clientId
        _username = username
        _password = password
        _keepAliveSec = keepAliveSec
        _upgradeHeaders = upgradeHeaders

        ' Start consumer threads immediately; _connectedEvent starts unset so
        ' PublishLoop idles until first CONNACK (or a reconnect completes).
        _dispatchThread = New Thread(AddressOf DispatchLoop) With {
            .IsBackground = True, .Name = "MqttDispatch"
        }
        _dispatchThread.Start()
        _publishThread = New Thread(AddressOf PublishLoop) With {
            .IsBackground = True, .Name = "MqttPublish"
        }
        _publishThread.Start()
    End Sub

    '----------------------------------------------------------------
    ' ConnectAsync() - parameterless façade
    '----------------------------------------------------------------
    Public Async Function ConnectAsync() As Task

        Dim wsUri = New Uri($"wss://{_endpoint}/mqtt")

        ' These ServicePointManager settings are static and apply to every HTTP connection in the
        ' AppDomain, not just this client.
        Net.ServicePointManager.MaxServicePointIdleTime = -1 ' Never close idle HTTPS connections
        Net.ServicePointManager.Expect100Continue = False ' Do not ask server for confirmation before sending big data

        Try
            ' Optional: ensure unlimited lease and idle time for this service point
            Dim sp As Net.ServicePoint = Net.ServicePointManager.FindServicePoint(New Uri($"https://{_endpoint}/mqtt"))
            sp.ConnectionLeaseTimeout = -1
            sp.MaxIdleTime = -1
        Catch
            ' Ignore if unsupported or not needed
        End Try

        ' Create a fresh CTS for this new connection
        _cts = New CancellationTokenSource()

        _ws = New ClientWebSocket()
        ' Brokers serving MQTT over WebSockets expect the "mqtt" subprotocol in the upgrade
        ' request.
        _ws.Options.AddSubProtocol("mqtt")

        ' Force a clean HTTP/1.1 upgrade: no Mono.WebProxy to strip or mis-handle headers
        _ws.Options.Proxy = Nothing

        ' Keepalive. Prevent socket to quit.
        _ws.Options.KeepAliveInterval = TimeSpan.FromSeconds(15)

        ' Custom HTTP headers
        If _upgradeHeaders IsNot Nothing Then
            For Each kvp In _upgradeHeaders
                _ws.Options.SetRequestHeader(kvp.Key, kvp.Value)
            Next
        End If

        Try

            ' Connect the WebSocket - be sure to pass _cts.Token
            Using timeoutCts = New CancellationTokenSource(TimeSpan.FromSeconds(15))
                Using connectCts = CancellationTokenSource.CreateLinkedTokenSource(_cts.Token, timeoutCts.Token)
                    Await _ws.ConnectAsync(wsUri, connectCts.Token)
                End Using
            End Using

            ' Send MQTT CONNECT (packet type 0x10)
            Dim connectPkt = BuildConnectPacket(_clientId, _username, _password, _keepAliveSec)

            ' Send CONNECT now that the socket is open
            Await SendFrameAsync(connectPkt)

            ' Receive CONNACK (0x20)
            Dim ackBuf = New Byte(1023) {}
            ' The CONNACK must arrive in the first WebSocket message. This read is bounded by
            ' _cts and by its own 15 s timeout.
            Dim ackResult As WebSocketReceiveResult
            Using ackTimeoutCts = New CancellationTokenSource(TimeSpan.FromSeconds(15))
                Using ackCts = CancellationTokenSource.CreateLinkedTokenSource(_cts.Token, ackTimeoutCts.Token)
                    ackResult = Await _ws.ReceiveAsync(New ArraySegment(Of Byte)(ackBuf), ackCts.Token)
                End Using
            End Using

            ' CONNACK = 0x20 0x02 0xXX 0xYY; only treat as success if YY == 0x00.
            If ackResult.Count < 4 OrElse (ackBuf(0) <> &H20) Then
                Throw New Exception($"Invalid CONNACK: {ackResult.Count} bytes, first=0x{ackBuf(0):X2}")
            End If
            If ackBuf(3) <> 0 Then
                Throw New Exception($"CONNACK rejected: code={ackBuf(3)}")
            End If

            ' Success: We have an open, MQTT-connected WebSocket
            _isConnected = True
            ' The ping clock is reset so the keep-alive check does not time out a new connection
            ' from the last PINGRESP of the previous one.
            _lastPingRespTime = DateTime.UtcNow
            ' The event is set before Connected is raised and before the loops start, so queued
            ' publishes can flow as soon as the socket is usable.
            _connectedEvent.Set()  ' Unblock PublishLoop before handing control to caller
            RaiseEvent Connected()

            ' _dispatchThread / _publishThread are pre-started in the constructor.

            ' Pass the exact _ws / _cts references.
            ' The loops can then tell whether THIS generation is stale
            ' without colliding with the next ConnectAsync() that sets the new _cts.
            ' Reconnect lives in Cleanup() → ReconnectLoopAsync, not here.
            Dim myWs = _ws, myCts = _cts
            ' The loops get the locals, not the fields. ReconnectLoopAsync replaces _ws and _cts,
            ' and the loops compare _ws Is myWs to tell whether they are stale.
            _receiveTask = Task.Run(Function() ReceiveLoopAsync(myWs, myCts))
            _keepAliveTask = Task.Run(Function() KeepAliveLoopAsync(myWs, myCts))
        Catch
            ' _isConnected is still False on this path, so Cleanup would do nothing. The socket is
            ' torn down here, and the exception reaches ReconnectLoopAsync or the caller.
            _cts?.Cancel()
            Try
                _ws?.Dispose()
            Catch
                ' ignored
            End Try
            Throw
        End Try
    End Function

    '----------------------------------------------------------------
    ' ProcessPacket() - decode received MQTT packets
    '----------------------------------------------------------------
    Private Function ProcessPacket(buf As Byte(), start As Integer, length As Integer) As Integer

        ' Returning 0 means "nothing decodable here". ReceiveLoopAsync stops decoding the message
        ' on any value of 0 or less.
        If start >= length Then Return 0

        Dim flagsNibble = (buf(start) And &HF0)
        Dim pos = start + 1
        Dim remLen As Integer
        Try
            remLen = DecodeRemainingLength(buf, pos)
        Catch
            Return 0
        End Try
        ' The header size comes from the decoded value, not from the bytes read. Example: remLen
        ' 200 takes 2 bytes, so totalLen = 1 + 2 + 200 = 203.
        Dim remLenBytes = RemainingLengthSize(remLen)
        Dim totalLen = 1 + remLenBytes + remLen
        ' A packet that reaches past the bytes of this WebSocket message returns 0, which makes
        ' the caller stop decoding the rest of the message.
        If start + totalLen > length Then Return 0

        Select Case flagsNibble
            Case &H30  ' PUBLISH (QoS 0/1/2)
                Try
                    ' The QoS is in bits 1–2 of the first byte. For example, 0x32 gives QoS 1.
                    Dim qos = (buf(start) And &H6) >> 1
                    Dim pStart = start + 1 + remLenBytes
                    Dim topicLen = (CInt(buf(pStart)) << 8) Or buf(pStart + 1)
                    pStart += 2
                    Dim topic = Encoding.UTF8.GetString(buf, pStart, topicLen)
                    pStart += topicLen

                    ' For QoS 1, read the packet identifier and send PUBACK (0x40 0x02 00 …)
                    Dim pubAckLen = 0
                    If qos >= 1 Then
                        Dim packetId = CUShort((CInt(buf(pStart)) << 8) Or buf(pStart + 1))
                        pStart += 2
                        pubAckLen = 2

                        ' The PUBACK echoes the broker's packet id in big-endian order. It is sent
                        ' on a pool thread, so decoding does not wait for the send lock. Any
                        ' failure of that send is not observed here.
                        Dim ack = {CByte(&H40), CByte(2), CByte(packetId >> 8), CByte(packetId And &HFF)}
                        Task.Run(Function() SendFrameAsync(ack))
                    End If

                    ' The 2 is the topic length prefix, and pubAckLen adds 2 more when there is a
                    ' packet id. Example: remLen 20, an 8-byte topic and QoS 1 leave 20 - 2 - 8 -
                    ' 2 = 8 payload bytes.
                    Dim payloadLen = remLen - 2 - topicLen - pubAckLen
                    Dim payload = If(payloadLen > 0, Encoding.UTF8.GetString(buf, pStart, payloadLen), "")

                    ' Queue message for async processing
                    Dim dq = _dispatchQueue
                    If dq IsNot Nothing AndAlso Not dq.IsAddingCompleted Then
                        ' TryAdd with no timeout returns False at once when 1000 items are
                        ' waiting. The message is dropped, so the receive loop never stalls behind
                        ' a slow MessageReceived handler.
                        If Not dq.TryAdd(Tuple.Create(topic, payload)) Then
                            Dim total = Interlocked.Increment(_dispatchDropCount)
                            Config.WriteToLog("ProcessPublish", $"Dispatch queue full, message dropped (total dropped: {total})")

                            ' Alert at most once per 60 seconds to avoid spam
                            If (DateTime.UtcNow - _lastDispatchDropAlert).TotalSeconds > 60 Then
                                _lastDispatchDropAlert = DateTime.UtcNow
                                Config.ErrorSender?.SendError("MQTT dispatch queue full - messages dropped",
                                                       New Exception($"Dispatch queue capacity {dq.BoundedCapacity} exceeded."),
                                                       $"Total dropped: {total}", $"Topic: {topic}")
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Config.WriteToLog("ProcessPublish", ex)
                End Try

            Case &H40   ' PUBACK (QoS 1 acknowledgment from broker)
                ' A PUBACK is 4 bytes: type, remaining length 2, then the id high and low bytes.
                ' Shorter packets are ignored.
                If totalLen >= 4 Then
                    Dim packetId = CUShort((CInt(buf(start + 2)) << 8) Or buf(start + 3))
                    Dim tcs As TaskCompletionSource(Of Boolean) = Nothing
                    ' No entry exists if PublishAsync already timed out and removed it. That late
                    ' PUBACK is then ignored.
                    If _pendingPublishes.TryRemove(packetId, tcs) Then tcs.TrySetResult(True)
                End If

            Case &H90   ' SUBACK
                ' no further handling needed

            Case &HD0   ' PINGRESP (broker response to PINGREQ)
                ' MQTT spec: broker MUST respond to PINGREQ with PINGRESP.
                ' Timestamp proves the bridge is responsive — not just “socket alive.”
                _lastPingRespTime = DateTime.UtcNow

        End Select

        ' totalLen is returned for unlisted packet types too, so they are skipped instead of
        ' ending the decode.
        Return totalLen
    End Function

    '----------------------------------------------------------------
    ' DispatchLoop: consumes the dispatch queue and raises events
    '----------------------------------------------------------------
    Private Sub DispatchLoop()
        Try
            ' This blocks until an item arrives. It ends after Dispose calls CompleteAdding and
            ' the remaining items are consumed.
            For Each msg In _dispatchQueue.GetConsumingEnumerable()
                Try
                    ' Handlers run one at a time on this thread, in arrival order. An exception
                    ' from a handler is logged and does not stop the loop.
                    RaiseEvent MessageReceived(msg.Item1, msg.Item2)
                Catch ex As Exception
                    Config.WriteToLog("DispatchLoop", ex)
                End Try
            Next
        Catch ex As OperationCanceledException
            ' enumeration was cancelled
        Catch ex As ObjectDisposedException
            ' _dispatchQueue was disposed; clean exit during shutdown
        End Try
    End Sub

    '------------------------------------------------------------------
    ' Side thread - publish to MQTT (thread-safe queue)
    '------------------------------------------------------------------
    Public Sub QueuePublish(topic As String, payload As String)

        ' Drop silently if disposed
        If _disposed Then Return
        Try
            ' The queue stops accepting items once Dispose has called CompleteAdding.
            If _publishQueue.IsAddingCompleted Then Return

            EnqueuePublishItem(New PublishItem(topic, payload))
        Catch ex As ObjectDisposedException
            ' Queue was disposed between our check and the call — safe to ignore.
        Catch ex As InvalidOperationException
            ' Adding was completed between our check and the call — safe to ignore.
        End Try

    End Sub

    Private Sub EnqueuePublishItem(item As PublishItem)
        ' TryAdd does not wait, so callers are never blocked. A full queue drops the item instead.
        If Not _publishQueue.TryAdd(item) Then
            Dim total = Interlocked.Increment(_publishDropCount)
            Config.WriteToLog("QueuePublish", $"Publish queue full, message dropped (total dropped: {total})")
            ' The internal BlockingCollection is bounded at 1000 items so it won't
            ' grow without bound. Surface only if things get really bad (>60 s apart).
            If (DateTime.UtcNow - _lastPublishDropAlert).TotalSeconds > 60 Then
                _lastPublishDropAlert = DateTime.UtcNow
                Config.ErrorSender?.SendError("MQTT publish queue full - messages dropped",
                                       New Exception($"Publish queue capacity {_publishQueue.BoundedCapacity} exceeded."),
                                       $"Total dropped: {total}", $"Topic: {item.Topic}")
            End If
        Else
            Dim currentCount = _publishQueue.Count
            ' The watermark is 80 % of 1000, so the log line appears once more than 800 items are
            ' queued, at most once per 60 s.
            If currentCount > _publishQueue.BoundedCapacity * 0.8 AndAlso
               (DateTime.UtcNow - _lastHighWatermarkAlert).TotalSeconds > 60 Then
                _lastHighWatermarkAlert = DateTime.UtcNow
                Config.WriteToLog("QueuePublish", $"Publish queue high watermark: {currentCount}/{_publishQueue.BoundedCapacity}")
            End If
        End If
    End Sub

    '------------------------------------------------------------------
    ' PublishLoop: consumes the publish queue.
    ' Waits up to 60 s for a connection (via _connectedEvent), so items only
    ' reach `await PublishAsync(...)` while an active connection exists.
    ' Failed items are re-queued until MaxPublishAttempts is reached so they
    ' aren't lost when the connection drops mid-publish.
    '------------------------------------------------------------------
    Private Sub PublishLoop()

        Try
            For Each item In _publishQueue.GetConsumingEnumerable()
                ' After Dispose the loop exits even if items are left in the queue.
                If _disposed Then Exit Sub


                Try

                    ' Wait until a connection is established (or dispose).
                    ' Items still waiting after 60 s are dropped.
                    If Not _connectedEvent.Wait(60000) Then
                        Config.WriteToLog("PublishLoop", $"Dropping item after 60s with no connection (topic={item.Topic})")
                        Continue For
                    End If

                Catch ex As ObjectDisposedException
                    Exit Sub
                End Try

                ' Dispose sets the event to release the wait above, so disposal is checked again
                ' before sending.
                If _disposed Then Exit Sub

                ' The count is raised before the send, so the
                ' first attempt is 1.
                item.Attempts += 1
                Try
                    ' Wait for PUBACK (prevents a flood and keeps message order when connection is slow)
                    PublishAsync(item.Topic, item.Payload).GetAwaiter().GetResult()
                Catch ex As Exception
                    ' Failures during disposal are neither retried nor logged.
                    If _disposed Then Exit Sub

                    ' With MaxPublishAttempts = 3 an item is sent at most three times. A re-queued
                    ' item goes to the tail, so items queued after it may be delivered first. If
                    ' the queue is full, the re-queue counts as a drop.
                    If item.Attempts < MaxPublishAttempts Then
                        Config.WriteToLog("PublishLoop",
                                   $"Publish attempt {item.Attempts} failed ({ex.Message}), re-queueing" &
                                   $" (topic={item.Topic})")
                        EnqueuePublishItem(item)
                    Else
                        Config.WriteToLog("PublishLoop",
                                   $"Dropping item after {item.Attempts} attempts ({ex.Message})" &
                                   $" topic={item.Topic}")
                    End If

                End Try
            Next

        Catch ex As OperationCanceledException
            ' enumeration was cancelled
        Catch ex As ObjectDisposedException
            ' _publishQueue was disposed
        End Try

    End Sub

    '----------------------------------------------------------------
    ' BuildConnectPacket() - creates the MQTT CONNECT packet
    '----------------------------------------------------------------
    Private Shared Function BuildConnectPacket(clientId As String,
                                               username As String,
                                               password As String,
                                               keepAliveSec As Integer) As Byte()

        Using ms = New MemoryStream()
            ' Protocol name + level + connect flags + keepalive
            Dim flags As Byte = CByte(&HC2)  ' cleanSession=1, username=1, password=1
            ' Constant header (0x0004 "MQTT" | 0x04 Protocol version) CONNECT | Username | Password
            ms.Write(New Byte() {&H0, &H4, &H4D, &H51, &H54, &H54, &H4, flags}, 0, 8)
            ' The keep-alive is written as a 16-bit big-endian value, so 30 becomes 00 1E. Values
            ' above 65535 lose their high bits.
            ms.WriteByte(CByte(keepAliveSec >> 8))
            ms.WriteByte(CByte(keepAliveSec And &HFF))

            ' The flags always announce username and password, so all three strings are written
            ' even when empty. MQTT requires this order.
            WriteMqttString(ms, Encoding.UTF8.GetBytes(clientId))
            WriteMqttString(ms, Encoding.UTF8.GetBytes(username))
            WriteMqttString(ms, Encoding.UTF8.GetBytes(password))

            Return WrapPacket(&H10, ms.ToArray())
        End Using
    End Function

    '----------------------------------------------------------------
    ' WrapPacket() - fixed header + remaining length + body
    '----------------------------------------------------------------
    Private Shared Function WrapPacket(packetType As Byte, body As Byte()) As Byte()
        Using ms = New MemoryStream()
            ms.WriteByte(packetType)
            WriteRemainingLength(ms, body.Length)
            ms.Write(body, 0, body.Length)
            Return ms.ToArray()
        End Using
    End Function

    ' Writes a length-prefixed (2 bytes, big endian) MQTT string
    Private Shared Sub WriteMqttString(ms As MemoryStream, data As Byte())
        ms.WriteByte(CByte(data.Length >> 8))
        ms.WriteByte(CByte(data.Length And &HFF))
        ms.Write(data, 0, data.Length)
    End Sub

    ' Writes the MQTT variable-length "remaining length" field
    Private Shared Sub WriteRemainingLength(ms As MemoryStream, length As Integer)
        Do
            ' Seven bits go into each byte, and the high bit marks that another byte follows.
            ' Example: 200 becomes 0xC8 0x01.
            Dim digit As Byte = CByte(length Mod 128)
            length \= 128
            If length > 0 Then digit = CByte(digit Or &H80)
            ms.WriteByte(digit)
        Loop While length > 0
    End Sub

    ' Reads the MQTT variable-length "remaining length" field
    Private Shared Function DecodeRemainingLength(buf As Byte(), startPos As Integer) As Integer
        Dim value As Integer = 0
        Dim multiplier As Integer = 1
        Dim pos As Integer = startPos
        Dim encodedByte As Byte
        Do
            ' This reverses WriteRemainingLength, so 0xC8 0x01 gives 72 + 1 × 128 = 200. Reading
            ' past the buffer throws, and ProcessPacket catches that.
            encodedByte = buf(pos)
            value += (encodedByte And &H7F) * multiplier
            multiplier *= 128
            pos += 1
        Loop While (encodedByte And &H80) <> 0
        Return value
    End Function

    ' Number of bytes used to encode a given remaining length
    Private Shared Function RemainingLengthSize(length As Integer) As Integer
        ' The limits are 128, 128² and 128³, the largest values that fit in 1, 2 and 3 bytes.
        If length < 128 Then
            Return 1
        ElseIf length < 16384 Then
            Return 2
        ElseIf length < 2097152 Then
            Return 3
        Else
            Return 4
        End If
    End Function

    ' Builds PUBLISH (QoS 1): 0x32 + remaining-length + topic + packetId + payload
    Private Shared Function BuildPublishPacket(topic As String, payload As String, packetId As UInt16) As Byte()
        Using ms = New MemoryStream()

            Dim tb = Encoding.UTF8.GetBytes(topic)
            WriteMqttString(ms, tb)

            ms.WriteByte(CByte(packetId >> 8))
            ms.WriteByte(CByte(packetId And &HFF))

            Dim pb = Encoding.UTF8.GetBytes(payload)
            ms.Write(pb, 0, pb.Length)

            ' 0x32 is PUBLISH with QoS 1 and no DUP or RETAIN flag.
            Return WrapPacket(&H32, ms.ToArray())
        End Using
    End Function

    '----------------------------------------------------------------
    ' Get Next packet ID
    '----------------------------------------------------------------
    Private Function GetNextPacketId() As UInt16
        ' Id 0 is not used. Once the counter passes 65535 it is reset to 1 and incremented, so the
        ' id after 65535 is 2.
        Dim nextId = Interlocked.Increment(_nextPacketId)
        If nextId > UInt16.MaxValue Then
            Interlocked.Exchange(_nextPacketId, 1)
            nextId = Interlocked.Increment(_nextPacketId)
        End If
        ' The mask keeps CUShort from overflowing if another caller pushed the counter past 65535
        ' in between.
        Return CUShort(nextId And &HFFFF)
    End Function

    '----------------------------------------------------------------
    ' SubscribeAsync
    '----------------------------------------------------------------
    Public Async Function SubscribeAsync(topic As String) As Task

        ' remember what to re-subscribe on reconnect
        _subscribedTopic = topic

        ' The topic is stored before the send, so ReconnectLoopAsync repeats the subscription even
        ' if this SUBSCRIBE fails.
        Const qos = CByte(1)

        Dim packetId = GetNextPacketId()
        Using ms = New MemoryStream()
            ms.WriteByte(CByte(packetId >> 8))
            ms.WriteByte(CByte(packetId And &HFF))

            WriteMqttString(ms, Encoding.UTF8.GetBytes(topic))
            ms.WriteByte(qos)

            Dim body = ms.ToArray()
            ' 0x82 is SUBSCRIBE with the reserved flag bits MQTT requires. The SUBACK is not
            ' awaited, so this completes once the frame is sent.
            Dim pkt = WrapPacket(&H82, body)
            Await SendFrameAsync(pkt)
        End Using
    End Function

    '----------------------------------------------------------------
    ' PublishAsync - sends a QoS 1 PUBLISH and waits for the PUBACK
    '----------------------------------------------------------------
    Public Async Function PublishAsync(topic As String, payload As String) As Task

        ' Never attempt to send on a dead socket.
        ' Caller (PublishLoop) blocks; direct callers must guard themselves.

        Dim packetId = GetNextPacketId()

        ' Reserved slot for acknowledgment (pending answer from broker)
        Dim ackTcs = New TaskCompletionSource(Of Boolean)()
        ' The slot is registered before the send, so a PUBACK decoded on the receive loop
        ' immediately after the send still finds it.
        _pendingPublishes.TryAdd(packetId, ackTcs)

        Try

            ' Build publish packet
            Dim pkt = BuildPublishPacket(topic, payload, packetId)

            ' Send the publish packet
            Await SendFrameAsync(pkt)

            ' Wait for publish acknowledgment (5 sec)
            Dim ackDelay As Task = Task.Delay(5000)
            ' A PUBACK that does not arrive within 5 s fails this attempt with a TimeoutException.
            Dim completed As Task = Await Task.WhenAny(ackTcs.Task, ackDelay)

            ' Check if publish was acknowledged
            If completed Is ackDelay Then
                Throw New TimeoutException($"PUBACK not received for packet {packetId}")
            End If

            ' Surfaces a cancellation from Cleanup() as an exception
            Await ackTcs.Task

        Finally
            ' The slot is removed on success, timeout and cancellation alike. A PUBACK that
            ' arrives later finds nothing.
            _pendingPublishes.TryRemove(packetId, Nothing)
        End Try
    End Function


    '----------------------------------------------------------------
    ' DisconnectAsync / Dispose
    '----------------------------------------------------------------
    Public Async Function DisconnectAsync() As Task

        ' no need to reconnect because manual disconnect
        _disposed = True

        Try
            ' DISCONNECT is sent before the close handshake so the broker sees an intentional
            ' disconnect.
            If _ws IsNot Nothing AndAlso _ws.State = WebSocketState.Open Then
                ' Send MQTT DISCONNECT (0xE0 0x00)
                Await SendFrameAsync({&HE0, &H0})
                Await _ws.CloseAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None)
            End If
        Catch
            ' ignored
        End Try

        ' Full graceful cleanup: cancels tokens, clears pending publishes,
        ' and raises Disconnected event if needed.
        Cleanup("Requested")

    End Function

    '----------------------------------------------------------------
    ' Cleanup: tears down the current connection state and
    ' starts the reconnect loop unless disposed or already reconnecting.
    '----------------------------------------------------------------
    Private Sub Cleanup(reason As String)
        Dim shouldReconnect As Boolean
        SyncLock _sync
            ' Only the first caller per connection gets past this check. The receive and
            ' keep-alive loops can both call Cleanup, and the second call does nothing.
            If Not _isConnected Then Return
            _isConnected = False
            ' Disposal suppresses reconnecting. An already running ReconnectLoopAsync is not
            ' started a second time.
            shouldReconnect = Not _disposed AndAlso Not _reconnecting
            If shouldReconnect Then _reconnecting = True
        End SyncLock

        _cts?.Cancel()
        ' The reset makes PublishLoop wait before its next item instead of sending onto the dead
        ' socket.
        _connectedEvent.Reset()
        Config.WriteToLog("Cleanup", $"Reason: {reason}, ShouldReconnect: {shouldReconnect}, Disposed: {_disposed}")

        ' Fail every pending PUBLISH so waiting callers don't hang
        For Each kvp In _pendingPublishes
            ' Cancellation makes the Await ackTcs.Task in PublishAsync throw. PublishLoop counts
            ' that as a failed attempt.
            kvp.Value.TrySetCanceled()
        Next
        _pendingPublishes.Clear()

        ' The event runs on whichever thread called Cleanup, and it runs before the reconnect loop
        ' is started.
        RaiseEvent Disconnected(reason)

        If shouldReconnect Then Task.Run(Function() ReconnectLoopAsync())
    End Sub

    ''' <summary>
    ''' Graceful handle disposal
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        ' This must be set before Cleanup so shouldReconnect comes out False. If the client is not
        ' connected, Cleanup returns at once.
        _disposed = True  ' prevent Cleanup() from triggering a reconnect
        Cleanup("Disposed")

        ' Unblock PublishLoop so it can exit
        _connectedEvent.Set()

        ' Signal consumers to stop — safe to call even if queues are already complete
        Try
            _publishQueue.CompleteAdding()
        Catch : End Try
        Try
            _dispatchQueue.CompleteAdding()
        Catch : End Try

        ' Join consumer threads before freeing resources
        _publishThread?.Join(3000)
        _dispatchThread?.Join(3000)

        Try
            _ws?.Dispose()
        Catch
            ' ignored
        End Try
        _cts?.Dispose()
        Try
            _publishQueue.Dispose()
        Catch : End Try
        Try
            _dispatchQueue.Dispose()
        Catch : End Try
        _connectedEvent.Dispose()

    End Sub

    '----------------------------------------------------------------
    ' Private helper: read packets until cancellation or disconnect
    '----------------------------------------------------------------
    ' The parameters capture the exact _ws/_cts references that this
    ' loop was started with, so a stale loop from a previous connection can
    ' tell that it is stale and must not clean up the current connection.
    Private Async Function ReceiveLoopAsync(myWs As ClientWebSocket, myCts As CancellationTokenSource) As Task

        Dim buffer = New Byte(65535) {}
        Dim loopStart = DateTime.UtcNow
        Dim exitReason = "unknown"
        Try
            While True
                If myCts.IsCancellationRequested Then
                    exitReason = "CtsCancelled"
                    Exit While
                End If
                If myWs.State <> WebSocketState.Open Then
                    exitReason = $"WsState={myWs.State}"
                    Exit While
                End If

                Dim totalFrameLen = 0
                Dim gotClose = False
                Dim frame As WebSocketReceiveResult

                ' Accumulate message fragments until the end of the message
                Do
                    ' Each fragment is appended after the previous ones. The buffer starts at
                    ' 64 KiB and doubles whenever a message fills it.
                    If totalFrameLen = buffer.Length Then Array.Resize(buffer, buffer.Length * 2)
                    frame = Await myWs.ReceiveAsync(New ArraySegment(Of Byte)(buffer, totalFrameLen, buffer.Length - totalFrameLen),
                                                    myCts.Token)
                    If frame.MessageType = WebSocketMessageType.Close Then
                        gotClose = True
                        Exit Do
                    End If
                    totalFrameLen += frame.Count
                Loop While Not frame.EndOfMessage

                If gotClose Then
                    exitReason = $"WsClose status={myWs.CloseStatus}, desc='{myWs.CloseStatusDescription}'"
                    Exit While
                End If

                ' Decode each complete MQTT packet from the full frame
                Dim pos As Integer = 0
                ' One WebSocket message may hold several MQTT packets. Decoding stops at the first
                ' one ProcessPacket cannot take.
                While pos < totalFrameLen
                    Dim packetLen = ProcessPacket(buffer, pos, totalFrameLen)
                    If packetLen <= 0 Then Exit While
                    pos += packetLen
                End While
            End While
        Catch ex As OperationCanceledException
            ' Only cleanup from the currently-active socket due dynamic switching - old tasks hitting timeout cause uncertain behaviour
            If _ws Is myWs Then Cleanup($"ReceiveLoopCancelled after {CInt((DateTime.UtcNow - loopStart).TotalSeconds)}s")
            Return
        Catch ex As WebSocketException
            ' Socket-level failure is unexpected; log it and tear down
            If _ws Is myWs Then
                Config.WriteToLog("ReceiveLoop", ex)
                Cleanup($"ReceiveLoopException after {CInt((DateTime.UtcNow - loopStart).TotalSeconds)}s, errorCode={ex.WebSocketErrorCode}: {ex.Message}")
            End If
            Return
        End Try
        ' Normal exit (e.g. WebSocket entered Closed state)
        If _ws Is myWs Then Cleanup($"ReceiveLoopEnded after {CInt((DateTime.UtcNow - loopStart).TotalSeconds)}s, {exitReason}")
    End Function


    '----------------------------------------------------------------
    ' Keep-Alive Loop: send PINGREQ periodically
    '----------------------------------------------------------------
    ' Check detecting:
    '   • A proxy silently killing inactive connections despite KeepAliveInterval.
    '   • Half-open socket / full network outage: the bridge only sends a
    '       PINGRESP when it is actually alive and responsive — PINGRESP is the true keep-alive.
    Private Async Function KeepAliveLoopAsync(myWs As ClientWebSocket, myCts As CancellationTokenSource) As Task

        Dim pingPkt = New Byte() {&HC0, 0}
        Dim loopStart = DateTime.UtcNow
        Dim exitReason = "unknown"
        Try
            While Not myCts.IsCancellationRequested
                ' Pings go out every 0.75 × keep-alive. The default 30 s gives a ping every 22.5 s
                ' and a timeout once 60 s pass without a PINGRESP.
                Await Task.Delay(TimeSpan.FromSeconds(_keepAliveSec * 0.75), myCts.Token)

                If myWs.State = WebSocketState.Open Then
                    If (DateTime.UtcNow - _lastPingRespTime).TotalSeconds > _keepAliveSec * 2 Then
                        ' Fail-safe executing reconnection procedure (e.g. high latency or a dead bridge)
                        If _ws Is myWs Then
                            Config.WriteToLog("KeepAlive", "No PINGRESP received, forcing reconnect")
                            Cleanup($"PingTimeout after {CInt((DateTime.UtcNow - loopStart).TotalSeconds)}s")
                        End If
                        ' Returning here skips the Cleanup at the end, because Cleanup has already
                        ' run for this socket.
                        Return
                    End If
                    Await SendFrameAsync(pingPkt)
                Else
                    exitReason = $"WsState={myWs.State}, closeStatus={myWs.CloseStatus}, desc='{myWs.CloseStatusDescription}'"
                    Exit While
                End If

            End While
            If exitReason = "unknown" Then exitReason = "CtsCancelled"
        Catch ex As OperationCanceledException
            ' Task.Delay got cancelled because _cts fired (Disposed / DisconnectAsync)
            ' Do NOT cleanup here - the owner of _cts already does cleanup.
            Return
        Catch ex As Exception
            ' Unexpected error: log it, then clean up from the currently-active socket
            If _ws Is myWs Then Config.WriteToLog("KeepAlive", ex)
            exitReason = $"Exception: {ex.Message}"
        End Try
        ' This is reached on a closed socket or an unexpected error. It is not reached on
        ' cancellation, which returns earlier.
        If _ws Is myWs Then Cleanup($"KeepAliveEnded after {CInt((DateTime.UtcNow - loopStart).TotalSeconds)}s, {exitReason}")

    End Function

    '----------------------------------------------------------------
    ' Writes out a given frame with async WebSocket.SendAsync
    '----------------------------------------------------------------
    ' Errors from SendAsync are not caught here: a loop whose server has died sees the exception.
    ' SemaphoreSlim guards concurrent WebSocketSend calls from
    '          publisher thread + keepalive thread + receive/response packages,
    '          which violates the ClientWebSocket contract (can't send two frames in parallel).
    Private Async Function SendFrameAsync(data As Byte()) As Task
        Await _sendSync.WaitAsync()
        Try
            ' When the socket is not open the frame is silently not sent. A publish in that state
            ' fails only through the 5 s PUBACK timeout or a cancellation from Cleanup.
            If _ws IsNot Nothing AndAlso _ws.State = WebSocketState.Open Then
                ' This uses the current _ws and _cts fields, not the generation a loop captured,
                ' so a stale loop's ping goes to whichever socket is current.
                Await _ws.SendAsync(New ArraySegment(Of Byte)(data), WebSocketMessageType.Binary, True, _cts.Token)
            End If
        Finally
            _sendSync.Release()
        End Try
    End Function

    ' Reconnect retry back-off.
    ' Unlimited attempts, doubles every failed attempt, capped at 60 s.
    ' Breaks immediately when _disposed is set so the thread exits cleanly on shutdown.
    Private Async Function ReconnectLoopAsync() As Task
        Dim backoff As Integer = 0   ' first attempt is immediate
        Dim attempts As Integer = 0
        Try
            Do While Not _disposed
                Try
                    attempts += 1
                    If backoff > 0 Then
                        Config.WriteToLog("Reconnect", $"Attempt #{attempts} after {backoff}s delay")
                        Await Task.Delay(TimeSpan.FromSeconds(backoff))
                    Else
                        Config.WriteToLog("Reconnect", $"Attempt #{attempts} immediately")
                    End If

                    If _disposed Then Exit Do

                    ' Dispose the old WebSocket from the previous attempt (or from Cleanup)
                    ' before creating a new one to avoid resource leaks.
                    Try
                        ' ConnectAsync overwrites both fields without disposing them, so the
                        ' previous generation is released here.
                        _ws?.Dispose()
                    Catch : End Try
                    _cts?.Dispose()

                    Await ConnectAsync()

                    ' Resubscribe if we had an active subscription.
                    If _subscribedTopic IsNot Nothing Then
                        Await SubscribeAsync(_subscribedTopic)
                    End If

                    Config.WriteToLog("Reconnect", $"Reconnected after {attempts} attempt(s)")
                    Exit Do

                Catch ex As Exception
                    Config.WriteToLog("Reconnect", $"Attempt #{attempts} failed: {ex.Message}")
                    ' The delay runs 0, 1, 2, 4, 8, 16, 32, 60, 60 … seconds. The delay itself is
                    ' not cancellable, so disposal is noticed only after it ends.
                    backoff = If(backoff = 0, 1, Math.Min(backoff * 2, 60))
                End Try
            Loop
        Finally
            ' Always clear the flag so a future Disconnect event can trigger another reconnect cycle.
            SyncLock _sync
                _reconnecting = False
            End SyncLock
        End Try
    End Function


End Class
