' Listens on two message subscriptions for the results of payment-link sessions and acts on each
' one. A session message goes through ProcessResponse, which classifies it by its metadata. It
' then pays the listed ledgers, saves the card, or both, sends UDP notifications, records a
' departure stop when a link was sent, and deletes the session's short URL. A failure message is
' forwarded as a UDP event and written to the event log. Both subscriptions are set up once in the
' constructor, and every handler reports exceptions through ErrorSender instead of letting them
' escape.
Imports Accounts
Imports DAL
Imports ErrorReporter
Imports StripeSl

Public Class StripeResponseMonitor
    Private SubSession As PubnubSl.Subscription(Of StripeSl.Session)
    Private SubFail As PubnubSl.Subscription(Of CardCaptureFailResponse)
    Public Sub New()
        InitSubscriptions()
    End Sub

    Private Sub InitSubscriptions()
        ' The Nothing checks make a second call to InitSubscriptions a no-op, so a handler is
        ' never attached twice.
        If SubSession Is Nothing Then
            SubSession = New PubnubSl.Subscription(Of StripeSl.Session)
            SubSession.Init()
            AddHandler SubSession.MessageReceived, AddressOf SubSession_MessageReceived
        End If
        If SubFail Is Nothing Then
            SubFail = New PubnubSl.Subscription(Of CardCaptureFailResponse)
            SubFail.Init()
            AddHandler SubFail.MessageReceived, AddressOf PubNubSubFail_MessageReceived
        End If
    End Sub

    Private Sub SubSession_MessageReceived(session As StripeSl.Session)
        Try
            ProcessResponse(session)
        Catch ex As Exception
            ' Any exception from ProcessResponse is reported here and then swallowed.
            ErrorSender.SendError("StripeResponseMonitor - _pubnubSub_MessageReceived", ex)
        End Try
    End Sub
    Private Enum ResCases
        Capture
        Payment
        PaymentAndCapture
    End Enum

    Private Sub ProcessResponse(session As Session)
        Dim metadata = New GetSessionReq.MetadataClass(session.Metadata)
        Dim resCase As ResCases
        ' With no ledger ids the session was only a card registration, even if SaveForNextTime is
        ' set. With ledger ids, SaveForNextTime decides whether the card is also stored.
        If metadata.LedgerIds.Count = 0 Then
            resCase = ResCases.Capture
        Else
            If metadata.SaveForNextTime Then
                resCase = ResCases.PaymentAndCapture
            Else
                resCase = ResCases.Payment
            End If
        End If

        Dim stripePm As New StripeSl.PaymentMethod(metadata.PatientId, metadata.BankAccountId)
        ' The payment path is wrapped so Payment and PaymentAndCapture share it. It reads the
        ' payment method through the payment intent, allocates the amount to the ledgers and sends
        ' ledger events. It returns the PiPm so PaymentAndCapture can save that same card.
        Dim pm As New Func(Of StripeSl.PaymentMethod.PiPm)(
            Function()
                Dim stripePiPm = stripePm.GetFromPaymentIntentId(session.PaymentIntentId)
                Dim accounts = PayLedgers(metadata, session.AmountTotal, stripePiPm)
                SendUdpLedgersUpdated(metadata, accounts)
                Return stripePiPm
            End Function)
        Select Case resCase
            Case ResCases.Capture
                ' A capture-only session carries a setup intent, not a payment intent, so the card
                ' is read through SetupIntentId.
                Dim cardPm = stripePm.GetFromSetupIntentId(session.SetupIntentId)
                SetCard(metadata, cardPm)
                SendUdpCardCaptured(metadata)
            Case ResCases.Payment
                pm.Invoke()
            Case ResCases.PaymentAndCapture
                Dim res = pm.Invoke
                SetCard(metadata, res.Pm)
                SendUdpCardCaptured(metadata)
        End Select
        ' This runs after every case and catches its own errors, so a failure there does not stop
        ' the short URL deletion.
        CreateDepartureStopIfLinkWasSent(metadata, resCase, session.AmountTotal)

        ' Deletion comes last. If any earlier step throws, the short URL is kept.
        StripeSl.Lambda.DeleteShortUrl(metadata.DataKey)
    End Sub


    Private Sub CreateDepartureStopIfLinkWasSent(metadata As GetSessionReq.MetadataClass, resCase As ResCases, amountRaw As Nullable(Of Long))
        Try
            ' A matching batch and patient record means the session came from a sent link. Without
            ' one, no stop is created.
            Dim item = Models.EmailSmsItem.GetOne(String.Format("BatchID = '{0}' AND PatientID = '{1}'", metadata.RequestId, metadata.PatientId))
            If item Is Nothing Then Exit Sub

            ' AmountTotal is in the smallest currency unit. For example, 12345 becomes 123.45 and
            ' is shown as currency in the note.
            Dim amount = CDec(DAL.clean.CleanNumberLong(amountRaw)) / 100
            Dim note As String
            Select Case resCase
                Case ResCases.Capture
                    note = "Card registered via link"
                Case ResCases.PaymentAndCapture
                    note = String.Format("Paid {0:c} via link, card saved", amount)
                Case Else 'ResCases.Payment
                    note = String.Format("Paid {0:c} via link", amount)
            End Select

            ZTPayments.CreateDepartureStop(metadata.PatientId, note)
        Catch ex As Exception
            ErrorSender.SendError("StripeResponseMonitor - CreateDepartureStopIfLinkWasSent", ex)
        End Try
    End Sub

    Private Sub SendUdpCardCaptured(metadata As GetSessionReq.MetadataClass)
        ' The event is addressed by patient id. PubNubSubFail_MessageReceived reuses this event
        ' type, so the "Card capture" value is what separates success from failure.
        SendUdp(Udp.SlEventTypes.SlSaveCardSuccess, metadata.PatientId, New Specialized.NameValueCollection From {
                    {"Card capture", "success"},
                    {"RequestId", metadata.RequestId.ToString()}
                })
    End Sub

    Private Sub SendUdpLedgersUpdated(metadata As GetSessionReq.MetadataClass, allocatorRes As AllocatePayment.Res)
        ' One SlUpdateLedger event is sent per ledger id, and all of them carry the same payment
        ' id. If allocatorRes is Nothing, the ?. chain yields Nothing before CleanString.
        metadata.LedgerIds.ForEach(Sub(ledgerId)
                                       SendUdp(Udp.SlEventTypes.SlUpdateLedger, ledgerId,
                                               New Specialized.NameValueCollection From {
                                                        {"RequestId", metadata.RequestId.ToString()},
                                                        {"PatientId", metadata.PatientId.ToString()},
                                                        {"PaymentId", clean.CleanString(allocatorRes?.Payment.PaymentID)}
                                                    })
                                   End Sub)
    End Sub

    Private Sub SetCard(metadata As GetSessionReq.MetadataClass, pm As Stripe.PaymentMethod)
        ' The bank account supplies the Stripe API key under which the payment method is stored
        ' for the patient.
        Dim bankAccount = Models.BankAccount.GetOneById(metadata.BankAccountId)
        Dim stripeConfig = New PatientStripeConfig(metadata.PatientId, metadata.BankAccountId, bankAccount.StripeApikey)
        stripeConfig.SetCard(pm)
    End Sub

    Private Function PayLedgers(metadata As GetSessionReq.MetadataClass, amountRaw As Nullable(Of Long), piPm As StripeSl.PaymentMethod.PiPm) As AllocatePayment.Res
        'Pay ledgers
        Dim paymentPrefix = If(metadata.Source = "Checkout", Models.SystemSettings.PaymentPrefixes.AlphaPayCheckout, Models.SystemSettings.PaymentPrefixes.AlphaPayFullScreen)

        Dim Allocator As New AllocatePayment With {.Source = metadata.Source,
                                                   .Amount = CDec(DAL.clean.CleanNumberLong(amountRaw)) / 100,
                                                   .BankAccountId = metadata.BankAccountId,
                                                   .Ledgers = Models.Ledger.GetList(DatabaseUtils.CreateWhereInClause("LedgerID", metadata.LedgerIds)),
                                                   .Last4 = piPm.Pm.Card.Last4,
                                                   .CardExpiry = StripeSl.PaymentMethod.GetExpiryDate(piPm.Pm),
                                                   .Patient = Models.Patient.GetCachedPatient(metadata.PatientId),
                                                   .PaymentPrefix = paymentPrefix,
                                                   .ReceiptNumber = piPm.GetChargeId()
                                                  }
        ' The allocation result is returned so the ledger events can include its payment id.
        Return Allocator.Allocate()
    End Function

    Private Sub PubNubSubFail_MessageReceived(message As CardCaptureFailResponse)
        Try
            ' The failure status from the message fills the "Card capture" field, and its Details
            ' are passed along.
            SendUdp(Udp.SlEventTypes.SlSaveCardSuccess, message.PatientId,
                    New Specialized.NameValueCollection From {
                        {"Card capture", message.Status},
                        {"RequestId", message.RequestId.ToString()},
                        {"Details", message.Details}
                    })
            ztpEventLog.WriteToFileLog("PubNubSubFail_MessageReceived", message.ToArray)
        Catch ex As Exception
            ErrorSender.SendError("StripeResponseMonitor - PubNubSubFail_MessageReceived", ex)
        End Try
    End Sub
End Class
