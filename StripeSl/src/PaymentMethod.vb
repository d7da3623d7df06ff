' Reads and removes Stripe payment methods for the patient's customer, using the request options
' and customer id from the Config given at construction. Methods can be fetched from a setup
' intent, from a payment intent or by id. GetCards turns card methods into masked CardDetails and
' flags the one matching the customer's default source. DeleteCard detaches or deletes according
' to the id prefix.
Imports Stripe
Imports DAL.Models
Imports DAL

Public Class PaymentMethod
  Private ReadOnly _sc As Config

  Public Sub New(sc As Config)
    _sc = sc
  End Sub

  Public Sub New(patientId As Guid, bankAccountId As Guid)
    _sc = New Config(patientId, bankAccountId)
  End Sub

  Public Function GetFromSetupIntentId(setupIntentId As String) As Stripe.PaymentMethod
    Dim sis As New SetupIntentService
    ' The setup intent is read only for its payment method id, which a second call then fetches.
    Dim si = sis.Get(id:=setupIntentId, options:=Nothing, requestOptions:=_sc.RequestOptions)
    Dim pms As New PaymentMethodService
    Return pms.Get(si.PaymentMethodId, Nothing, _sc.RequestOptions)
  End Function

  Public Function GetFromPaymentIntentId(paymentIntentId As String) As PiPm
    Dim ret As New PiPm
    With ret
      ' Payment shares this Config, so both lookups use the same request options.
      Dim p As New Payment(_sc)
      .Pi = p.GetPaymentIntentById(paymentIntentId)
      .Pm = GetFromPaymentIntent(.Pi)
    End With
    Return ret
  End Function

  Public Function GetFromPaymentIntent(paymentIntent As PaymentIntent) As Stripe.PaymentMethod
    Return GetFromId(paymentIntent.PaymentMethodId)
  End Function

  Public Function GetFromId(paymentMethodId As String) As Stripe.PaymentMethod
    Dim pms As New PaymentMethodService
    Return pms.Get(id:=paymentMethodId, options:=Nothing, requestOptions:=_sc.RequestOptions)
  End Function

  Public Function GetCards() As List(Of PatientStripeSettings.CardDetails)
    Dim pms As New PaymentMethodService

    Dim myOptions As New PaymentMethodListOptions With {.Customer = _sc.CurrentPatientStripeConfig.Settings.Id,
                                                        .Type = "card"}
    ' A single page of at most 100 cards is read; no further pages are requested.
    myOptions.Limit = 100
    Dim pmList As StripeList(Of Stripe.PaymentMethod) = pms.List(myOptions, _sc.RequestOptions)
    Dim custumerService As New Customer(_sc.CurrentStripeConfig.SecretKey)
    Dim stripeCustomer As Stripe.Customer = custumerService.GetCustomerById(_sc.CurrentPatientStripeConfig.Settings.Id)
    Dim defaultSourceId As String = stripeCustomer.DefaultSourceId

    ' A card is flagged default when its id equals DefaultSourceId; Distinct and Sort use
    ' CardDetails' own equality and ordering.
    Dim cards As List(Of PatientStripeSettings.CardDetails) = pmList.Select(Function(pm) GetCardDetailsFromPm(pm, defaultSourceId)).Distinct.ToList
    cards.Sort()
    Return cards
  End Function

  Private Function GetCardDetailsFromPm(pm As Stripe.PaymentMethod, defaultPaymentMethodId As String) As PatientStripeSettings.CardDetails
    Dim ret As New PatientStripeSettings.CardDetails
    With ret
      .Id = pm.Id
      .Number = $"**** **** **** {pm.Card.Last4}"
      .ExpYear = CInt(pm.Card.ExpYear)
      .ExpMonth = CInt(pm.Card.ExpMonth)
      .IsStripeDefault = .Id = defaultPaymentMethodId
    End With

    Return ret
  End Function

  Sub DeleteCard(card As PatientStripeSettings.CardDetails, customerId As String)
    Dim cardParts As String() = card.Id.Split("_"c)
    ' The prefix before the first underscore picks the path, and any other prefix does nothing.
    ' For pm ids, every listed card with the same last four digits and expiry is detached, so
    ' duplicate copies go together.
    Select Case cardParts(0)
      Case "pm"
        Dim pms As New PaymentMethodService
        Dim myOptions As New PaymentMethodListOptions With {.Customer = _sc.CurrentPatientStripeConfig.Settings.Id,
                                                            .Type = "card"}
        myOptions.Limit = 100
        Dim stripeList As StripeList(Of Stripe.PaymentMethod) = pms.List(myOptions, _sc.RequestOptions)

        Dim l = stripeList.Where(Function(pm) pm.Card.Last4 = card.Last4 AndAlso pm.Card.ExpMonth = card.ExpMonth AndAlso pm.Card.ExpYear = card.ExpYear).ToList
        l.ForEach(Sub(pm) pms.Detach(pm.Id, Nothing, _sc.RequestOptions))
      Case "card"
        Dim cs As New CardService
        cs.Delete(customerId, card.Id, Nothing, _sc.RequestOptions)
    End Select
  End Sub

  Public Shared Function GetExpiryDate(pm As Stripe.PaymentMethod) As Date
    ' Gives the first day of the month after expiry; month 12 rolls into January of the next year.
    Dim ret As New Date(CInt(pm.Card.ExpYear), CInt(pm.Card.ExpMonth), 1)
    ret = ret.AddMonths(1)
    Return ret
  End Function

  Public Class PiPm
    Public Property Pi As PaymentIntent
    Public Property Pm As Stripe.PaymentMethod

    Public Function GetChargeId() As String
      Return Pi.LatestChargeId
    End Function
  End Class
End Class
