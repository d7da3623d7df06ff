' Implements IRenvodex with the endpoint configured as RenvodexTest, translating between the
' program's Ddr, Customer and Payment objects and the service's message types. The constructor
' runs Initialize, which builds the credentials and client that every call afterwards reuses.
' Outbound dates go through CreateStDate and inbound ones through FromStDate. FromStDate throws
' instead of reporting, so an impossible date fails the whole call that met it.
Imports System.Text
Imports RenvoDex.RenvodexService
Imports SD = System.DateTime

''' <summary>
''' Same calls and mappings as RenvodexLive, but against the test endpoint and the RenvodexService
''' proxy types. Those types are distinct from the live ones, so the two classes cannot share
''' helpers.
''' </summary>
Public Class RenvodexTest
    Implements IRenvodex

    ''' <summary>
    ''' Rebuilt on each Initialize and sent as the first argument of every request.
    ''' </summary>
    Private _creds As InterLinkCredentials
    Private _service As DataServiceEXSoap

    ''' <summary>
    ''' Unlike RenvodexLive, this class leaves ServicePointManager untouched. It relies on whatever
    ''' TLS settings the process already has.
    ''' </summary>
    Public Sub New(creds As Creds)
        ' Takes only credentials and holds no error reporter, so date conversion errors surface as
        ' exceptions.
        Initialize(creds)
    End Sub

    ''' <summary>
    ''' Replaces both the credentials and the client, so later calls use whichever pair was built
    ''' last.
    ''' </summary>
    Public Sub Initialize(creds As Creds) Implements IRenvodex.Initialize
        _creds = New InterLinkCredentials With
        {
            .Account_ID = creds.AccountId,
            .Client_ID = creds.ClientId,
            .Password = creds.Password
        }

        ' Names the endpoint configuration in the application config that supplies the test
        ' address and binding.
        _service = New DataServiceEXSoapClient("RenvodexTest")
    End Sub

    ''' <summary>
    ''' The call is not wrapped, so a transport error throws instead of returning False.
    ''' </summary>
    Public Function TestConnection() As Boolean Implements IRenvodex.TestConnection
        Dim tStRequest As New Test_ConnectionRequest(_creds)
        Dim tStResponse As Test_ConnectionResponse = _service.Test_Connection(tStRequest)
        Return tStResponse.Test_ConnectionResult
    End Function

    ''' <summary>
    ''' Notes, Status and Term are read back but never sent. Each record goes out marked accepted
    ''' under a fixed login name.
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
            ' GetPhone tries the mobile first, so the one number written here is the one read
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

        ' A zero Pointer means rejection, and the result array's messages become the exception
        ' text, one per line.
        If submitDdrResponse.Pointer = 0 Then
            Throw New ApplicationException(StDataErrorToString(submitDdrResponse.Submit_DDRResult))
        End If
    End Sub

    ''' <summary>
    ''' A single record whose stored date cannot form a DateTime makes FromStDate throw, so no
    ''' records are returned at all.
    ''' </summary>
    Public Function GetDdr(customerReference As String) As List(Of Ddr) Implements IRenvodex.GetDdr
        Dim listDdrByReferenceRequest As New List_DDRByReferenceRequest(_creds, customerReference)
        Dim listDdrByReferenceResponse As List_DDRByReferenceResponse = _service.List_DDRByReference(listDdrByReferenceRequest)
        Dim psDdrs As stDDR() = listDdrByReferenceResponse.List_DDRByReferenceResult
        Dim ddrs As List(Of Ddr) = PsDdrsToDdrs(psDdrs)
        Return ddrs
    End Function

    ''' <summary>
    ''' Keeps the service's order. A Nothing array instead of an empty one makes For Each throw.
    ''' </summary>
    Private Function PsDdrsToDdrs(psDdrs As stDDR()) As List(Of Ddr)
        Dim ddrs As New List(Of Ddr)
        For Each psDdr As stDDR In psDdrs
            ddrs.Add(PsDdrToDdr(psDdr))
        Next
        Return ddrs
    End Function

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
    ''' Moves from mobile to home when the mobile is Nothing, empty or whitespace. After that it
    ''' returns the work number without checking it.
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

    ''' <summary>
    ''' Lists every DDR under the account in the credentials, mapped and failing as GetDdr does.
    ''' </summary>
    Public Function GetAllDdrs() As List(Of Ddr) Implements IRenvodex.GetAllDdrs
        Dim request As New List_DDRByAccountRequest(_creds)
        Dim response As List_DDRByAccountResponse = _service.List_DDRByAccount(request)
        Dim ddrs As List(Of Ddr) = PsDdrsToDdrs(response.List_DDRByAccountResult)
        Return ddrs
    End Function

    Public Function GetCustomer(customerReference As String) As Customer Implements IRenvodex.GetCustomer
        Dim request As New Get_CustomerRequest(_creds, customerReference)
        Dim response As Get_CustomerResponse = Nothing

        Try
            response = _service.Get_Customer(request)
        Catch ex As Exception
            ' MsgBox shows a modal dialog and blocks this thread until it is closed, so the
            ' rethrow happens only afterwards.
            MsgBox(ex.Message)
            ' A failed call is not an unknown customer, so it reaches the caller.
            Throw
        End Try

        ' Nothing means no such customer. NextDebit still goes through FromStDate, which throws on
        ' an impossible date.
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

    ''' <summary>
    ''' The requested day is sent with its time of day dropped.
    ''' </summary>
    Public Function GetPayments(d As SD) As List(Of Payment) Implements IRenvodex.GetPayments
        Dim request As New List_SettlementPaymentsForDateRequest(_creds, CreateStDate(d))
        Dim response As List_SettlementPaymentsForDateResponse = _service.List_SettlementPaymentsForDate(request)

        Dim payments As New List(Of Payment)
        For Each stPayment As stSettlementPayment In response.List_SettlementPaymentsForDateResult
            Dim payment As New Payment()

            With payment
                .PaymentReceived = stPayment.PaymentReceived
                ' DateValid is tested first, so an invalid settled date never reaches FromStDate
                ' and cannot throw; that entry takes the requested day d.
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
    ''' Puts breaks between messages, none trailing: two errors give the first, a break, then the
    ''' second. An empty array gives an empty string.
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
    ''' DateValue is d.Date, so 14:30 on some day becomes midnight of that day with the same Day,
    ''' Month and Year. DateValid is always True.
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
    ''' Nothing guards this conversion. Month 0, or day 31 in a 30-day month, makes the DateTime
    ''' constructor throw ArgumentOutOfRangeException to the caller.
    ''' </summary>
    Private Function FromStDate(stDate As stDate) As SD
        Dim dt As New SD(stDate.Year, stDate.Month, stDate.Day)
        Return dt
    End Function
End Class
