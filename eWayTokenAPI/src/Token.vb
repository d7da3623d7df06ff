' Wraps a SOAP client for a managed-customer card gateway so patients can be given stored card
' tokens and charged against them. Each public operation first checks the licence level via
' ValidSku, then calls InitContextAndHeader to load the bank account's gateway credentials into
' the shared _myeWayHeader field. It then builds a request from patient and card data, calls the
' service, and closes the client in a Finally block. Tokens and masked card details are stored per
' patient and bank account through PatientEwaySettings. Failures come back as response objects
' carrying a message rather than as exceptions, and header initialization reports progress through
' the ProgressReport event.
Imports System.ComponentModel
Imports System.Net
Imports System.Text
Imports DAL
Imports DAL.Models
Imports Encryption
Imports eWayTokenAPI.TokenAPI

Public Class Token
    ''' <summary>
    ''' Credential header shared by every request built in this class. Only InitContextAndHeader
    ''' fills it, so each public method must call that before building its request; otherwise the
    ''' request would carry Nothing or the previous account's credentials.
    ''' </summary>
    Private _myeWayHeader As eWAYHeader


    ''' <summary>
    ''' Passed to Security.GetSKU in ValidSku; it stays Nothing when the parameterless constructor
    ''' is used.
    ''' </summary>
    Property SlbeConnectionString As String

    ''' <summary>
    ''' ValidSku reads the licence level through the connection string stored here, so the gateway
    ''' operations depend on this constructor's argument.
    ''' </summary>
    Public Sub New(slbeConnectionString As String)
        Me.SlbeConnectionString = slbeConnectionString
        ' SecurityProtocol is a process-wide ServicePointManager setting, so constructing a Token
        ' forces TLS 1.2 for every later connection in the process, not just for this class's SOAP
        ' calls.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12  ' bump up the security protocol to TLS 1.2
    End Sub

    ' retained to keep api compatible with the initial implementation, slbeConnectionString is needed in order to check for the SpLD license level
    Public Sub New()
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12  ' bump up the security protocol to TLS 1.2
    End Sub

    ''' <summary>
    ''' Checks that a set of credentials works by creating a throwaway customer with a fixed test
    ''' card number, expiring in January of the two-digit form of next year. The returned token is
    ''' not kept. Returns "Success" or the trimmed exception text, and the client is closed whether
    ''' or not the call throws.
    ''' </summary>
    Public Function Test(username As String, password As String, customerId As String) As String

        ' Set up eWAY header (used for every call to managed customer API)
        Dim myeWayHeader As New eWAYHeader With {
            .eWAYCustomerID = customerId,
            .Username = username,
            .Password = password
        }

        ' Create customer object
        Dim myRequest As New eWayTokenAPI.TokenAPI.CreateCustomerRequest With {
            .eWAYHeader = myeWayHeader,
            .Title = "Mr.",
            .FirstName = "firstname",
            .LastName = "lastname",
            .CCExpiryMonth = 1,
            .CCExpiryYear = (Date.Today.Year + 1) Mod 100,
            .CCNameOnCard = "firstname lastname",
            .CCNumber = "4242424242424242",
            .Country = "au",
            .CustomerRef = New Guid().ToString(),
            .Company = "",
            .JobDesc = "",
            .Email = "",
            .Address = "",
            .Suburb = "",
            .State = "",
            .PostCode = "",
            .Phone = "",
            .Mobile = "",
            .Fax = "",
            .URL = "",
            .Comments = ""
        }

        Dim myClient As New managedCreditCardPaymentTestSoapClient

        Try

            Dim myResponse As CreateCustomerResponse = myClient.CreateCustomer(myRequest)
            Dim myToken As String = myResponse.CreateCustomerResult ' Have to save token against the customer in the database
            Return "Success"

        Catch ex As Exception

            Return ex.Message.Trim

        Finally

            myClient.Close()

        End Try




    End Function

#Region "Customers"

    ''' <summary>
    ''' Registers the patient's card with the gateway and stores the returned token. The raw card
    ''' number goes only to the gateway; locally just the masked number, expiry and name are saved.
    ''' On success the response message carries the new token; any gateway or save failure yields
    ''' False with the exception text.
    ''' </summary>
    Public Function CreateCustomer(patientId As Guid, bankAccountId As Guid, cardDetails As CardDetails) As CreateUpdateCustomerResponse
        If Not ValidSku() Then
            Return New CreateUpdateCustomerResponse(False, "You do not have the required version of Ixmenex")
        End If

        Dim errorMessage = InitContextAndHeader(bankAccountId)
        If errorMessage IsNot Nothing Then Return New CreateUpdateCustomerResponse(False, errorMessage)

        ' Country comes from the patient's parent record and is mapped to a gateway code, so an
        ' unlisted spelling sends an empty country.
        Dim patient = ObjectCrud(Of Patient).GetOneById(patientId)
        Dim parent = patient.GetParent()
        Dim country = parent.Country

        ' Create customer object
        Dim req As New eWayTokenAPI.TokenAPI.CreateCustomerRequest With {
          .eWAYHeader = _myeWayHeader,
          .Title = eWayTitle(patient.Title),
          .FirstName = patient.FirstName,
          .LastName = patient.LastName,
          .CCExpiryMonth = cardDetails.ExpiryMonth,
          .CCExpiryYear = cardDetails.ExpiryYear,
          .CCNameOnCard = cardDetails.Name,
          .CCNumber = cardDetails.Number,
          .Country = CountryCodeFromCountry(country),
          .CustomerRef = patient.PatientID.ToString(),
          .Company = "",
          .JobDesc = "",
          .Email = "",
          .Address = "",
          .Suburb = "",
          .State = "",
          .PostCode = "",
          .Phone = "",
          .Mobile = "",
          .Fax = "",
          .URL = "",
          .Comments = ""
        }

        ' A fresh client is created for each call and closed in the Finally block, even when the
        ' call throws.
        Dim client As managedCreditCardPaymentTestSoapClient = New managedCreditCardPaymentTestSoapClient()

        Try
            ' Call Web API to create customer
            Dim resp As CreateCustomerResponse = client.CreateCustomer(req)

            ' save token against the customer, masked card number and expiry date in the database
            Dim ps = PatientEwaySettings.GetOne(patientId, bankAccountId)
            ' Settings are looked up only after the gateway call returns, so a failed create
            ' leaves any stored token untouched.
            With ps
                .Token = resp.CreateCustomerResult
                .Number = cardDetails.MaskedNumber()
                .ExpiryMonth = cardDetails.ExpiryMonth
                .ExpiryYear = cardDetails.ExpiryYear
                .Name = cardDetails.Name
                .Save()
            End With


            Return New CreateUpdateCustomerResponse(True, resp.CreateCustomerResult)

        Catch ex As Exception

            Return New CreateUpdateCustomerResponse(False, ex.Message)

        Finally

            client.Close()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the card held against the existing gateway customer identified by the stored token,
    ''' then refreshes the local masked copy. Unlike CreateCustomer it rejects missing card details
    ''' up front, and on success it returns an empty message because no new token is issued.
    ''' </summary>
    Public Function UpdateCustomer(patientId As Guid, bankAccountId As Guid, cardDetails As CardDetails) As CreateUpdateCustomerResponse
        If Not ValidSku() Then
            Return New CreateUpdateCustomerResponse(False, "You do not have the required version of Ixmenex")
        End If

        If cardDetails Is Nothing Then
            Return New CreateUpdateCustomerResponse(False, "Card Details not specified")
        End If

        Dim errorMessage = InitContextAndHeader(bankAccountId)
        If errorMessage IsNot Nothing Then Return New CreateUpdateCustomerResponse(False, errorMessage)

        Dim patient = ObjectCrud(Of Patient).GetOneById(patientId)
        Dim parent = patient.GetParent()
        Dim country = parent.Country
        ' The stored token doubles as the gateway's numeric managed customer ID, hence the CLng
        ' conversion in the request below.
        Dim settings = PatientEwaySettings.GetOne(patientId, bankAccountId)

        ' Update customer object
        Dim req As New UpdateCustomerRequest With {
              .eWAYHeader = _myeWayHeader,
              .managedCustomerID = CLng(settings.Token),
              .Title = eWayTitle(patient.Title),
              .FirstName = patient.FirstName,
              .LastName = patient.LastName,
              .CCExpiryMonth = cardDetails.ExpiryMonth,
              .CCExpiryYear = cardDetails.ExpiryYear,
              .CCNameOnCard = cardDetails.Name,
              .CCNumber = DigitsOrXOnly(cardDetails.Number), ' Y12312121212121212 shouldn't happen for update, but digits or X only is a good sanity check.
              .Country = CountryCodeFromCountry(country),
              .CustomerRef = patient.PatientID.ToString(),
              .Company = "",
              .JobDesc = "",
              .Email = "",
              .Address = "",
              .Suburb = "",
              .State = "",
              .PostCode = "",
              .Phone = "",
              .Mobile = "",
              .Fax = "",
              .URL = "",
              .Comments = ""
        }

        Dim client As managedCreditCardPaymentTestSoapClient = New managedCreditCardPaymentTestSoapClient()

        Try
            ' Update customer
            Dim resp As UpdateCustomerResponse = client.UpdateCustomer(req)

            ' save masked card number and expiry date in the database
            With settings
                ' The local masked details are saved only after the gateway update succeeds.
                .Number = cardDetails.MaskedNumber()
                .ExpiryMonth = cardDetails.ExpiryMonth
                .ExpiryYear = cardDetails.ExpiryYear
                .Name = cardDetails.Name
                .Save()
            End With

            Return New CreateUpdateCustomerResponse(True, "")

        Catch ex As Exception

            Return New CreateUpdateCustomerResponse(False, ex.Message)

        Finally
            client.Close()

        End Try


    End Function

    ''' <summary>
    ''' Fetches the gateway's record for the patient's stored token. A Nothing or empty token
    ''' returns a message straight away instead of calling the service.
    ''' </summary>
    Public Function QueryCustomer(patientId As Guid, bankAccountId As Guid) As QueryCustomerResponse
        If Not ValidSku() Then
            Return New QueryCustomerResponse("You do not have the required version of Ixmenex")
        End If

        Dim errorMessage = InitContextAndHeader(bankAccountId)
        If errorMessage IsNot Nothing Then Return New QueryCustomerResponse(errorMessage)

        Dim settings = PatientEwaySettings.GetOne(patientId, bankAccountId)
        Dim token = settings.Token

        If token Is Nothing OrElse token = "" Then
            Return New QueryCustomerResponse("Patient has no eWay token set")
        End If

        ' Populate values for the request object
        Dim req As New QueryCustomerRequest With {
               .eWAYHeader = _myeWayHeader,
               .managedCustomerID = CLng(token)
        }

        Dim client As managedCreditCardPaymentTestSoapClient = New managedCreditCardPaymentTestSoapClient

        Try

            ' Call the Web API to Query
            Dim resp As TokenAPI.QueryCustomerResponse = client.QueryCustomer(req)

            ' The raw gateway response is wrapped so callers get the same QueryCustomerResponse
            ' type on success and on failure.
            Return New QueryCustomerResponse(resp)

        Catch ex As Exception

            Return New QueryCustomerResponse(ex.Message)

        Finally
            client.Close()

        End Try


    End Function

#End Region


#Region "Payments"


    ''' <summary>
    ''' Charges the stored token for an amount given in dollars, converted to whole cents for the
    ''' gateway, so 12.5 becomes 1250. The result carries the success flag, the gateway's error
    ''' text, the transaction number and, only on success, the authorization code.
    ''' </summary>
    Public Function ProcessPayment(patientId As Guid, bankAccountId As Guid, amount As Double, reference As String, description As String) As PaymentResponse
        If Not ValidSku() Then
            Return New PaymentResponse(False, "You do not have the required version of Ixmenex", "", "")
        End If

        ' Set up eWAY header (used for every call to managed customer API)
        Dim errorMessage = InitContextAndHeader(bankAccountId)
        If errorMessage IsNot Nothing Then Return New PaymentResponse(False, errorMessage, "", "")

        Dim settings = PatientEwaySettings.GetOne(patientId, bankAccountId)
        Dim token = settings.Token

        ' TryParse rejects Nothing, empty and non-numeric tokens alike, so this one check also
        ' covers a patient who never had a card registered, before any gateway call is made.
        Dim customerId As Long
        If Not Long.TryParse(token, customerId) Then
            Return New PaymentResponse(False, "Invalid eWay token. Re-swipe patient card.", "", "")
        End If

        ' Process payment object
        Dim req As New ProcessPaymentRequest With {
                .eWAYHeader = _myeWayHeader,
                .amount = CInt(amount * 100), 'cents
                .managedCustomerID = customerId,
                .invoiceDescription = description,
                .invoiceReference = reference
        }

        Dim client As managedCreditCardPaymentTestSoapClient = New managedCreditCardPaymentTestSoapClient

        Try
            Dim resp As ProcessPaymentResponse = client.ProcessPayment(req)

            ' Success depends only on the status string being exactly "True". Any other value,
            ' including a different letter case, counts as a decline and returns no auth code.
            If resp.ewayResponse.ewayTrxnStatus = "True" Then
                Return New PaymentResponse(True,
                           resp.ewayResponse.ewayTrxnError,
                           resp.ewayResponse.ewayTrxnNumber,
                           resp.ewayResponse.ewayAuthCode
                )
            Else
                Return New PaymentResponse(False,
                           resp.ewayResponse.ewayTrxnError,
                           resp.ewayResponse.ewayTrxnNumber,
                           ""
                )
            End If

        Catch ex As Web.Services.Protocols.SoapException

            Return New PaymentResponse(False, ex.Message, "", "")


        Catch ex As Exception

            Return New PaymentResponse(False, ex.Message, "", "")

        Finally
            client.Close()

        End Try
    End Function

    ''' <summary>
    ''' Lists every payment the gateway holds for the patient's token. Licence, bank account and
    ''' service failures are not thrown; each comes back as a single entry with result 1, amount 0,
    ''' the message, the current time and an empty transaction number. Callers must therefore
    ''' inspect the entries rather than rely on an empty list.
    ''' </summary>
    Public Function QueryPayments(patientId As Guid, bankAccountId As Guid) As List(Of QueryPaymentResponse)
        Dim result As New List(Of QueryPaymentResponse)

        If Not ValidSku() Then
            result.Add(New QueryPaymentResponse(1, 0, "You do not have the required version of Ixmenex", Now, ""))
            Return result
        End If

        Dim errorMessage = InitContextAndHeader(bankAccountId)
        If errorMessage IsNot Nothing Then
            result.Add(New QueryPaymentResponse(1, 0, errorMessage, Now, ""))
            Return result
        End If

        Dim settings = PatientEwaySettings.GetOne(patientId, bankAccountId)
        Dim token = settings.Token

        ' Set up request object
        Dim req As New QueryPaymentRequest With {
        .eWAYHeader = _myeWayHeader,
        .managedCustomerID = CLng(token)
        }

        Dim client As managedCreditCardPaymentTestSoapClient = New managedCreditCardPaymentTestSoapClient

        Try
            ' Run report
            Dim resp As TokenAPI.QueryPaymentResponse = client.QueryPayment(req)

            ' Gateway rows are copied in order, and the transaction number becomes a string so it
            ' can be compared with the string argument of the single-payment QueryPayment.
            For i = 0 To resp.QueryPaymentResult.Length - 1
                result.Add(New QueryPaymentResponse(resp.QueryPaymentResult(i).Result,
                            resp.QueryPaymentResult(i).TotalAmount,
                            resp.QueryPaymentResult(i).ResponseText,
                            resp.QueryPaymentResult(i).TransactionDate,
                            CStr(resp.QueryPaymentResult(i).ewayTrxnNumber)))
            Next

        Catch ex As Web.Services.Protocols.SoapException
            result.Add(New QueryPaymentResponse(1, 0, ex.Message, Now, ""))

        Catch ex As Exception
            result.Add(New QueryPaymentResponse(1, 0, ex.Message, Now, ""))

        Finally
            client.Close()
        End Try

        Return result
    End Function

    ' Query patient's payments filtered by transaction number (1-1 case).
    Public Function QueryPayment(patientId As Guid, bankAccountId As Guid, eWayTrxnNumber As String) As QueryPaymentResponse

        If Not ValidSku() Then
            Return New QueryPaymentResponse(1, 0, "You do not have the required version of Ixmenex", Now, "")
        End If

        Dim list = QueryPayments(patientId, bankAccountId)

        ' Returns Nothing when no listed payment has that number. Error entries carry an empty
        ' number, so passing an empty string returns the error entry.
        Return list.FirstOrDefault(Function(r) r.eWayTrxnNumber = eWayTrxnNumber)

    End Function

    ' Query patient's payments filtered by amount and message inbetween. The query isn't 1-1 (like previous one)
    ' because for the given patient, there can be payment for the same amount for different transactions.
    Public Function QueryPayment(patientId As Guid, bankAccountId As Guid, orderNumber As String, amount As Decimal) As QueryPaymentResponse

        If Not ValidSku() Then
            Return New QueryPaymentResponse(1, 0, "You do not have the required version of Ixmenex", Now, "")
        End If

        Dim list = QueryPayments(patientId, bankAccountId)
        ' Amounts are compared in cents, because the requested amount is scaled by 100. For
        ' example, 45.30 becomes 4530, and only an entry whose Amount is less than 1.0 away
        ' matches: 4530 does, 4531 does not.
        Dim amount1 = Convert.ToDouble(amount) * 100
        ' Takes the date of the most recent row whose message contains the order number. Single
        ' quotes in the order number are doubled so they stay inside the LIKE literal, and a
        ' Nothing order number becomes an empty pattern that matches any message.
        Dim date1 = DatabaseUtils.ExecuteScalarAsDate($"select top(1) Date from VelbeDexTrials where message like '%{If(orderNumber, "").Replace("'", "''")}%' order by date desc")

        ' Both conditions must hold: TransactionDate must equal the calendar date of that row, and
        ' the amount must match. The first such entry wins, and Nothing is returned if none does.
        Return list.FirstOrDefault(Function(item As QueryPaymentResponse) (
           item.TransactionDate = date1.Date AndAlso
           Math.Abs(item.Amount - amount1) < 1.0))

    End Function


#End Region

#Region "Initialization"


    ''' <summary>
    ''' Licence gate for every public operation. The SKU read with SlbeConnectionString must convert
    ''' to exactly 192; anything else makes the caller return its version error without touching the
    ''' gateway.
    ''' </summary>
    Private Function ValidSku() As Boolean
        Return CInt(Security.GetSKU(SlbeConnectionString)) = 192
    End Function


    Private Function CountryCodeFromCountry(country As String) As String

        ' Matching is case-sensitive and covers the listed spellings only. "Australia" gives "au"
        ' through the enum name, while "AUSTRALIA" or "United Kingdom" falls through to an empty
        ' string.
        Select Case country
            Case "Australia", "australia"
                Return CountryCode.au.ToString
            Case "UK", "England", "Wales", "Scotland", "Ireland"
                Return CountryCode.uk.ToString
            Case "New Zealand", "NewZealand", "newzealand", "new zealand"
                Return CountryCode.nz.ToString
            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' Maps a free-text title to one of the gateway's accepted titles by returning the first value
    ''' that contains the given text. "Mrs" skips "Mr." and "Ms." and yields "Mrs.", "Dr" yields
    ''' "Dr.", and an empty string matches "Mr." at once.
    ''' </summary>
    Private Function eWayTitle(title As String) As String

        Dim values = New String() {
        "Mr.",
        "Ms.",
        "Mrs.",
        "Miss",
        "Dr.",
        "Sir.",
        "Prof."
        }

        For Each value In values
            If value.Contains(title) Then
                Return value
            End If
        Next

        ' Reached when no value contains the title, as with "Rev".
        Return values(0) ' return "Mr."
    End Function



    ' Loads the bank account from the database, creates and initializes eway token header object and populates
    ' it from the bank account fields.

    Private Function InitContextAndHeader(bankAccountId As Guid) As String
        ' Progress is reported at 50 before the lookup and at 100 on both the failure and the
        ' success path, so listeners always see completion.
        RaiseEvent ProgressReport(New ProgressChangedEventArgs(50, "Initializing TokenAPI"))

        Dim bankAccount = ObjectCrud(Of BankAccount).GetOneById(bankAccountId)

        If bankAccount Is Nothing Then
            RaiseEvent ProgressReport(New ProgressChangedEventArgs(100, "Invalid Bank Account"))
            Return $"Invalid Bank Account {bankAccountId}"
        End If


        ' Each call replaces the header object, so it always reflects the most recently
        ' initialized bank account.
        _myeWayHeader = New eWAYHeader With {
                .eWAYCustomerID = bankAccount.eWayTokenCustomerID,
                .Username = bankAccount.eWayTokenUsername,
                .Password = bankAccount.eWayTokenPassword
            }

        RaiseEvent ProgressReport(New ProgressChangedEventArgs(100, "Initialization complete"))

        ' Nothing means success; callers treat any other returned string as the error message to
        ' pass back.
        Return Nothing
    End Function

#End Region

#Region "Helper functions"

    ''' <summary>
    ''' Keeps only digit characters and upper-case X, so a masked value such as "4242 XXXX-xx12"
    ''' becomes "4242XXXX12"; lower-case x, spaces and dashes are dropped.
    ''' </summary>
    Private Function DigitsOrXOnly(s As String) As String
        ' remove anything but a digit or X
        Dim str As New StringBuilder

        For Each ch As Char In s.ToCharArray()
            If Char.IsDigit(ch) Then
                str.Append(ch)
            End If

            If ch = "X" Then
                str.Append(ch)
            End If
        Next

        Return str.ToString
    End Function

#End Region

#Region "Types"


    ''' <summary>
    ''' Member names reach the gateway through ToString as country codes, so renaming a member
    ''' changes the value sent.
    ''' </summary>
    Private Enum CountryCode
        au
        nz
        uk
    End Enum


#End Region

    ''' <summary>
    ''' Raised only from InitContextAndHeader, with a percentage and a status message in the event
    ''' args.
    ''' </summary>
    Public Event ProgressReport(progress As System.ComponentModel.ProgressChangedEventArgs)

End Class
