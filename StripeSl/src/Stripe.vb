Imports StripeSl
Imports System.IO
Imports DAL.Models
Imports Newtonsoft.Json

Namespace Global.StripeSl : Public Class StripeConfig
    ''' <summary>
    ''' Holds the secret key, publishable key and currency used for Stripe calls; the constructors
    ''' either take them directly or copy them from a BankAccount's StripeApikey, StripePK and
    ''' StripeCurrency fields.
    ''' </summary>
    Public Property SecretKey As String
    Public Property PublicKey As String
    Public Property Currency As String
    Public Sub New(secretKey As String, publicKey As String, currency As String)
        Me.SecretKey = secretKey
        Me.PublicKey = publicKey
        Me.Currency = currency
    End Sub
    ''' <summary>
    ''' Throws when the cached lookup returns Nothing, so this overload never builds an empty
    ''' config; the 10 is passed to GetCachedBankAccount unchanged.
    ''' </summary>
    Public Sub New(bankAccountId As Guid)
        Dim ba = BankAccount.GetCachedBankAccount(bankAccountId, 10)
        If ba Is Nothing Then Throw New Exception($"Bank account not found for ID: {bankAccountId}")
        Me.InitFromBa(ba)
    End Sub
    ''' <summary>
    ''' Unlike the Guid overload, there is no Nothing check before InitFromBa reads the fields.
    ''' </summary>
    Public Sub New(ba As BankAccount)
        Me.InitFromBa(ba)
    End Sub
    Private Sub InitFromBa(ba As BankAccount)
        Me.SecretKey = ba.StripeApikey
        Me.PublicKey = ba.StripePK
        Me.Currency = ba.StripeCurrency
    End Sub
    ''' <summary>
    ''' Collects every problem instead of stopping at the first: the secret key, publishable key,
    ''' webhook setup and currency are each checked in their own block, and all messages are
    ''' appended to Errors. With checkWithStripe False, only the key prefixes and the currency are
    ''' checked, and Status keeps the prefix-based guess.
    ''' </summary>
    Public Function Validate(Optional checkWithStripe As Boolean = True, Optional checkPublicKey As Boolean = True) As Validation
        ' Initial guess from the key text: for a key beginning sk_live_, characters 3 to 6 are
        ' "live", so Status starts as Live; any other key, including Nothing or one shorter than 7
        ' characters, starts as Test.
        Dim result As New Validation With {.Status = If(Me.SecretKey IsNot Nothing AndAlso Me.SecretKey.Length >= 7 AndAlso Me.SecretKey.Substring(3, 4) = "live", Validation.Statuses.Live, Validation.Statuses.Test)}

        Try
            If String.IsNullOrEmpty(Me.SecretKey) Then
                result.Errors.Add("Secret Key must be set")
            ElseIf Not Me.SecretKey.StartsWith("sk_") Then
                result.Errors.Add($"Invalid Secret Key. Secret Key begins with 'sk_'")
            ElseIf checkWithStripe Then
                ' A balance request needs a working secret key, and its Livemode flag replaces the
                ' prefix guess; if the request throws, the Catch records the message and the guess
                ' stays.
                Config.UseApiKey(Me.SecretKey)
                Dim bs = New Stripe.BalanceService
                Dim res = bs.Get()
                result.Status = If(res.Livemode, Validation.Statuses.Live, Validation.Statuses.Test)
            End If
        Catch ex As Exception
            result.Errors.Add(ex.Message)
        End Try

        If checkPublicKey Then
            Try
                If String.IsNullOrEmpty(Me.PublicKey) Then
                    result.Errors.Add("Publishable Key must be set")
                ElseIf Not Me.PublicKey.StartsWith("pk_") Then
                    result.Errors.Add($"Invalid Publishable Key. Publishable Key begins with 'pk_'.")
                ElseIf checkWithStripe Then
                    ' Checks the publishable key by asking Stripe to create a PII token with it;
                    ' if Stripe refuses the key, the call throws and the message is recorded.
                    Config.UseApiKey(Me.PublicKey)
                    Dim opt = New Stripe.TokenCreateOptions With {
                        .Pii = New Stripe.TokenPiiOptions With {
                            .IdNumber = "test"
                        }
                    }
                    Dim ts As New Stripe.TokenService
                    Dim res = ts.Create(opt)
                End If
            Catch ex As Exception
                result.Errors.Add(ex.Message)
            End Try
        End If

        If checkWithStripe Then
            Try
                ' Only runs with the secret key; any exception becomes an error message rather
                ' than stopping validation.
                Lambda.WebHooksInit(Me.SecretKey)
            Catch ex As Exception
                result.Errors.Add(ex.Message)
            End Try
        End If

        ' Only the length is checked, so any three characters pass.
        If Me.Currency Is Nothing OrElse Me.Currency.Length <> 3 Then result.Errors.Add($"Currency must be a valid 3 letter currency")

        ' Any recorded error overrides the Live or Test status.
        If result.Errors.Count > 0 Then result.Status = Validation.Statuses.Failed
        ' The publishable-key check may have passed the publishable key to Config.UseApiKey, so
        ' the secret key is passed again before returning, whatever the outcome.
        Config.UseApiKey(Me.SecretKey)
        Return result
    End Function
    Public Class Validation
        Public Enum Statuses
            Test
            Live
            Failed
        End Enum
        Public Property Errors As New List(Of String)
        ''' <summary>
        ''' Defaults to Failed, although Validate always sets Test or Live when it creates the
        ''' object.
        ''' </summary>
        Public Property Status As Statuses = Statuses.Failed
    End Class
End Class

Public Class CardCaptureFailResponse
    <JsonProperty("requestId")> Public Property RequestId As Guid
    <JsonProperty("patientId")> Public Property PatientId As Guid
    <JsonProperty("status")> Public Property Status As String
    <JsonProperty("details")> Public Property Details As String
    ''' <summary>
    ''' Returns four "Label: value" strings in a fixed order.
    ''' </summary>
    Public Function ToArray() As String()
        Return {$"RequestId: {RequestId}", $"PatientId: {PatientId}", $"Status: {Status}", $"Details: {Details}"}
    End Function
End Class
''' <summary>
''' Adds nothing to Stripe's Checkout session type; it only exposes it under this namespace.
''' </summary>
Public Class Session : Inherits Stripe.Checkout.Session
End Class

''' <summary>
''' Payload for a hosted card page: it carries both Stripe keys, the customer ID, metadata and
''' optional line items, serialized under the JSON names shown.
''' </summary>
Public Class GetSessionReq
    <JsonProperty("stripeSk")> Public Property StripeSk As String
    <JsonProperty("stripePk")> Public Property StripePk As String
    <JsonProperty("customerId")> Public Property CustomerId As String
    <JsonProperty("metadata")> Public Property Metadata As MetadataClass
    <JsonProperty("lineItems")> Public Property LineItems As List(Of LineItem)
    ''' <summary>
    ''' The setter copies the value into Metadata so both flags agree; if Metadata is Nothing at
    ''' that moment, only the backing field changes.
    ''' </summary>
    <JsonProperty("saveForNextTime")> Public Property SaveForNextTime As Boolean
        Get
            Return _saveForNextTime
        End Get
        Set
            _saveForNextTime = Value
            If Metadata IsNot Nothing Then Metadata.SaveForNextTime = Value
        End Set
    End Property


    Private _saveForNextTime As Boolean
    ''' <summary>
    ''' Keys come from the current Stripe config and the customer ID from the patient's Stripe
    ''' settings; Metadata gets a new request ID.
    ''' </summary>
    Public Sub New(config As Config, source As String)
        Me.StripePk = config.CurrentStripeConfig.PublicKey
        Me.StripeSk = config.CurrentStripeConfig.SecretKey
        Me.CustomerId = config.CurrentPatientStripeConfig.Settings.Id
        Me.Metadata = New MetadataClass(config, source)
    End Sub

    Public Function GetUrl()
        ' A non-empty LineItems list means a payment is taken; Nothing or an empty list means a
        ' card is only captured.
        Dim action = If(Me.LineItems IsNot Nothing AndAlso Me.LineItems.Count <> 0, Actions.TakePayment, Actions.CaptureCard)
        Dim actionKebab = DAL.StringProcessing.ToKebabCase(action.ToString)
        ' The action's kebab-case name plus "-2" forms the target path, and this whole object is
        ' sent as Data; Ttl 7 is passed as given.
        Dim resp = Lambda.GetShortUrl(New Lambda.LinkShortenReq(Of GetSessionReq) With {
             .Url = $"https://s.links.example/{actionKebab}-2",
             .Data = Me,
             .Ttl = 7
         })
        ' DataKey is set only after the short link exists, so it is assigned after this object was
        ' handed over as Data.
        Me.Metadata.DataKey = resp.Key
        Return resp.Url
    End Function

    Private Enum Actions
        TakePayment
        CaptureCard
    End Enum

    ''' <summary>
    ''' Metadata attached to the session; the second constructor rebuilds it from the string
    ''' dictionary that comes back with a session.
    ''' </summary>
    Public Class MetadataClass
        <JsonProperty("requestId")> Public Property RequestId As Guid
        <JsonProperty("practiceId")> Public Property PracticeId As Guid
        <JsonProperty("patientId")> Public Property PatientId As Guid
        <JsonProperty("bankAccountId")> Public Property BankAccountId As Guid
        <JsonProperty("saveForNextTime")> Public Property SaveForNextTime As Boolean
        <JsonProperty("dataKey")> Public Property DataKey As String
        <JsonProperty("source")> Public Property Source As String
        ''' <summary>
        ''' Still serialized despite being private, because Newtonsoft includes non-public members
        ''' marked JsonProperty; the ledger IDs therefore travel as a single JSON string under
        ''' ledgerIds.
        ''' </summary>
        <JsonProperty("ledgerIds")> Private Property LedgerIdsStr As String
        ''' <summary>
        ''' Each get deserializes a new list from LedgerIdsStr, so adding to the returned list
        ''' leaves the stored value unchanged; assign a whole list to change it.
        ''' </summary>
        <JsonIgnore> Public Property LedgerIds As List(Of Guid)
            Get
                Return JsonConvert.DeserializeObject(Of List(Of Guid))(Me.LedgerIdsStr)
            End Get
            Set
                Me.LedgerIdsStr = JsonConvert.SerializeObject(Value)
            End Set
        End Property
        Public Sub New(config As Config, source As String)
            Me.RequestId = Guid.NewGuid()
            Me.PracticeId = SystemSettings.GetCachedSystemSettings(10).PracticeID
            Me.PatientId = config.CurrentPatientStripeConfig.Patient.PatientID
            Me.BankAccountId = config.CurrentPatientStripeConfig.BankAccountId
            Me.Source = source
        End Sub
        ''' <summary>
        ''' Every key except ledgerIds is read through the indexer, so a dictionary missing any of
        ''' them throws KeyNotFoundException; values pass through the DAL.Clean helpers, with False
        ''' and an empty string as defaults.
        ''' </summary>
        Public Sub New(sessionMetadata As Dictionary(Of String, String))
            Me.RequestId = DAL.Clean.CleanGuid(sessionMetadata("requestId"))
            Me.PracticeId = DAL.Clean.CleanGuid(sessionMetadata("practiceId"))
            Me.PatientId = DAL.Clean.CleanGuid(sessionMetadata("patientId"))
            Me.BankAccountId = DAL.Clean.CleanGuid(sessionMetadata("bankAccountId"))
            Me.LedgerIds = GetIdsFromString(If(sessionMetadata.ContainsKey("ledgerIds"), sessionMetadata("ledgerIds"), ""))
            Me.SaveForNextTime = DAL.Clean.CleanBoolean(sessionMetadata("saveForNextTime"), False)
            Me.DataKey = DAL.Clean.CleanString(sessionMetadata("dataKey"), "", False)
            Me.Source = DAL.Clean.CleanString(sessionMetadata("source"), "", False)
        End Sub

        Private Function GetIdsFromString(s As String) As List(Of Guid)
            ' A missing ledgerIds key arrives here as an empty string; a Nothing result is
            ' replaced by an empty list, so LedgerIds is never Nothing.
            Dim res = JsonConvert.DeserializeObject(Of List(Of Guid))(s)
            Return If(res Is Nothing, New List(Of Guid), res)
        End Function
    End Class
    Public Class ProductDataClass
        <JsonProperty("name")> Public Property Name As String
        <JsonProperty("description")> Public Property Description As String
    End Class
    Public Class PriceDataClass
        <JsonProperty("currency")> Public Property Currency As String
        <JsonProperty("product_data")> Public Property ProductData As ProductDataClass
        ''' <summary>
        ''' Stripe reads unit_amount in the currency's smallest unit, for example 1250 for 12.50 in
        ''' a two-decimal currency.
        ''' </summary>
        <JsonProperty("unit_amount")> Public Property UnitAmount As Integer
    End Class
    ''' <summary>
    ''' The JSON names follow Stripe's snake_case line item fields, so a list of these serializes in
    ''' that shape.
    ''' </summary>
    Public Class LineItem
        <JsonProperty("price_data")> Public Property PriceData As PriceDataClass
        <JsonProperty("quantity")> Public Property Quantity As Integer
    End Class
End Class
End Namespace
