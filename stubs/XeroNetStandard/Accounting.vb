' Stand-in for the Xero.NetStandard.OAuth2 SDK: the Accounting API calls and models that XeroSl uses,
' named as the Xero Accounting API names them on the wire.
Imports System.Net.Http
Imports Newtonsoft.Json

Namespace Model.Accounting
    ''' <summary>
    ''' Organisation holds only three of the fields that the SDK's model has, so Newtonsoft drops
    ''' any other field in a response when it reads it.
    ''' </summary>
    Public Class Organisation
        Public Property OrganisationID As Guid?
        Public Property Name As String
        Public Property TaxNumber As String
    End Class

    Public Class Organisations
        <JsonProperty("Organisations")>
        Public Property _Organisations As List(Of Organisation)
    End Class

    Public Class Contact
        Public Property ContactID As Guid?
        Public Property Name As String
    End Class

    Public Class Contacts
        <JsonProperty("Contacts")>
        Public Property _Contacts As List(Of Contact)
    End Class

    Public Class Account
        Public Property AccountID As Guid?
    End Class

    Public Enum LineAmountTypes
        Exclusive
        Inclusive
        NoTax
    End Enum

    Public Class LineItem
        Public Property Description As String
        Public Property Quantity As Decimal?
        Public Property UnitAmount As Decimal?
        Public Property TaxAmount As Decimal?
        Public Property AccountCode As String
    End Class

    Public Class BankTransaction
        ''' <summary>
        ''' TypeEnum has only RECEIVE and SPEND, while the SDK's enum also lists the overpayment,
        ''' prepayment and transfer types. Reading any of those here fails in the string enum
        ''' converter instead of giving a value.
        ''' </summary>
        Public Enum TypeEnum
            RECEIVE
            SPEND
        End Enum
        Public Property BankTransactionID As Guid?
        Public Property Type As TypeEnum?
        Public Property Contact As Contact
        Public Property BankAccount As Account
        Public Property [Date] As DateTime?
        Public Property LineAmountTypes As LineAmountTypes?
        Public Property LineItems As List(Of LineItem)
        Public Property Total As Decimal?
    End Class

    Public Class BankTransactions
        <JsonProperty("BankTransactions")>
        Public Property _BankTransactions As List(Of BankTransaction)
    End Class

    Public Class BankTransfer
        Public Property BankTransferID As Guid?
        Public Property FromBankAccount As Account
        Public Property ToBankAccount As Account
        Public Property Amount As Decimal?
        Public Property [Date] As DateTime?
    End Class

    Public Class BankTransfers
        <JsonProperty("BankTransfers")>
        Public Property _BankTransfers As List(Of BankTransfer)
    End Class
End Namespace

Namespace Api
    Public Class AccountingApi
        Public Function GetOrganisationsAsync(accessToken As String, xeroTenantId As String) As Task(Of Model.Accounting.Organisations)
            Return XeroHttp.SendAsync(Of Model.Accounting.Organisations)(HttpMethod.Get, "Organisation", accessToken, xeroTenantId)
        End Function

        Public Function GetContactsAsync(accessToken As String, xeroTenantId As String,
                                         Optional ifModifiedSince As DateTime? = Nothing,
                                         Optional where As String = Nothing,
                                         Optional order As String = Nothing,
                                         Optional iDs As List(Of Guid) = Nothing,
                                         Optional page As Integer? = Nothing,
                                         Optional includeArchived As Boolean? = Nothing,
                                         Optional summaryOnly As Boolean? = Nothing,
                                         Optional searchTerm As String = Nothing,
                                         Optional pageSize As Integer? = Nothing) As Task(Of Model.Accounting.Contacts)
            Dim query As New List(Of String)
            Dim add = Sub(name As String, value As Object)
                          If value IsNot Nothing Then query.Add($"{name}={Uri.EscapeDataString(value.ToString())}")
                      End Sub
            add("where", where)
            add("order", order)
            add("IDs", If(iDs Is Nothing, Nothing, String.Join(",", iDs)))
            add("page", page)
            add("includeArchived", includeArchived?.ToString().ToLower())
            add("summaryOnly", summaryOnly?.ToString().ToLower())
            add("searchTerm", searchTerm)
            add("pageSize", pageSize)
            Return XeroHttp.SendAsync(Of Model.Accounting.Contacts)(HttpMethod.Get, "Contacts?" & String.Join("&", query), accessToken, xeroTenantId, ifModifiedSince:=ifModifiedSince)
        End Function

        Public Function CreateContactsAsync(accessToken As String, xeroTenantId As String, contacts As Model.Accounting.Contacts,
                                            Optional summarizeErrors As Boolean? = Nothing) As Task(Of Model.Accounting.Contacts)
            Return XeroHttp.SendAsync(Of Model.Accounting.Contacts)(HttpMethod.Put, $"Contacts?summarizeErrors={If(summarizeErrors, True).ToString().ToLower()}", accessToken, xeroTenantId, contacts)
        End Function

        Public Function CreateBankTransactionsAsync(accessToken As String, xeroTenantId As String, bankTransactions As Model.Accounting.BankTransactions,
                                                    Optional summarizeErrors As Boolean? = Nothing) As Task(Of Model.Accounting.BankTransactions)
            Return XeroHttp.SendAsync(Of Model.Accounting.BankTransactions)(HttpMethod.Put, $"BankTransactions?summarizeErrors={If(summarizeErrors, True).ToString().ToLower()}", accessToken, xeroTenantId, bankTransactions)
        End Function

        Public Function CreateBankTransferAsync(accessToken As String, xeroTenantId As String, bankTransfers As Model.Accounting.BankTransfers) As Task(Of Model.Accounting.BankTransfers)
            Return XeroHttp.SendAsync(Of Model.Accounting.BankTransfers)(HttpMethod.Put, "BankTransfers", accessToken, xeroTenantId, bankTransfers)
        End Function
    End Class
End Namespace
