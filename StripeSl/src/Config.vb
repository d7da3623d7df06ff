Imports System.Configuration
Imports DAL.Models

''' <summary>
''' The account settings of one bank account and, when a patient is given, that patient's customer
''' and card on it. Every Stripe call of this library takes its RequestOptions from here.
''' </summary>
Public Class Config
    ''' <summary>
    ''' Stripe's address, from the host's setting StripeApiBase, else Stripe's own.
    ''' </summary>
    Private Shared ReadOnly ApiBase As String = If(ConfigurationManager.AppSettings("StripeApiBase"), Stripe.StripeClient.DefaultApiBase)
    Private Shared _client As Stripe.StripeClient

    Public Property CurrentStripeConfig As StripeConfig
    Public Property CurrentPatientStripeConfig As PatientStripeConfig

    ''' <summary>
    ''' An empty patient id (as Refund passes) loads the account only.
    ''' </summary>
    Public Sub New(patientId As Guid, bankAccountId As Guid)
        CurrentStripeConfig = New StripeConfig(bankAccountId)
        If patientId <> Guid.Empty Then
            CurrentPatientStripeConfig = New PatientStripeConfig(patientId, bankAccountId, CurrentStripeConfig.SecretKey)
        End If
    End Sub

    Public Sub New(ba As BankAccount)
        CurrentStripeConfig = New StripeConfig(ba)
    End Sub

    Public Function RequestOptions() As Stripe.RequestOptions
        UseApiKey(CurrentStripeConfig.SecretKey)
        Return New Stripe.RequestOptions With {.ApiKey = CurrentStripeConfig.SecretKey}
    End Function

    ''' <summary>
    ''' Makes the global Stripe client use this key at ApiBase. Setting StripeConfiguration.ApiKey
    ''' instead would put the client back on Stripe's own address.
    ''' </summary>
    Public Shared Sub UseApiKey(apiKey As String)
        If String.IsNullOrWhiteSpace(apiKey) Then
            Stripe.StripeConfiguration.ApiKey = apiKey
            Return
        End If
        If _client Is Nothing OrElse _client.ApiKey <> apiKey Then _client = New Stripe.StripeClient(apiKey, apiBase:=ApiBase)
        Stripe.StripeConfiguration.StripeClient = _client
    End Sub
End Class
