' Links a patient to a Stripe customer and charges or looks up that customer's charges.
' PatientStripeConfig loads the patient and stored settings, makes sure the settings point at a
' live Stripe customer, and saves card choices. Payment reads the customer id and card through its
' Config and sends the charge by one of two paths chosen by the payment method id prefix. Amounts
' arrive as decimals and go to Stripe in cents.
Imports System.Diagnostics
Imports System.Threading
Imports DAL
Imports DAL.Models
Imports Stripe

Public Class PatientStripeConfig
  Public Settings As PatientStripeSettings
  Public Property Patient As Patient
  Public Property BankAccountId As Guid
  Private ReadOnly _customerService As Customer

  ''' <summary>
  ''' Order matters: the customer service is needed for every lookup, and settings must be loaded
  ''' before any branch that calls SetCustomer. If Stripe does not know the stored id, the code
  ''' links to an existing customer or creates one. If a known customer's email differs from a valid
  ''' patient email, the customer is updated. When that update reports the customer missing, the
  ''' same link-or-create path runs, and any other error propagates.
  ''' </summary>
  Public Sub New(patientId As Guid, bankAccountId As Guid, secretKey As String)
    Dim w, comp As Integer
    ' Logs thread pool limits before and after the Stripe calls; the values do not affect the
    ' flow.
    ThreadPool.GetMaxThreads(w, comp)
    Debug.WriteLine($"A) workerThreads: {w}, completionPortThreads: {comp}")
    _customerService = New Customer(secretKey)

    Me.BankAccountId = bankAccountId
    Patient = DAL.Models.ObjectCrud(Of DAL.Models.Patient).GetOneById(patientId)
    If Patient Is Nothing Then Throw New Exception("No valid patient selected.")

    Settings = PatientStripeSettings.GetOne(patientId, bankAccountId)

    Dim cust As Stripe.Customer = _customerService.GetCustomerById(Settings.Id)
    If cust Is Nothing Then
      LinkToExistingOrCreateNewCustomer()
    ElseIf cust.Email <> Patient.Email AndAlso DAL.Clean.IsValidEmail(Patient.Email) Then
      Try
        _customerService.UpdateCustomer(cust.Id, Patient)
      Catch ex As Exception
        If ex.Message.Contains("No such customer") Then
          LinkToExistingOrCreateNewCustomer()
        Else
          Throw
        End If
      End Try
    End If


    ThreadPool.GetMaxThreads(w, comp)
    Debug.WriteLine($"B) workerThreads: {w}, completionPortThreads: {comp}")
  End Sub

  Private Sub LinkToExistingOrCreateNewCustomer()
    Dim custList As List(Of Stripe.Customer) = _customerService.SearchCustomers(Patient.FullName(), Patient.Email)
    ' When several customers match, the oldest by creation time is reused; an empty result falls
    ' through to creating one.
    Dim cust As Stripe.Customer = custList.OrderBy(Function(c) c.Created).FirstOrDefault
    If cust Is Nothing Then
      Dim newCust As Stripe.Customer = _customerService.CreateCustomer(Patient)
      SetCustomer(newCust)
    Else
      SetCustomer(cust)
    End If
  End Sub

  ''' <summary>
  ''' Saving the new id into the settings is what lets later lookups by Settings.Id find this
  ''' customer.
  ''' </summary>
  Public Sub SetCustomer(newCustomer As Stripe.Customer)
    With Settings
      .Email = newCustomer.Email
      .Name = newCustomer.Name
      .Id = newCustomer.Id
      .Save()
    End With
  End Sub

  ''' <summary>
  ''' Only a masked number ending in the last four digits and the expiry are stored, then saved
  ''' through the other overload.
  ''' </summary>
  Public Sub SetCard(pm As Stripe.PaymentMethod)
    Dim c As New PatientStripeSettings.CardDetails
    With c
      .Id = pm.Id
      .Number = $"**** **** **** {pm.Card.Last4}"
      .ExpYear = CInt(pm.Card.ExpYear)
      .ExpMonth = CInt(pm.Card.ExpMonth)
    End With
    SetCard(c)
  End Sub

  Public Sub SetCard(card As PatientStripeSettings.CardDetails)
    Settings.Card = card
    Settings.Save()
  End Sub

  Public Sub ClearCard()
    ' Returns early when no card is stored, so no save is made.
    If Settings.Card Is Nothing Then Exit Sub
    Settings.Card = Nothing
    Settings.Save()
  End Sub

End Class

Public Class Payment
  Private Const NoCardRegistered As String = "Patient has no card registered for payment."
  Private Const PaymentDescriptionMaxLength As Integer = 22
  Private ReadOnly _sc As Config

  Public Sub New(sc As Config)
    _sc = sc
  End Sub

  Public Sub New(patientId As Guid, bankAccountId As Guid)
    _sc = New Config(patientId, bankAccountId)
  End Sub

  ''' <summary>
  ''' Returns the first charge whose OrderNumber metadata equals orderNumber, fetching pages only
  ''' until it matches. If nothing matches and amount is positive, amount is compared in the
  ''' smallest currency unit against charges near the latest logged date whose message contains the
  ''' order number. A logged 10:00 accepts charges created strictly after 9:55 and before 10:05
  ''' local time.
  ''' </summary>
  Public Function GetChargeByOrderNumber(orderNumber As String, Optional amount As Long = 0) As Charge
    Dim cs As New ChargeService()

    Dim myOptions = New ChargeListOptions With {.Customer = _sc.CurrentPatientStripeConfig.Settings.Id}
    ' Every page of the customer's charges is walked, not only the newest.
    Dim charges = cs.ListAutoPaging(myOptions, _sc.RequestOptions)
    Dim c As Charge = charges.FirstOrDefault(Function(item) _
        item.Metadata.ContainsKey("OrderNumber") AndAlso item.Metadata("OrderNumber") = orderNumber)


    If c Is Nothing And amount > 0 Then
      Dim safeOrderNumber As String = If(orderNumber, String.Empty).Replace("'", "''")
      Dim datePaid As Date = DatabaseUtils.ExecuteScalarAsDate($"select top(1) Date from VelbeDexTrials where message like '%{safeOrderNumber}%' order by date desc")

      Dim interval = New TimeSpan(0, 5, 0)
      c = charges.FirstOrDefault(Function(item) item.Created.ToLocalTime > datePaid - interval _
          AndAlso item.Created.ToLocalTime < datePaid + interval _
          AndAlso item.Amount = amount)
    End If

    Return c
  End Function

  Public Function GetPaymentIntentById(paymentIntentId As String) As PaymentIntent
    Dim ps As New PaymentIntentService()
    Return ps.Get(paymentIntentId, Nothing, _sc.RequestOptions)
  End Function

  ''' <summary>
  ''' Throws before contacting Stripe when the settings hold no card, or a card without an id.
  ''' </summary>
  Public Function ChargeCurrentPatient(amount As Decimal, description As String, metadata As Dictionary(Of String, String)) As String
    Dim stripeSettings = _sc.CurrentPatientStripeConfig.Settings
    If stripeSettings.Card Is Nothing OrElse String.IsNullOrEmpty(stripeSettings.Card.Id) Then
      Throw New Exception(NoCardRegistered)
    End If

    Return Charge(stripeSettings.Id, stripeSettings.Card.Id, amount, description, metadata)
  End Function

  Public Function Charge(customerId As String, pmId As String, amount As Decimal, description As String, Optional metadata As Dictionary(Of String, String) = Nothing) As String
    description = CleanDescription(description)

    ' Ids starting with card_ are legacy card sources sent through the Charges API; other ids go
    ' through a PaymentIntent.
    Dim v1 As Boolean = pmId.StartsWith("card_")

    If v1 Then
      Return ChargeV1(customerId, pmId, amount, description, metadata)
    Else
      Return ChargeV2(customerId, pmId, amount, description, metadata)
    End If
  End Function

  ''' <summary>
  ''' Keeps ASCII characters outside the excluded set, pads to at least five with dashes, then
  ''' passes the result to MyTrim with the 22 limit. For example, Hé &lt;x&gt; becomes H x and then
  ''' H x--.
  ''' </summary>
  Private Function CleanDescription(description As String) As String
    Dim EXCLUDED_CHARACTERS As New List(Of Char) From {"<"c, ">"c, "\"c, "'"c, """"c, "*"c}
    Dim cleanDescr As New Text.StringBuilder()
    For Each ch As Char In description
      If ch < ChrW(128) AndAlso Not EXCLUDED_CHARACTERS.Contains(ch) Then
        cleanDescr.Append(ch)
      End If
    Next
    Dim paddedDescr As String = cleanDescr.ToString.PadRight(5, "-"c)
    Return StringProcessing.MyTrim(paddedDescr, PaymentDescriptionMaxLength, False, True)
  End Function

  Private Function ChargeV1(customerId As String, cardId As String, amount As Decimal, description As String, metadata As Dictionary(Of String, String)) As String
    Dim cs As New ChargeService()

    Dim myCharge = New ChargeCreateOptions With {
      .Amount = GetCentAmount(amount),
      .Currency = _sc.CurrentStripeConfig.Currency,
      .Description = description,
      .Customer = customerId,
      .Source = cardId,
      .Metadata = metadata
    }

    Dim result As Charge = cs.Create(myCharge, _sc.RequestOptions)

    If result.Status <> "succeeded" Then
      Throw New Exception($"{result.FailureCode} {result.FailureMessage}")
    End If

    Return result.Id
  End Function

  Private Function ChargeV2(customerId As String, pmId As String, amount As Decimal, description As String, metadata As Dictionary(Of String, String)) As String
    Dim ps As New PaymentIntentService

    ' Confirm and OffSession make Stripe attempt the payment at once on the saved method, without
    ' the customer present.
    Dim myPaymentIntent = New PaymentIntentCreateOptions() With {
      .Customer = customerId,
      .PaymentMethod = pmId,
      .Amount = GetCentAmount(amount),
      .Currency = _sc.CurrentStripeConfig.Currency,
      .Description = description,
      .Confirm = True,
      .OffSession = True,
      .Metadata = metadata
      }

    Dim pi As PaymentIntent = ps.Create(myPaymentIntent, _sc.RequestOptions)

    ' On success the produced charge id is returned, as ChargeV1 does; otherwise the status,
    ' decline code and message are joined with semicolons into the exception.
    If pi.Status = "succeeded" Then
      Return pi.LatestChargeId
    Else
      Dim err As String = pi.Status
      If pi.LastPaymentError IsNot Nothing Then
        err = StringProcessing.MyAppend(err, pi.LastPaymentError.DeclineCode, "; ", 99999)
        err = StringProcessing.MyAppend(err, pi.LastPaymentError.Message, "; ", 99999)
      End If
      Throw New Exception(err)
    End If
  End Function

  ''' <summary>
  ''' Math.Round on a Decimal rounds halves to even: 12.345 becomes 1234.5 and then 1234 cents,
  ''' while 12.355 becomes 1236.
  ''' </summary>
  Private Function GetCentAmount(amount As Decimal) As Long
    Return Convert.ToInt64(Math.Round(amount * 100))
  End Function
End Class
