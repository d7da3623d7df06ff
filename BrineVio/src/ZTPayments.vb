' Charges NeedsToPay records through one of four gateways, chosen by the bank account's
' AccountType. Each step is recorded in the VelbeDexTrials table, and the outcome is applied to
' ledgers, patient messages and departure stops. ProcessVelbeDexPayment is the entry point: after
' checking connectivity and ledgers, it either rechecks an order number already stored on the
' record or saves a new number and places a fresh order, and both paths end in ProcessResponse or
' HandlePaymentFailure. A failure either schedules a day-level retry (Pending, ZtRetryCount
' raised) or marks the record Failed. AddSpztToNeedToPay and CheckForAutoBills create the
' NeedsToPay and ledger rows that later calls charge. RetryOk is per-instance state the caller
' reads after a call, while the order counter and the payment method id are shared by all
' instances.
Imports DAL
Imports DAL.Models
Imports Udp

Public Class ZTPayments

    ''' <summary>
    ''' Set by RejectWithMessage, HandlePaymentFailure and MarkAsFailedAfterSaveError to say whether
    ''' the record was left for another attempt. The approval path does not set it, so a value from
    ''' an earlier call on the same instance remains until the next rejection or failure overwrites
    ''' it.
    ''' </summary>
    Public Property RetryOk As Boolean

    ''' <summary>
    ''' Used only by CheckForAutoBills, to price auto-bill ledgers that are not payments.
    ''' </summary>
    Private ReadOnly _productCalculations As Accounts.ProductCalculations

    ''' <summary>
    ''' Shared cache for GetZtPaymentMethodId; Guid.Empty means not yet loaded.
    ''' </summary>
    Private Shared _ztPmId As Guid


    Public Sub New()
        If _productCalculations Is Nothing Then _productCalculations = New Accounts.ProductCalculations()
    End Sub

    ''' <summary>
    ''' Runs one charge attempt for a NeedsToPay record. It returns True when the record ends paid,
    ''' or when an order already issued for it was rechecked and kept; it returns False on any
    ''' rejection, and RetryOk then tells the caller whether the record was left Pending. The order
    ''' of steps matters: ledger repair must come before the paid check, and the order number is
    ''' saved before the gateway call.
    ''' </summary>
    Public Function ProcessVelbeDexPayment(ntp As NeedsToPay) As Boolean

        Try
            ' No connection and a failed gateway initialisation are the only rejections here that
            ' pass allowRetry; both happen before any request reaches a gateway, so the record
            ' goes back to Pending.
            If Not IsOnline() Then Return RejectWithMessage(ntp, "No internet connection", True)
            If Not LedgerIsReady(ntp) Then Return RejectWithMessage(ntp, "No matching ledger")
            ' Must run before LedgerAlreadyPaid: it turns old-style ledgers that carry a
            ' PaidAmount with no payment behind them back into unpaid ones, which could otherwise
            ' read as already paid.
            FixOldPaymentLedgers(ntp)
            Dim alreadyPaid = LedgerAlreadyPaid(ntp)
            ' A paid ledger is tolerated only in the single-junction case CanHandlePaidLedger
            ' accepts. alreadyPaid is then passed to the recheck, so an approved status does not
            ' allocate the payment a second time.
            If alreadyPaid AndAlso Not CanHandlePaidLedger(ntp) Then Return False
            ' ZTPaymentAccount holds the BankAccount id; a missing row is a permanent rejection.
            Dim bankAccount = ObjectCrud(Of BankAccount).GetOneById(ntp.ZTPaymentAccount)
            If bankAccount Is Nothing Then Return RejectWithMessage(ntp, "Invalid bank account")

            ' GetProvider throws for an unknown AccountType, and the catch below turns that into a
            ' Failed record.
            Dim provider = GetProvider(bankAccount)
            Dim initialised = provider.Initialise(bankAccount.ZTCertificatePath,
                                               bankAccount.ZTLogPath)
            If Not initialised Then Return RejectWithMessage(ntp, "Payment Gateway API initialization failed", True)

            ' The constructor reads ntp.OrderNumber. A stored number means an order may already
            ' exist at the gateway; otherwise it makes a fresh number that is not yet saved.
            Dim order = New OrderDetails(ntp)
            If order.PreviouslyIssued Then
                RecheckExistingOrder(ntp, order, provider, bankAccount, alreadyPaid)
                ' Returns True when the recheck found the order paid, and also when it was
                ' rejected, since PreviouslyIssued then stays True. Only a recheck that generated
                ' a new number falls through to place a new order.
                If order.IsPaid Or order.PreviouslyIssued Then Return True
            End If

            ' Saving the number first means a crash or timeout inside PlaceNewOrder leaves a
            ' record that the next run finds with a number, so it rechecks that order instead of
            ' placing another.
            UpdateNtpWithOrderNo(ntp, order.Number)
            PlaceNewOrder(ntp, order, provider, bankAccount)

            ' ProcessResponse sets IsPaid only on PaymentApproved, so every other gateway result
            ' returns False.
            Return order.IsPaid
        Catch ex As Exception
            ' Any exception from the steps above lands here and is always written to the file log.
            ztpEventLog.WriteToFileLog(ex.ToString())
            ' Errors whose message contains one of these phrases are still logged and rejected,
            ' but are not sent to the error reporter.
            Dim ignoreErrors As New List(Of String) From {
                "Patient has no stripe card set",
                "Your card does not support this type of purchase"}
            If Not ignoreErrors.Any(Function(x) ex.Message.Contains(x)) Then modLocalSettings.ErrorSender.SendError("ZTPayments - ProcessVelbeDexPayment", ex)
            ' An exception ends as Failed, not Pending, because allowRetry is left False.
            Return RejectWithMessage(ntp, $"Error processing transaction: {ex.Message}")
        End Try

    End Function

    ''' <summary>
    ''' A paid ledger is accepted only when all of these hold: this NeedsToPay already had an order
    ''' number, exactly one ledger and one payment junction exist, and that payment used the
    ''' VelbeDex method. Any other paid state is rejected as Failed.
    ''' </summary>
    Private Function CanHandlePaidLedger(ntp As NeedsToPay) As Boolean
        ' Only PreviouslyIssued is read here. When no order number is stored, the constructor
        ' still generates one, which advances the shared order counter.
        Dim order = New OrderDetails(ntp)
        If Not order.PreviouslyIssued Then Return RejectWithMessage(ntp, "Ledger already paid (or part-paid)")
        Dim ledgers = ObjectCrud(Of Ledger).GetList($"NeedsToPayID = '{ntp.NeedstoPayID}'")
        If ledgers.Count <> 1 Then Return RejectWithMessage(ntp, "Ledger already paid (or part-paid)")
        Dim ledger = ledgers(0)
        Dim payments = ObjectCrud(Of LedgerPaymentJunction).GetList($"LedgerID = '{ledger.LedgerID}'")
        If payments.Count <> 1 Then Return RejectWithMessage(ntp, "Ledger already paid (or part-paid)")
        Dim payment = ObjectCrud(Of Payment).GetOneById(payments(0).PaymentID)
        Dim method = payment.PaymentMethod().GetMethod()
        If method <> PaymentMethod.Methods.VelbeDex Then Return RejectWithMessage(ntp, "Ledger already paid (or part-paid)")
        Return True
    End Function

    ''' <summary>
    ''' Returns False so callers can write Return RejectWithMessage(...). The message is logged as
    ''' an error trial and written to DetailedStatus. The record is saved as Pending when allowRetry
    ''' is True and as Failed otherwise, and RetryOk mirrors allowRetry.
    ''' </summary>
    Private Function RejectWithMessage(ntp As NeedsToPay, msg As String, Optional allowRetry As Boolean = False) As Boolean
        RetryOk = allowRetry
        LogInVelbeDexTrials(ntp.NeedstoPayID, msg, ZtMessageTypes.ZtError)
        With ntp
            .SetStatus(If(allowRetry, NeedsToPay.Statuses.Pending, NeedsToPay.Statuses.Failed))
            .DetailedStatus = msg
            .Save()
        End With
        Return False
    End Function

    Private Function LedgerIsReady(ntp As NeedsToPay) As Boolean
        ' Zero linked ledgers means none was created, for example when AddSpztToNeedToPay saved
        ' the record but failed before the ledger. Such a record is rejected as Failed.
        Dim count = DatabaseUtils.ExecuteScalarAsInteger($"SELECT COUNT(*) FROM Ledgers WHERE NeedsToPayID = '{ntp.NeedstoPayID}'")
        Return (count > 0)
    End Function

    Private Sub FixOldPaymentLedgers(ntp As NeedsToPay)
        ' old payment ledgers (pre Apr 2020) placed to be paid at the start of the scheduled payment
        Dim oldLedgers = ObjectCrud(Of Ledger).GetList($"NeedsToPayID = '{ntp.NeedstoPayID}' AND PaidAmount > 0 AND Billed = 0 AND (select count(*) from LedgerPaymentJunction where LedgerID=Ledgers.LedgerID) = 0")
        oldLedgers.ForEach(Sub(l)
                               With l
                                   ' Moves the amount into Total and clears the paid state, so a
                                   ' ledger with PaidAmount 50 becomes Total 50, PaidAmount 0,
                                   ' Paid False.
                                   .Total = .PaidAmount
                                   .PaidAmount = 0
                                   .Paid = False
                                   ' Saved through UdpSave.DoUdpSave, the same path used for new
                                   ' ledgers in AddSpztToNeedToPay and CheckForAutoBills.
                                   UdpSave.DoUdpSave(l)
                               End With
                           End Sub)
    End Sub

    Private Shared Function LedgerAlreadyPaid(ntp As NeedsToPay) As Boolean
        Dim ledgers = ObjectCrud(Of Ledger).GetList($"NeedsToPayID = '{ntp.NeedstoPayID}'")
        ' True if at least one linked ledger is marked Paid, which includes a set where only some
        ' are paid.
        Return ledgers.Any(Function(l) l.Paid)
    End Function

    ''' <summary>
    ''' Places a new charge under the number already saved by UpdateNtpWithOrderNo. Every provider
    ''' field must be set before GenerateLogText and ProcessPayment read them.
    ''' </summary>
    Private Sub PlaceNewOrder(ntp As NeedsToPay, order As OrderDetails, provider As PaymentProviders.IPaymentProvider, bankAccount As BankAccount)
        With provider
            .OrderNumber = order.Number
            .BankAccountId = bankAccount.BankAccountID
            .PatientId = ntp.PatientID
            .Amount = clsMiscClasses.RoundMoney(ntp.Amount)
            .CustReference = ntp.CCHolderName
            .CcNumber = ntp.CCNumber
            .ExpiryMonth = ntp.CCExpiryMonth
            .ExpiryYear = ntp.CCExpiryYear
            .Cvn = ntp.CCCVN
        End With

        ' Send the request
        Dim msg = $"Request sent to {bankAccount.AccountType}: {provider.GenerateLogText()}"
        ' The request is logged before the call, so a trial row exists even if ProcessPayment
        ' throws.
        LogInVelbeDexTrials(ntp.NeedstoPayID, msg, ZtMessageTypes.Payment)

        Dim response As PaymentProviders.GatewayResponse
        ' In debug mode no gateway call is made. A fixed approved response is built instead, so
        ' the full success path (allocation, status update, stop removal) runs without charging.
        If modLocalSettings.IsDebugMode() Then
            response = New PaymentProviders.GatewayResponse With {
                .SummaryCode = PaymentProviders.GatewayResponse.SummaryCodeStatus.PaymentApproved,
                .ResponseCode = "ResponseCode",
                .Text = "Text",
                .ReceiptNo = "ReceiptNo"
                }
        Else
            response = provider.ProcessPayment()
        End If
        ' The response is logged before it is processed, so the trial history keeps the raw result
        ' even if processing fails.
        LogResponse(bankAccount, ntp, response)
        ProcessResponse(ntp, order, bankAccount, response)

    End Sub

    ''' <summary>
    ''' Writes the gateway's log entry, prefixed with the bank account type, as a Payment trial row.
    ''' Both new orders and rechecks use it.
    ''' </summary>
    Private Sub LogResponse(bankAccount As BankAccount, ntp As NeedsToPay, gatewayRes As PaymentProviders.GatewayResponse)
        Dim accountType = bankAccount.AccountType
        Dim responseText = gatewayRes.GenerateLogEntry()
        Dim msg = $"{accountType} response: {responseText}"
        LogInVelbeDexTrials(ntp.NeedstoPayID, msg, ZtMessageTypes.Payment)
    End Sub

    ''' <summary>
    ''' Asks the gateway for the status of the stored order number and passes the result to
    ''' ProcessRecheckResponse. That call leaves the order paid, rejected, or reset with a new
    ''' number for the caller to place.
    ''' </summary>
    Private Sub RecheckExistingOrder(ntp As NeedsToPay, order As OrderDetails, provider As PaymentProviders.IPaymentProvider, ba As BankAccount, Optional doNotAllocate As Boolean = False)

        ' Recheck a previously issued order
        With provider
            .BankAccountId = ba.BankAccountID
            .PatientId = ntp.PatientID
            .OrderNumber = order.Number
            .Amount = ntp.Amount
        End With
        ' GetOrderStatus relies on the BankAccountId, PatientId, OrderNumber and Amount set just
        ' above.
        Dim gatewayRes = provider.GetOrderStatus()

        LogResponse(ba, ntp, gatewayRes)

        ProcessRecheckResponse(ntp, order, ba, gatewayRes, doNotAllocate)
    End Sub

    Private Sub ProcessRecheckResponse(ntp As NeedsToPay,
                                       order As OrderDetails,
                                       ba As BankAccount,
                                       res As PaymentProviders.GatewayResponse,
                                       Optional doNotAllocate As Boolean = False)

        ' Only PaymentApproved and the two error codes are handled here; every other code falls
        ' through to the retry and rejection logic below.
        Select Case res.SummaryCode

            Case PaymentProviders.GatewayResponse.SummaryCodeStatus.PaymentApproved

                ProcessResponse(ntp, order, ba, res, doNotAllocate)
                Exit Sub

            Case PaymentProviders.GatewayResponse.SummaryCodeStatus.PaymentError, PaymentProviders.GatewayResponse.SummaryCodeStatus.NoPayment

                ' "No matching payment" (or NoPayment, PayPal's NOTPRESENT) means the gateway has no
                ' record of the old order number. A new number is generated and the caller places a
                ' fresh order.
                If res.SummaryCode = PaymentProviders.GatewayResponse.SummaryCodeStatus.NoPayment OrElse If(res.Text, "").IndexOf("No matching payment", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    With order
                        .GenerateOrderNumber()
                        .IsPaid = False
                        .PreviouslyIssued = False
                    End With
                    ' Logged as Checking rather than Payment, since no charge outcome is known
                    ' yet.
                    Dim msgErr = $"Recheck: {res.GenerateDetailedStatus()}"
                    LogInVelbeDexTrials(ntp.NeedstoPayID, msgErr, ZtMessageTypes.Checking)
                    Exit Sub
                End If
        End Select

        ' Most likely payment error. Check if last attempt of the day
        If ntp.ZtRetryCount > 0 Then
            ' Payment failed but this is a day-level retry; issue a new order
            With order
                .GenerateOrderNumber()
                .IsPaid = False
                .PreviouslyIssued = False
            End With
            Dim msgRetry = $"Day-level retry {ntp.ZtRetryCount}: prior order declined ({res.GenerateDetailedStatus()}). Issuing new order."
            LogInVelbeDexTrials(ntp.NeedstoPayID, msgRetry, ZtMessageTypes.Payment)
            Exit Sub
        End If

        ' Rejected payment (or error re-checking order status)
        With order
            .IsPaid = False
            .PreviouslyIssued = True
        End With
        Dim msg = $"Recheck REJECT: {res.GenerateDetailedStatus()}"
        LogInVelbeDexTrials(ntp.NeedstoPayID, msg, ZtMessageTypes.Payment)
        HandlePaymentFailure(ntp, res)

    End Sub

    ''' <summary>
    ''' Applies a gateway result from either path. PreviouslyIssued is set first, whatever the code,
    ''' so a recheck that reaches here always ends the caller's run without a new order.
    ''' </summary>
    Private Sub ProcessResponse(ntp As NeedsToPay,
                                order As OrderDetails,
                                ba As BankAccount,
                                gatewayRes As PaymentProviders.GatewayResponse,
                                Optional doNotAllocate As Boolean = False)

        order.PreviouslyIssued = True

        Select Case gatewayRes.SummaryCode

            Case PaymentProviders.GatewayResponse.SummaryCodeStatus.PaymentApproved

                ' PAID
                order.IsPaid = True
                ' NoOfAttempts is read as stored; UpdateNtpForRetry resets it to 0 each time a
                ' retry is scheduled.
                Dim ok = $"Transaction SUCCESS after {StringProcessing.PluralizeAsRequired(ntp.NoOfAttempts, "attempt")}"
                LogInVelbeDexTrials(ntp.NeedstoPayID, ok, ZtMessageTypes.Payment)
                ' Skipped when the ledger was already paid before this run, so the same money is
                ' not allocated twice.
                If Not doNotAllocate Then
                    ' Allocate payment to PCP/ledger
                    Dim paymentAllocate As New Accounts.AllocatePayment With {
                        .Patient = ObjectCrud(Of Patient).GetOneById(ntp.PatientID),
                        .Ledgers = ObjectCrud(Of Ledger).GetList($"NeedsToPayID = '{ntp.NeedstoPayID}'"),
                        .Amount = ntp.Amount,
                        .BankAccountId = ntp.ZTPaymentAccount,
                        .PaymentPrefix = SystemSettings.PaymentPrefixes.ZER,
                        .Last4 = StringProcessing.MyTrim(ntp.CCNumber, 4, True),
                        .CardExpiry = CcExpiryAsDate(ntp.CCExpiryMonth, ntp.CCExpiryYear),
                        .Source = "VelbeDex Service",
                        .ReceiptNumber = gatewayRes.ReceiptNo
                    }
                    paymentAllocate.Allocate()
                End If

                ' Mark NTP/CL as paid
                UpdateNtpSuccess(ntp, gatewayRes)
                ' Earlier failure messages and departure stops are cleared only after the Success
                ' update has been attempted.
                RemoveZtStops(ntp.PatientID)
                Exit Sub

            Case Else

                ' REJECTED
                order.IsPaid = False
                ' Every non-approved code, errors included, goes to the failure handler, which
                ' chooses between a retry and a final failure.
                HandlePaymentFailure(ntp, gatewayRes)

        End Select

    End Sub

    ''' <summary>
    ''' Chooses between a day-level retry and a final failure, then applies the side effects in
    ''' turn: SMS, stop clean-up, a new patient message or departure stop, a trial row, and the
    ''' NeedsToPay update. RetryOk ends True only when the retry state was saved.
    ''' </summary>
    Private Sub HandlePaymentFailure(ntp As NeedsToPay, gatewayRes As PaymentProviders.GatewayResponse)

        Dim failureReason = gatewayRes.GetFailureReasonText()
        Dim detail = gatewayRes.GenerateDetailedStatus()
        Dim statusCode = StringProcessing.AddSpacesToPascalCase(gatewayRes.SummaryCode.ToString(), False)
        Dim useRetries = SystemSettings.GetCachedSystemSettings(10).ZtUseRetries
        ' All three must hold: retries enabled in system settings, a failure the response marks as
        ' retryable, and fewer retries used than MaxDayRetries.
        Dim canRetry = useRetries AndAlso gatewayRes.IsRetryableFailure() AndAlso ntp.ZtRetryCount < NeedsToPay.MaxDayRetries

        RetryOk = canRetry

        If canRetry Then
            Dim newRetryCount = ntp.ZtRetryCount + 1
            ' The next attempt is set for 08:00 on the day newRetryCount days ahead. With
            ' ZtRetryCount 0, retry 1 is tomorrow at 08:00; with ZtRetryCount 1, retry 2 is two
            ' days from today at 08:00.
            Dim nextRetryAt = Date.Today.AddDays(newRetryCount).AddHours(8)
            ' The SMS marks its warning as final when this retry is the last allowed, that is,
            ' when newRetryCount equals MaxDayRetries.
            Dim isFinalSmsWarning = (newRetryCount = NeedsToPay.MaxDayRetries)
            ZTEmail.SendRetryableSms(ntp, failureReason, newRetryCount, isFinalSmsWarning)
            ' Old failure notices are cleared before the new arrival message is added, so the
            ' patient's message shows the latest retry count.
            RemoveZtStops(ntp.PatientID)
            ' A retry leaves an arrival message rather than a departure stop; only the final
            ' failure creates a stop. The text starts with the prefix RemoveZtStops matches.
            CreateArrivalMessage(ntp.PatientID, $"ZT payment failed ({newRetryCount} of {NeedsToPay.MaxDayRetries}): {failureReason}")
            Dim msgRetry = $"Transaction {statusCode} (retryable). Retry {newRetryCount} of {NeedsToPay.MaxDayRetries} scheduled for {modLocalSettings.FormatLocalDateTime(nextRetryAt)}. Amount: {ntp.Amount:c}"
            LogInVelbeDexTrials(ntp.NeedstoPayID, msgRetry, ZtMessageTypes.Payment)
            ' If the retry state cannot be saved, RetryOk is cleared and the record is saved as
            ' Failed instead.
            If Not UpdateNtpForRetry(ntp, gatewayRes, newRetryCount, nextRetryAt) Then
                RetryOk = False
                MarkAsFailedAfterSaveError(ntp)
            End If
            Exit Sub
        End If

        ' A non-retryable result reached with ZtRetryCount at MaxDayRetries or more is reported as
        ' retries exhausted, and otherwise as permanent. The cause changes only the SMS and the
        ' log text.
        Dim isRetryExhaustion = ntp.ZtRetryCount >= NeedsToPay.MaxDayRetries
        Dim cause = If(isRetryExhaustion, "retries exhausted", "permanent failure")
        ZTEmail.SendPermanentFailureSms(ntp, failureReason, isRetryExhaustion, NeedsToPay.MaxDayRetries)
        ' Removing the earlier notices first lets the final departure stop replace the arrival
        ' message left by earlier retries.
        RemoveZtStops(ntp.PatientID)
        CreateDepartureStop(ntp.PatientID, $"ZT payment failed (final): {failureReason}")

        Dim msg = $"Transaction {statusCode} ({cause}). Amount: {ntp.Amount:c}, Detail: {detail}"
        LogInVelbeDexTrials(ntp.NeedstoPayID, msg, ZtMessageTypes.Payment)

        ' Update NeedsToPay table and Ledger table
        UpdateNtpFail(ntp, gatewayRes)

    End Sub

    ''' <summary>
    ''' Persists a day-level retry: new count, next retry time, receipt and date from the response,
    ''' DetailedStatus trimmed to 1500 characters, and status Pending. NoOfAttempts restarts at 0.
    ''' On any exception it reports and returns False, so HandlePaymentFailure can fall back to
    ''' Failed.
    ''' </summary>
    Private Function UpdateNtpForRetry(ntp As NeedsToPay, res As PaymentProviders.GatewayResponse, newRetryCount As Integer, nextRetryAt As Date) As Boolean
        Try
            With ntp
                .ZtRetryCount = newRetryCount
                .ZtNextRetryAt = nextRetryAt
                .NoOfAttempts = 0
                .ReceiptNumber = res.ReceiptNo
                .TransactionDate = res.TransactionDate
                .DetailedStatus = StringProcessing.MyTrim($"Retry {newRetryCount} of {NeedsToPay.MaxDayRetries} scheduled for {modLocalSettings.FormatLocalDateTime(nextRetryAt)}. Last: {res.GenerateDetailedStatus()}", 1500)
                .SetStatus(NeedsToPay.Statuses.Pending)
                .Save()
            End With
            ' The last two arguments fill AffectedTables and AffectedRows.
            LogInVelbeDexTrials(ntp.NeedstoPayID, $"Scheduled for retry {newRetryCount} at {modLocalSettings.FormatLocalDateTime(nextRetryAt)}.", ZtMessageTypes.Payment, "NeedsToPay", "1")
            Return True
        Catch ex As Exception
            modLocalSettings.ErrorSender.SendError("ZTPayments - UpdateNtpForRetry", ex)
            LogInVelbeDexTrials(ntp.NeedstoPayID, $"Unable to update NeedsToPay for retry: {ex.Message}", ZtMessageTypes.ZtError)
            ztpEventLog.WriteToFileLog(ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fallback after a failed retry save: it tries to store Failed with a fixed DetailedStatus. If
    ''' that save also throws, the error is only reported and the record keeps whatever the store
    ''' last held.
    ''' </summary>
    Private Sub MarkAsFailedAfterSaveError(ntp As NeedsToPay)
        Try
            ntp.SetStatus(NeedsToPay.Statuses.Failed)
            ntp.DetailedStatus = "Unable to persist retry state; see error report"
            ntp.Save()
            LogInVelbeDexTrials(ntp.NeedstoPayID, "Retry save failed; marked as Failed to prevent fast-loop retry.", ZtMessageTypes.ZtError)
        Catch fatal As Exception
            modLocalSettings.ErrorSender.SendError("ZTPayments - MarkAsFailedAfterSaveError", fatal)
        End Try
    End Sub

    ''' <summary>
    ''' Removes both kinds of notice HandlePaymentFailure creates: departure stops by prefix, and
    ''' patient messages whose text starts with the same prefix. It then sends an Arrivals UDP
    ''' event. Stops made with other text, such as the CreateDepartureStop default or the joined
    ''' issues from AddSpztToNeedToPay, are not matched. Errors are reported and swallowed, so
    ''' clean-up problems do not reach the payment flow.
    ''' </summary>
    Friend Shared Sub RemoveZtStops(patientId As System.Guid)
        Try
            Arrival.RemoveDepartureStopsByPrefix(patientId, "ZT payment failed")
            Dim stops = ObjectCrud(Of PatientsMessage).GetList($"PatientID = '{patientId}' AND Message LIKE 'ZT payment failed%'")
            For Each [stop] In stops
                [stop].Delete()
            Next
            modLocalSettings.SendUdp(Udp.SlEventTypes.Arrivals)
        Catch ex As Exception
            modLocalSettings.ErrorSender.SendError("ZTPayments - RemoveZtStops", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Joins the cleaned year and month as year/month/01 and parses the result with the current
    ''' culture. A parsed month M returns day 1 of month M+1, so a card ending in month M is dated
    ''' just past it. Input that does not parse returns a fixed fallback date instead of throwing.
    ''' </summary>
    Public Shared Function CcExpiryAsDate(oMonth As Object, oYear As Object) As DateTime
        Dim m1 = Clean.CleanString(oMonth, "", False)
        Dim y1 = Clean.CleanString(oYear, "", False)
        Dim x1 = $"{y1}/{m1}/01" ' e.g. 21/04
        Dim d1 As DateTime
        If Not Date.TryParse(x1, d1) Then Return New DateTime(2001, 1, 1)
        Return d1.AddMonths(1)

    End Function

    Private Shared Function GetProvider(ba As BankAccount) As PaymentProviders.IPaymentProvider

        ' AccountType must match exactly, including the lowercase "stripe". An unknown type
        ' throws, and ProcessVelbeDexPayment catches that and marks the record Failed.
        Select Case ba.AccountType
            Case "Bank"
                Return New PaymentProviders.clsPaywayRequest(ba)
            Case "PayPal"
                Return New PaymentProviders.clsPayPalRequest(ba)
            Case "eWay"
                Return New PaymentProviders.clsEwayRequest(ba)
            Case "stripe"
                Return New PaymentProviders.ClsStripe(ba)
            Case Else
                Throw New Exception("Invalid payment provider")
        End Select

    End Function

    Private Sub CreateArrivalMessage(patientId As System.Guid, message As String)
        Try
            ' Insert into the patientsmessages table
            Dim msg As New PatientsMessage()
            With msg
                .PatientID = patientId
                .DeliverAt = "Arrival"
                .Message = StringProcessing.MyTrim(message, 500)
                .Save()
            End With

        Catch ex As Exception
            ThrowIfSqlError(ex)
            modLocalSettings.ErrorSender.SendError("ZTPayments - CreateArrivalMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills Flags with the connection-state bits listed in InternetConnectionState.
    ''' </summary>
    <Runtime.InteropServices.DllImport("wininet.dll", SetLastError:=True)>
    Private Shared Sub InternetGetConnectedState(ByRef Flags As UInteger, ByVal Reserved As UInteger)
    End Sub

    ''' <summary>
    ''' Bit flags, so several can be set at once in the value InternetGetConnectedState writes.
    ''' </summary>
    Enum InternetConnectionState As Integer
        INTERNET_CONNECTION_MODEM = 1
        INTERNET_CONNECTION_LAN = 2
        INTERNET_CONNECTION_PROXY = 4
        INTERNET_RAS_INSTALLED = 16
        INTERNET_CONNECTION_OFFLINE = 32
        INTERNET_CONNECTION_CONFIGURED = 64
    End Enum

    ''' <summary>
    ''' Online unless the OFFLINE bit (32) is set. Flags 18 (LAN 2 plus RAS 16) give 18 And 32 = 0,
    ''' so True; flags 32 give False. A flag word left at 0 also counts as online, so this detects
    ''' an offline state rather than proving a connection.
    ''' </summary>
    Public Shared Function IsOnline() As Boolean
        Dim Desc As UInteger = 0
        Dim Reserved As UInteger = 0

        InternetGetConnectedState(Desc, Reserved)

        Return (Desc And InternetConnectionState.INTERNET_CONNECTION_OFFLINE) = 0
    End Function

    ''' <summary>
    ''' Appends one row to VelbeDexTrials per call, with a new id and the database server's
    ''' GETDATE() time. Message, MessageType, AffectedTables and AffectedRows are cut to 1000, 50,
    ''' 50 and 25 characters. Since the payment flow calls it throughout, its error rule matters:
    ''' SQL errors other than a "Timeout expired" InvalidOperationException are logged and reported
    ''' but not thrown, while anything else is rethrown to the calling step.
    ''' </summary>
    Public Shared Sub LogInVelbeDexTrials(needsToPayId As Guid, message As String, messageType As ZtMessageTypes, Optional affectedTables As String = "", Optional affectedRow As String = "")
        Try

            message = message.Replace("'", "''")
            Using conn As New SqlClient.SqlConnection(DatabaseUtils.GetConnectionString())
                Dim command As New SqlClient.SqlCommand("INSERT INTO VelbeDexTrials (VelbeDexTrialID, NeedsToPayID ,Date ,Message ,MessageType ,AffectedTables ,AffectedRows) VALUES (@VelbeDexTrialID, @NeedsToPayID, GETDATE(), @Message, @MessageType, @AffectedTables, @AffectedRows)", conn)

                command.Parameters.Add("@VelbedexTrialID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid()
                command.Parameters.Add("@NeedsToPayID", SqlDbType.UniqueIdentifier).Value = needsToPayId
                command.Parameters.Add("@Message", SqlDbType.VarChar).Value = Clean.TrimString(message, 1000)
                ' Stores the enum member's name, not its number.
                command.Parameters.Add("@MessageType", SqlDbType.VarChar).Value = Clean.TrimString(messageType.ToString(), 50)
                command.Parameters.Add("@AffectedTables", SqlDbType.VarChar).Value = Clean.TrimString(affectedTables, 50)
                command.Parameters.Add("@AffectedRows", SqlDbType.VarChar).Value = Clean.TrimString(affectedRow, 25)

                conn.Open()
                command.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Dim exText = ex.ToString()
            ' The exception is classified by searching its full ToString text, which includes
            ' inner exceptions and the stack trace, for these markers.
            Dim handledErrors = exText.Contains("ErrorCode=-2146232060") OrElse
                             exText.Contains("System.Data.SqlClient.SqlException")
            Dim isTimeout = exText.Contains("System.InvalidOperationException: Timeout expired")
            If handledErrors AndAlso Not isTimeout Then
                ztpEventLog.WriteToEventAndFileLogs("Ixmenex AddVelbeDexTrials failed" & exText, EventLogEntryType.Information)
                modLocalSettings.ErrorSender.SendError("VelbeDex Payment - AddVelbeDexTrials failed", ex)
            Else
                Throw
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors LogInVelbeDexTrials; keep the two error rules in step.
    ''' </summary>
    Public Shared Async Function LogInVelbeDexTrialsAsync(needsToPayId As Guid, message As String, messageType As ZtMessageTypes, Optional affectedTables As String = "", Optional affectedRow As String = "") As Task
        Try

            message = message.Replace("'", "''")
            Using conn As New SqlClient.SqlConnection(DatabaseUtils.GetConnectionString())
                Dim command As New SqlClient.SqlCommand("INSERT INTO VelbeDexTrials (VelbeDexTrialID, NeedsToPayID, Date, Message, MessageType, AffectedTables, AffectedRows) VALUES (@VelbeDexTrialID, @NeedsToPayID, GETDATE(), @Message, @MessageType, @AffectedTables, @AffectedRows)", conn)

                command.Parameters.Add("@VelbeDexTrialID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid()
                command.Parameters.Add("@NeedsToPayID", SqlDbType.UniqueIdentifier).Value = needsToPayId
                command.Parameters.Add("@Message", SqlDbType.VarChar).Value = Clean.TrimString(message, 1000)
                command.Parameters.Add("@MessageType", SqlDbType.VarChar).Value = Clean.TrimString(messageType.ToString(), 50)
                command.Parameters.Add("@AffectedTables", SqlDbType.VarChar).Value = Clean.TrimString(affectedTables, 50)
                command.Parameters.Add("@AffectedRows", SqlDbType.VarChar).Value = Clean.TrimString(affectedRow, 25)

                Await conn.OpenAsync()
                Await command.ExecuteNonQueryAsync()
            End Using
        Catch ex As Exception
            Dim exText = ex.ToString()
            Dim handledErrors = exText.Contains("ErrorCode=-2146232060") OrElse
                             exText.Contains("System.Data.SqlClient.SqlException")
            Dim isTimeout = exText.Contains("System.InvalidOperationException: Timeout expired")
            If handledErrors AndAlso Not isTimeout Then
                ztpEventLog.WriteToEventAndFileLogs("Ixmenex AddVelbeDexTrials failed" & exText, EventLogEntryType.Information)
                modLocalSettings.ErrorSender.SendError("VelbeDex Payment - AddVelbeDexTrials failed", ex)
            Else
                Throw
            End If
        End Try

    End Function

    ''' <summary>
    ''' Looks up the PaymentMethod.Methods.VelbeDex record once and keeps its id in a shared field
    ''' for all instances. Nothing for a Guid is Guid.Empty, so while the lookup yields Guid.Empty
    ''' it is repeated on each call.
    ''' </summary>
    Public Shared Function GetZtPaymentMethodId() As Guid
        If _ztPmId = Nothing Then _ztPmId = PaymentMethod.GetOneByMethod(PaymentMethod.Methods.VelbeDex).PaymentMethodID
        Return _ztPmId
    End Function

    ''' <summary>
    ''' Stores the approval: receipt, the transaction date (also used as the settlement date), the
    ''' trimmed detail and status Success. It also clears the day-level retry state: count 0 and a
    ''' fixed early ZtNextRetryAt. Exceptions are reported and logged but not thrown, so
    ''' ProcessResponse still goes on to remove the failure stops.
    ''' </summary>
    Private Sub UpdateNtpSuccess(ntp As NeedsToPay,
                                 res As PaymentProviders.GatewayResponse)
        Try
            With ntp
                .ReceiptNumber = res.ReceiptNo
                .TransactionDate = res.TransactionDate
                .SettlementDate = res.TransactionDate
                .DetailedStatus = StringProcessing.MyTrim(res.GenerateDetailedStatus(), 1500)
                .ZtRetryCount = 0
                .ZtNextRetryAt = New Date(1900, 1, 1)
                .SetStatus(NeedsToPay.Statuses.Success)
                .Save()
            End With
            LogInVelbeDexTrials(ntp.NeedstoPayID, "NeedsToPay table updated.", ZtMessageTypes.DbUpdate, "NeedsToPay", "1")
        Catch ex As Exception
            modLocalSettings.ErrorSender.SendError("ZTPayments - UpdateNtpSuccess failed", ex)
            LogInVelbeDexTrials(ntp.NeedstoPayID, $"Unable to update NeedsToPay table: {ex.Message}", ZtMessageTypes.ZtError)
            ztpEventLog.WriteToFileLog(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Stores a final failure as Failed. ZtRetryCount and ZtNextRetryAt are left unchanged, so an
    ''' exhausted record keeps its count. Errors are reported, not thrown.
    ''' </summary>
    Private Sub UpdateNtpFail(ntp As NeedsToPay,
                              res As PaymentProviders.GatewayResponse)
        Try
            With ntp
                .ReceiptNumber = res.ReceiptNo
                .TransactionDate = res.TransactionDate
                .DetailedStatus = StringProcessing.MyTrim(res.GenerateDetailedStatus(), 1500)
                .SetStatus(NeedsToPay.Statuses.Failed)
                .Save()
            End With
            LogInVelbeDexTrials(ntp.NeedstoPayID, "NeedsToPay table updated for Error and Rejected Payments.", ZtMessageTypes.DbUpdate, "NeedsToPay", "1")
        Catch ex As Exception
            modLocalSettings.ErrorSender.SendError("ZTPayments - UpdateNtpFail", ex)
            LogInVelbeDexTrials(ntp.NeedstoPayID, $"Unable to update NeedsToPay table (Error and Rejected): {ex.Message}", ZtMessageTypes.ZtError)
            ztpEventLog.WriteToFileLog(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the other update methods this has no catch, so a save failure reaches
    ''' ProcessVelbeDexPayment's handler before any order is placed.
    ''' </summary>
    Private Sub UpdateNtpWithOrderNo(ntp As NeedsToPay, orderNo As String)
        With ntp
            .OrderNumber = orderNo
            .Save()
        End With
        LogInVelbeDexTrials(ntp.NeedstoPayID, $"Order Number created {orderNo}", ZtMessageTypes.DbUpdate, "NeedsToPay", "1")
    End Sub

    Friend Shared Sub CreateDepartureStop(patientId As Guid, Optional message As String = "VelbeDex transfer failed")
        Arrival.CreateDepartureStop(patientId, message)
        ' Send UDP to patient departure notifying of ZT failure
        modLocalSettings.SendUdp(Udp.SlEventTypes.Arrivals)
    End Sub

    ''' <summary>
    ''' Turns an Spzt into a NeedsToPay record and one ledger, after checking that the payment
    ''' source for the care program's bank account type is usable. Validation issues do not stop the
    ''' insert: the record is saved as Failed with the issues joined by "; ", an email and a
    ''' departure stop are raised, and the new id is still returned. A non-timeout SQL error during
    ''' the inserts returns Guid.Empty; other exceptions are rethrown.
    ''' </summary>
    Public Function AddSpztToNeedToPay(spzt As Spzt, Optional source As String = "Scheduled Payment") As Guid

        Dim emailType As ZtEmailType
        Dim cc As New CreditCard.CreditCard(spzt.PCPID, spzt.PatientID)
        Dim patient = cc.Patient
        Dim pcp = cc.Pcp
        Dim ba = pcp.GetBankAccount()
        Dim preValidationIssues As New List(Of String)

        ' Matches the same exact AccountType strings as GetProvider; an unknown type adds no
        ' issues here.
        Select Case ba.AccountType
            Case "Bank"
                ' For a card account, the issues are whatever the CreditCard object already
                ' reports.
                preValidationIssues = cc.Errors
            Case "PayPal"
                Dim pp As New PayPal.clsPayPal(modLocalSettings.CurrentIxmenexSku)
                pp.CheckForNewlyApprovedPa(spzt.PatientID)
                Dim paId = pp.PreApprovalKeyFromPatientID(spzt.PatientID)
                If paId = "" Then
                    preValidationIssues.Add("No PayPal PreApproval agreement has been created.")
                Else
                    ' An agreement that is not Approved is refreshed from PayPal and then checked
                    ' again. If it is still not Approved, or the refresh reported an error, the
                    ' agreement is treated as lacking credit.
                    Dim paStatus = pp.CheckPAStatus(paId, spzt.PaymentAmount)
                    If paStatus <> PayPal.PPPreAuthStatus.Approved Then
                        Dim e = pp.UpdatePADetails(paId) ' Check status from PayPal
                        If e <> "" Then preValidationIssues.Add($"Unable to check PayPal agreement status: {e}")
                    End If
                    If preValidationIssues.Count = 0 AndAlso pp.CheckPAStatus(paId, spzt.PaymentAmount) = PayPal.PPPreAuthStatus.Approved Then
                        With cc
                            ' The agreement key is stored as the card number, so PlaceNewOrder
                            ' later passes it to the provider as CcNumber.
                            .CardNumber = paId
                            .CardName = patient.FullName
                        End With
                    Else
                        preValidationIssues.Add("PayPal PreApproval agreement does not have enough credit. Create a new one.")
                    End If
                End If

            Case "eWay"

                ' The saved token is used as the card number. An empty token is recorded as an
                ' issue, but the token is still copied.
                Dim ewaySettings = PatientEwaySettings.GetOne(pcp.PatientID, pcp.ZTPaymentAccount)
                If String.IsNullOrWhiteSpace(ewaySettings.Token) Then
                    preValidationIssues.Add($"No credit card has been saved with eWay.")
                End If
                With cc
                    .CardName = patient.FullName
                    .CardNumber = ewaySettings.Token
                End With

            Case "stripe"

                Try 'Stripe Validate
                    ' Any exception while reading the Stripe configuration becomes an issue
                    ' message instead of aborting the insert, and is also reported.
                    Dim config As New StripeSl.Config(pcp.PatientID, pcp.ZTPaymentAccount)
                    Dim configValidationResult = config.CurrentStripeConfig.Validate(False)
                    If configValidationResult.Status = StripeSl.StripeConfig.Validation.Statuses.Failed Then
                        ' A failed config validation replaces the whole issue list with its own
                        ' errors.
                        preValidationIssues = configValidationResult.Errors
                    ElseIf config.CurrentPatientStripeConfig.Settings.Card Is Nothing Then
                        preValidationIssues.Add("No credit card has been saved with stripe.")
                    End If
                    With cc
                        .CardName = config.CurrentPatientStripeConfig.Settings.Name
                        ' Keeps only the masked last four digits, or the text "None set" when no
                        ' card is saved.
                        .CardNumber = If(config.CurrentPatientStripeConfig.Settings?.Card Is Nothing,
                                         "None set",
                                         $"**** {config.CurrentPatientStripeConfig.Settings.Card.Last4()}")
                    End With
                Catch ex As Exception
                    modLocalSettings.ErrorSender.SendError("ZTPayments - AddSpzTtoNeedToPay - stripe", ex)
                    preValidationIssues.Add(ex.Message)
                End Try
        End Select

        ' NeedsToPay is saved first so the ledger can carry its id. A failure between the two
        ' saves leaves a record without a ledger, which LedgerIsReady later rejects.
        Try
            ' Insert into the needstopay table, and then into the ledgers table
            Dim newNtp As New NeedsToPay()
            Dim ledger As Ledger

            With newNtp
                .PatientID = patient.PatientID
                .ParentID = patient.ParentID
                .PCPID = spzt.PCPID
                .PatientEmail = patient.Email
                .PatientMobilePhone = patient.MobilePhone
                .CCHolderName = StringProcessing.MyTrim(cc.CardName, 200)
                .CCNumber = cc.CardNumber
                .CCExpiryMonth = CStr(cc.ExpiryMonth)
                .CCExpiryYear = CStr(cc.ExpiryYear)
                .Amount = spzt.PaymentAmount
                .ZTPaymentAccount = pcp.ZTPaymentAccount
                .Message = source
                ' A record with issues is saved directly as Failed; one without issues is Pending.
                .SetStatus(If(preValidationIssues.Count > 0, NeedsToPay.Statuses.Failed, NeedsToPay.Statuses.Pending))
                .DetailedStatus = String.Join("; ", preValidationIssues)
                .Save()
            End With

            ' Insert into the ledgers table
            ledger = New Ledger()
            With ledger
                .PatientID = patient.PatientID
                .ParentID = patient.ParentID
                .UserID = patient.PreferredDoctorID
                .DoctorID = patient.PreferredDoctorID
                .PatientsCareProgramID = spzt.PCPID
                ' The ledger uses the system Unassigned product, with the full payment amount as
                ' Total.
                .ProductID = Product.GetSystemProduct(Product.SystemProducts.Unassigned).ProductID
                .Total = spzt.PaymentAmount
                .NeedsToPayID = newNtp.NeedstoPayID
            End With
            UdpSave.DoUdpSave(ledger)

            LogInVelbeDexTrials(newNtp.NeedstoPayID, newNtp.CreateLogMessage(source), ZtMessageTypes.Payment)

            ' Check for notification settings
            If preValidationIssues.Count > 0 Then
                Dim subject = $"VelbeDex Scheduled Payment Failure: {String.Join("; ", preValidationIssues)}"
                ' Picks the email type by account type; any other type leaves emailType at its
                ' default value.
                Select Case ba.AccountType
                    Case "Bank"
                        emailType = ZtEmailType.CcInvalidCard
                    Case "PayPal"
                        emailType = ZtEmailType.PpDeclined
                    Case "eWay", "stripe"
                        emailType = ZtEmailType.EWayDeclined
                End Select
                ZTEmail.SendMessages(newNtp, subject, emailType, subject)

                CreateDepartureStop(spzt.PatientID, String.Join("; ", preValidationIssues))

                ' Syslog for the failure
                LogInVelbeDexTrials(newNtp.NeedstoPayID, subject, ZtMessageTypes.ZtError)
            End If

            Return newNtp.NeedstoPayID

        Catch ex As Exception
            ' ThrowIfSqlError rethrows every exception except non-timeout SQL errors, so only
            ' those reach the logging and the Nothing return below.
            ThrowIfSqlError(ex)
            ztpEventLog.WriteToFileLog(ex.ToString())

            ' ======================================================================================================='
            ' This syslog entry should NOT used by the dashboard processing widget as we do not have an NTP record.
            '========================================================================================================='
            Dim safeMsg = $"{patient.FullName} | {spzt.PaymentAmount:c} | FAILED to mark ledger for ZT payment | {source}"
            LogInVelbeDexTrials(Guid.Empty, safeMsg, ZtMessageTypes.ZtError)
            modLocalSettings.ErrorSender.SendError("ZTPayments - AddToNeedToPay", ex, {$"patientId: {patient.PatientID}",
                $"patientName: {patient.FullName}"})
            ' Nothing in a Guid function returns Guid.Empty.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Rethrows unless the exception text marks a SQL error that is not a timeout. The caller
    ''' therefore swallows non-timeout SQL errors and lets everything else propagate. The markers
    ''' are the same as in LogInVelbeDexTrials.
    ''' </summary>
    Private Sub ThrowIfSqlError(ex As Exception)
        Dim exText = ex.ToString()
        Dim handledErrors = exText.Contains("ErrorCode=-2146232060") OrElse
                         exText.Contains("System.Data.SqlClient.SqlException")
        Dim isTimeout = exText.Contains("System.InvalidOperationException: Timeout expired")
        If Not (handledErrors AndAlso Not isTimeout) Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Per-instance guard: a call made while another is running on the same instance returns at
    ''' once. It is cleared after the loop even when an exception ended it.
    ''' </summary>
    Private _checkingAutoBills As Boolean = False

    ''' <summary>
    ''' For each due AutoBill that has no NeedsToPay yet, creates a NeedsToPay and a ledger, links
    ''' them, and adds the next AutoBill in the series as a new row. Because the catch sits outside
    ''' the loop, any exception stops the whole run and later bills wait for the next call.
    ''' </summary>
    Public Sub CheckForAutoBills()
        'Cleans up any remaining autobills that had a ledger error
        Try
            If _checkingAutoBills Then Exit Sub
            _checkingAutoBills = True
            Dim whereList As New List(Of String)
            With whereList
                ' Both sides are cut to midnight, so a bill is due once its NextDate is today or
                ' earlier, whatever its time of day.
                .Add($"DATEADD(D, 0, DATEDIFF(D, 0, NextDate )) <= DATEADD(D, 0, DATEDIFF(D, 0, GETDATE()))")
                ' Bills already linked to a NeedsToPay are skipped; the link set further down is
                ' what keeps a bill from being processed twice.
                .Add($"(NeedsToPayID IS NULL or NeedsToPayID = '{Guid.Empty.ToString()}')")
                .Add($"Fee > 0")
                ' A PCPID that points at a missing care program excludes the bill; an empty one is
                ' allowed.
                .Add($"(PCPID IS NULL OR PCPID = '{Guid.Empty.ToString()}' OR PCPID IN (SELECT PatientsCareProgramID FROM PatientsCarePrograms))")
            End With
            Dim autoBills = ObjectCrud(Of AutoBill).GetList(String.Join(" AND ", whereList))
            For Each autoBill In autoBills
                ztpEventLog.WriteToFileLog($"Starting AutoBill process for AutoBillID {autoBill.AutoBillID}")
                'First get the patient...
                Dim patient = ObjectCrud(Of Patient).GetOneById(autoBill.PatientID)
                ' Throws into the outer catch, which ends processing for this bill and all
                ' remaining ones.
                If patient Is Nothing Then Throw New Exception("PatientId not found")
                Dim newNtp As New NeedsToPay
                With newNtp
                    .Date = autoBill.NextDate
                    .PatientID = Guid.NewGuid()
                    .PatientID = patient.PatientID
                    .ParentID = patient.ParentID
                    .SetCcHolderName(patient.FullName())
                    .PatientEmail = patient.Email
                    .PatientMobilePhone = patient.MobilePhone
                    .CCNumber = ""
                    .PCPID = autoBill.PCPID
                    .Amount = autoBill.Fee
                    .ZTPaymentAccount = autoBill.BankAccountID
                    .Message = "AutoBill"
                    .Save()
                End With
                Dim autoBillLedger = New Ledger

                With autoBillLedger
                    .PatientID = patient.PatientID
                    .ParentID = patient.ParentID
                    .UserID = patient.PreferredDoctorID
                    .DoctorID = patient.PreferredDoctorID
                    .PatientsCareProgramID = autoBill.PCPID
                    .NeedsToPayID = newNtp.NeedstoPayID
                    .ProductID = autoBill.ProductID
                    ' When the ledger reports IsPayment, the fee becomes Total as is. Otherwise
                    ' ProductCalculations works out fee, GST, state tax, quantity, billed flag and
                    ' total from the product id and the fee.
                    If .IsPayment Then
                        .Total = autoBill.Fee
                    Else
                        Dim autoBillLedgerVar = _productCalculations.GetProductFromId(autoBill.ProductID, False, 0, 1, autoBill.Fee)
                        .Fee = autoBillLedgerVar.Fee
                        .GST = autoBillLedgerVar.GSTPayable
                        .StateTax = autoBillLedgerVar.StateTaxPayable
                        .Quantity = autoBillLedgerVar.Quantity
                        .Billed = autoBillLedgerVar.Billed
                        .Total = autoBillLedgerVar.Total
                    End If
                End With

                UdpSave.DoUdpSave(autoBillLedger)
                With autoBill
                    ' Linking the bill here removes it from the due query, so the next run does
                    ' not bill it again.
                    .NeedsToPayID = newNtp.NeedstoPayID
                    .Save()
                End With

                ztpEventLog.WriteToFileLog($"AutoBill processed. ntpId: {newNtp.NeedstoPayID}")

                Dim nextNextDate = GetNextAutoBillDate(autoBill.NextDate, autoBill.Frequency)
                ' A successor is created only while it still falls inside EndDate: Weekly with
                ' NextDate day D gives D+7, created when EndDate is D+7 or later. The new row has
                ' no NeedsToPayID, so the due query picks it up once its date arrives.
                If autoBill.EndDate.Date >= nextNextDate Then
                    ztpEventLog.WriteToFileLog($"AutoBill - creating new from AutoBillID: {autoBill.AutoBillID}")

                    Dim newAutoBill = New AutoBill
                    With newAutoBill
                        .PatientID = autoBill.PatientID
                        .PCPID = autoBill.PCPID
                        .ProductID = autoBill.ProductID
                        .Frequency = autoBill.Frequency
                        .Fee = autoBill.Fee
                        .NextDate = nextNextDate
                        .EndDate = autoBill.EndDate
                        .BankAccountID = autoBill.BankAccountID
                        .Save()
                    End With
                    ztpEventLog.WriteToFileLog("AutoBill - created new")
                End If

            Next
        Catch ex As Exception
            modLocalSettings.ErrorSender.SendError("ZTPayments - CheckForAutoBills", ex)
            ztpEventLog.WriteToFileLog($"Error: ZTPayments - CheckForAutoBills: {ex.Message}, {ex.StackTrace}")
        End Try
        _checkingAutoBills = False
    End Sub

    ''' <summary>
    ''' Adds the interval named by frequency to the date part of the last NextDate. The week-based
    ''' values add 7, 14, 21, 28, 42, 56 or 84 days, Monthly and Quarterly add 1 or 3 calendar
    ''' months, and unrecognised text falls back to 7 days. A month step from day 31 lands on the
    ''' last day of a shorter month.
    ''' </summary>
    Private Function GetNextAutoBillDate(lastNextDate As Date, frequency As String) As Date
        lastNextDate = lastNextDate.Date
        Select Case frequency
            Case "Weekly" : Return DateAdd(DateInterval.Day, 7, lastNextDate)
            Case "Fortnightly" : Return DateAdd(DateInterval.Day, 7 * 2, lastNextDate)
            Case "ThreeWeekly" : Return DateAdd(DateInterval.Day, 7 * 3, lastNextDate)
            Case "FourWeekly" : Return DateAdd(DateInterval.Day, 7 * 4, lastNextDate)
            Case "Monthly" : Return DateAdd(DateInterval.Month, 1, lastNextDate)
            Case "SixWeekly" : Return DateAdd(DateInterval.Day, 7 * 6, lastNextDate)
            Case "Quarterly" : Return DateAdd(DateInterval.Month, 3, lastNextDate)
            Case "EightWeekly" : Return DateAdd(DateInterval.Day, 7 * 8, lastNextDate)
            Case "TwelveWeekly" : Return DateAdd(DateInterval.Day, 7 * 12, lastNextDate)
            Case Else : Return DateAdd(DateInterval.Day, 7, lastNextDate)
        End Select
    End Function

    ''' <summary>
    ''' Number is 14 digits of server time (yyyyMMddHHmmss) followed by a shared counter. The
    ''' counter rises with every number made, for new orders and for rechecks that regenerate one,
    ''' so the first one ends in "0". Numbers made in the same second differ by the counter, which
    ''' restarts with the process.
    ''' </summary>
    Private Class OrderDetails
        Public Property Number As String
        Public Property PreviouslyIssued As Boolean
        Public Property IsPaid As Boolean

        ''' <summary>
        ''' Shared by all instances in the process. CanHandlePaidLedger also advances it when it
        ''' builds an OrderDetails for a record without a number.
        ''' </summary>
        Private Shared _orderOrdinal As Integer

        Public Sub New(ntp As NeedsToPay)
            ' A stored number means an order may exist at the gateway, so it is flagged
            ' PreviouslyIssued and counts as paid only if the record already has status Success.
            If String.IsNullOrWhiteSpace(ntp.OrderNumber) Then
                GenerateOrderNumber()
                PreviouslyIssued = False
                IsPaid = False
            Else
                Number = ntp.OrderNumber
                PreviouslyIssued = True
                IsPaid = (ntp.GetStatus() = NeedsToPay.Statuses.Success)
            End If
        End Sub

        Public Sub GenerateOrderNumber()
            ' The counter is appended without padding: 14 time digits plus counter 0 give 15
            ' characters, and plus counter 10 give 16, so numbers grow longer as the counter
            ' rises.
            Number = $"{MyDateAndTime.GetServerTime():yyyyMMddHHmmss}{_orderOrdinal}"
            _orderOrdinal += 1
        End Sub

    End Class

End Class
