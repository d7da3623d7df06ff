Imports DAL.Models

''' <summary>
''' The patient's customer record on Stripe, found, made and kept up to date with one account's key.
''' </summary>
Public Class Customer
    Private ReadOnly _service As New Stripe.CustomerService
    Private ReadOnly _options As Stripe.RequestOptions

    Public Sub New(secretKey As String)
        Config.UseApiKey(secretKey)
        _options = New Stripe.RequestOptions With {.ApiKey = secretKey}
    End Sub

    ''' <summary>
    ''' Nothing for an empty id, an unknown id or a deleted customer.
    ''' </summary>
    Public Function GetCustomerById(id As String) As Stripe.Customer
        If String.IsNullOrEmpty(id) Then Return Nothing
        Try
            Dim c = _service.Get(id, Nothing, _options)
            Return If(c.Deleted = True, Nothing, c)
        Catch ex As Stripe.StripeException When ex.StripeError?.Code = "resource_missing"
            Return Nothing
        End Try
    End Function

    Public Sub UpdateCustomer(id As String, patient As Patient)
        _service.Update(id, New Stripe.CustomerUpdateOptions With {.Email = patient.Email, .Name = patient.FullName()}, _options)
    End Sub

    ''' <summary>
    ''' Customers with this name and, when one is given, this e-mail.
    ''' </summary>
    Public Function SearchCustomers(fullName As String, email As String) As List(Of Stripe.Customer)
        Dim query = $"name:'{Quote(fullName)}'"
        If Not String.IsNullOrWhiteSpace(email) Then query &= $" AND email:'{Quote(email)}'"
        Return _service.SearchAutoPaging(New Stripe.CustomerSearchOptions With {.Query = query}, _options).ToList()
    End Function

    Public Function CreateCustomer(patient As Patient) As Stripe.Customer
        Dim options As New Stripe.CustomerCreateOptions With {
            .Name = patient.FullName(),
            .Email = If(DAL.Clean.IsValidEmail(patient.Email), patient.Email, Nothing),
            .Metadata = New Dictionary(Of String, String) From {{"PatientID", patient.PatientID.ToString()}}
        }
        Return _service.Create(options, _options)
    End Function

    Private Shared Function Quote(s As String) As String
        Return If(s, "").Replace("\", "\\").Replace("'", "\'")
    End Function
End Class
