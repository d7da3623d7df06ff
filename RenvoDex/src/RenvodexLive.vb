' Implements IRenvodex against the endpoint configured as RenvodexLive, translating between the
' program's Ddr, Customer and Payment objects and the service's message types. Initialize builds
' one credential object and one client, and every later call reuses both until Initialize runs
' again. Outbound dates pass through CreateStDate and inbound ones through FromStDate. Both DDR
' listing calls share PsDdrsToDdrs and PsDdrToDdr. A rejected submit becomes an
' ApplicationException, while an impossible inbound date is reported and replaced rather than
' thrown.
Imports System.Net
Imports System.Text
Imports RenvoDex.RenvodexLiveServiceReference
Imports SD = System.DateTime
Imports ESD = ErrorReporter.ErrorReporterSingleton

Public Class RenvodexLive
    Implements IRenvodex

    ''' <summary>
    ''' Rebuilt by Initialize and passed as the first argument of every request.
    ''' </summary>
    Private _creds As InterLinkCredentials
    ''' <summary>
    ''' Typed as the contract interface, so each call takes a request message object and returns a
    ''' response object.
    ''' </summary>
    Private _service As DataServiceEXSoap
    ''' <summary>
    ''' Only FromStDate reads this, and Initialize never does, so assigning it after Initialize in
    ''' the constructor is enough.
    ''' </summary>
    Private ReadOnly _errorReporter As ErrorReporter.ErrorReporter

    Public Sub New(creds As Creds, conSldb As String)
        ' These ServicePointManager settings are process-wide, not per client. Assigning Tls12
        ' replaces the enabled protocol set rather than adding to it.
        ServicePointManager.Expect100Continue = True
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Initialize(creds)

        _errorReporter = ESD.GetInstance()
    End Sub

    ''' <summary>
    ''' Can be called again to switch credentials. It replaces both the credentials and the client,
    ''' and leaves the error reporter as it is.
    ''' </summary>
    Public Sub Initialize(creds As Creds) Implements IRenvodex.Initialize
        _creds = New InterLinkCredentials With
        {
            .Account_ID = creds.AccountId,
            .Client_ID = creds.ClientId,
            .Password = creds.Password
        }

        ' The string names an endpoint configuration in the application config, which supplies the
        ' address and binding.
        _service = New DataServiceEXSoapClient("RenvodexLive")
    End Sub

    ''' <summary>
    ''' The call is not wrapped, so a transport or fault failure throws rather than returning False.
    ''' </summary>
    Public Function TestConnection() As Boolean Implements IRenvodex.TestConnection
        Dim tStRequest As New Test_ConnectionRequest(_creds)
        Dim tStResponse As Test_ConnectionResponse = _service.Test_Connection(tStRequest)
        Return tStResponse.Test_ConnectionResult
    End Function

    ''' <summary>
    ''' Notes, Status and Term are read back in PsDdrToDdr but never sent. Every record goes out
    ''' marked accepted under a fixed login name.
    ''' </summary>
    Public Sub SubmitDdr(ddr As Ddr) Implements IRenvodex.SubmitDdr
        Dim stDdr As New stDDR
        Dim submitTypeParameter As Integer
        With stDdr
            .AccountType = ddr.AccountType
            .Accepted = True
            .AccountNumber = ddr.AccountNumber
            .AccountName = ddr.AccountName
            .Address = ddr.Address
            .BSB = ddr.Bsb
            .BillingPeriod = ddr.BillingPeriod
            .CardExpiryDate = CreateStDate(ddr.CardExpiryDate)
            .ContractStart = CreateStDate(ddr.ContractStart)
            .CustomerReference = ddr.CustomerReference
            .DOB = CreateStDate(ddr.Dob)
            .FirstName = ddr.FirstName
            .LastName = ddr.LastName
            ' GetPhone checks the mobile first, so the one number written here is the one read
            ' back.
            .Mobile = ddr.Phone
            .Payment = ddr.Payment
            .PostCode = ddr.PostCode
            .State = ddr.State
            .Suburb = ddr.Suburb
            .LoginName = "Admin"
            .Email = ddr.Email
        End With

        Dim submitDdrRequest As New Submit_DDRRequest(_creds, stDdr, submitTypeParameter)
        Dim submitDdrResponse As Submit_DDRResponse = _service.Submit_DDR(submitDdrRequest)

        ' A zero Pointer means the record was rejected. The result array's messages then become
        ' the exception text, one per line.
        If submitDdrResponse.Pointer = 0 Then
            Throw New ApplicationException(StDataErrorToString(submitDdrResponse.Submit_DDRResult))
        End If
    End Sub

    ''' <summary>
    ''' An empty array gives an empty list. A Nothing array makes the For Each in PsDdrsToDdrs
    ''' throw.
    ''' </summary>
    Public Function GetDdr(customerReference As String) As List(Of Ddr) Implements IRenvodex.GetDdr
        Dim listDdrByReferenceRequest As New List_DDRByReferenceRequest(_creds, customerReference)
        Dim listDdrByReferenceResponse As List_DDRByReferenceResponse = _service.List_DDRByReference(listDdrByReferenceRequest)
        Dim psDdrs As stDDR() = listDdrByReferenceResponse.List_DDRByReferenceResult
        Return PsDdrsToDdrs(psDdrs)
    End Function

    Private Function PsDdrsToDdrs(psDdrs As stDDR()) As List(Of Ddr)
        Dim ddrs As New List(Of Ddr)
        For Each psDdr As stDDR In psDdrs
            ddrs.Add(PsDdrToDdr(psDdr))
        Next
        Return ddrs
    End Function

    ''' <summary>
    ''' Dates go through FromStDate, so an impossible stored date becomes DateTime.MinValue instead
    ''' of failing the whole list.
    ''' </summary>
    Private Function PsDdrToDdr(psDdr As stDDR) As Ddr
        Dim ddr As New Ddr
        With ddr
            .AccountName = psDdr.AccountName
            .AccountNumber = psDdr.AccountNumber
            .AccountType = CType(psDdr.AccountType, Ddr.AccountTypes)
            .Address = psDdr.Address
            .Bsb = psDdr.BSB
            .BillingPeriod = CType(psDdr.BillingPeriod, Ddr.BillingFrequency)
            .CardExpiryDate = FromStDate(psDdr.CardExpiryDate)
            .ContractStart = FromStDate(psDdr.ContractStart)
            .CustomerReference = psDdr.CustomerReference
            .Dob = FromStDate(psDdr.DOB)
            .FirstName = psDdr.FirstName
            .LastName = psDdr.LastName
            .Phone = GetPhone(psDdr)
            .Payment = psDdr.Payment
            .PostCode = psDdr.PostCode
            .State = psDdr.State
            .Suburb = psDdr.Suburb
            .Notes = psDdr.Notes
            .Status = psDdr.Status
            .Term = psDdr.Term
            .Email = psDdr.Email
        End With

        Return ddr
    End Function

    ''' <summary>
    ''' Returns the first of Mobile and PhoneHome that holds non-space text. Otherwise it returns
    ''' PhoneWork unchecked, which may itself be blank or Nothing.
    ''' </summary>
    Private Function GetPhone(psDdr As stDDR) As String
        If Not String.IsNullOrWhiteSpace(psDdr.Mobile) Then
            Return psDdr.Mobile
        ElseIf Not String.IsNullOrWhiteSpace(psDdr.PhoneHome) Then
            Return psDdr.PhoneHome
        Else
            Return psDdr.PhoneWork
        End If
    End Function

    Public Function GetAllDdrs() As List(Of Ddr) Implements IRenvodex.GetAllDdrs
        Dim request As New List_DDRByAccountRequest(_creds)
        Dim response As List_DDRByAccountResponse = _service.List_DDRByAccount(request)
        Return PsDdrsToDdrs(response.List_DDRByAccountResult)
    End Function

    Public Function GetCustomer(customerReference As String) As Customer Implements IRenvodex.GetCustomer
        Dim request As New Get_CustomerRequest(_creds, customerReference)
        Dim response As Get_CustomerResponse = Nothing

        Try
            response = _service.Get_Customer(request)
        Catch ex As Exception
            ' A failed call is not an unknown customer, so it reaches the caller.
            Throw
        End Try

        ' Nothing, rather than an exception, tells the caller the customer is unknown. Only
        ' NextDebit and Payment are copied.
        If response Is Nothing OrElse response.Get_CustomerResult Is Nothing Then
            Return Nothing
        Else
            Dim customerDetail As stCustomerDetail = response.Get_CustomerResult

            Dim customer As New Customer()
            With customer
                .NextDebit = FromStDate(customerDetail.NextDebit)
                .Payment = customerDetail.Payment
            End With

            Return customer
        End If
    End Function

    Public Function GetPayments(d As SD) As List(Of Payment) Implements IRenvodex.GetPayments
        Dim request As New List_SettlementPaymentsForDateRequest(_creds, CreateStDate(d))
        Dim response As List_SettlementPaymentsForDateResponse = _service.List_SettlementPaymentsForDate(request)

        Dim payments As New List(Of Payment)
        For Each stPayment As stSettlementPayment In response.List_SettlementPaymentsForDateResult
            Dim payment As New Payment()

            With payment
                .PaymentReceived = stPayment.PaymentReceived
                ' An entry whose settled date is flagged invalid takes the requested day d
                ' instead, so every Payment carries a date.
                .DateSettled = If(stPayment.DateSettled.DateValid, FromStDate(stPayment.DateSettled), d)
                .CustomerReference = stPayment.CustomerReference
                .FirstName = stPayment.FirstName
                .LastName = stPayment.LastName
                .TransactionId = stPayment.TransactionID
                .PaymentType = stPayment.PaymentType
            End With

            payments.Add(payment)
        Next

        Return payments
    End Function

    ''' <summary>
    ''' Puts a line break between messages but none after the last. Three errors give three lines
    ''' with two breaks; an empty array gives an empty string.
    ''' </summary>
    Private Function StDataErrorToString(des As stDataError()) As String
        Dim sb As New StringBuilder
        Dim isFirst As Boolean = True

        For Each de As stDataError In des
            If Not isFirst Then sb.AppendLine()
            isFirst = False
            sb.AppendFormat("{0}", de.ErrorMessage)
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' DateValue is d.Date, which is midnight of the same day, so a time of 14:30 is dropped.
    ''' DateValid is always True.
    ''' </summary>
    Private Function CreateStDate(d As SD) As stDate
        Dim stDate = New stDate()
        With stDate
            .Day = d.Day
            .Month = d.Month
            .Year = d.Year
            .DateValue = d.Date
            .DateValid = True
        End With
        Return stDate
    End Function

    ''' <summary>
    ''' A value such as month 13 makes the DateTime constructor throw. The raw values are reported,
    ''' and dt keeps its default, DateTime.MinValue, which is returned.
    ''' </summary>
    Private Function FromStDate(stDate As stDate) As SD
        Dim dt As SD
        Try
            dt = New SD(stDate.Year, stDate.Month, stDate.Day)
        Catch ex As Exception
            _errorReporter.SendError("RenvodexLive - FromStDate", ex, $"stDate y, m, d: {stDate.Year}, {stDate.Month}, {stDate.Day}")
        End Try
        Return dt
    End Function
End Class
