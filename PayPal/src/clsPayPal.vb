Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Security.Cryptography
Imports System.IO
Imports DAL

Public Class clsPayPal

#Region "Properties"

    Private PPEndpoint As String = If(System.Configuration.ConfigurationManager.AppSettings("PPEndpoint"), "https://svcs.paypal.com/AdaptivePayments/")
    Private PPUserID As String = "YOUR_API_USERNAME"
    Private PPPassword As String = "YOUR_API_PASSWORD"
    Private PPSignature As String = "YOUR_API_SIGNATURE"
    Private PPAppID As String = "YOUR_APP_ID"
    Private IxmenexEmail As String = "payments@vendor.example"
    Private PPCommandRoot As String = "https://www.paypal.com/webscr?cmd="
    ''' <summary>
    ''' The pay key is appended directly to this prefix.
    ''' </summary>
    Public PPCommand_ap_payment As String = PPCommandRoot & "_ap-payment&paykey="
    ''' <summary>
    ''' The pre-approval key is appended directly to this prefix to form the link that is emailed or
    ''' texted.
    ''' </summary>
    Public PPCommand_ap_preapproval As String = PPCommandRoot & "_ap-preapproval&preapprovalkey="
    Private CancelURL As String = "http://vendor.example"
    Private ReturnURL As String = "http://vendor.example"
    ''' <summary>
    ''' Charged in FeeCurrency on each completed payment.
    ''' </summary>
    Private TransactionFee As Single = 0.2
    ''' <summary>
    ''' The fee debt is only forwarded once it reaches this amount in FeeCurrency.
    ''' </summary>
    Private FeeThreshold As Single = 1
    Private FeeCurrency As String = "AUD"
    Private valHeader As WebHeaderCollection
    Private address As Uri
    Private conSLDB As SqlClient.SqlConnection
    Private key As String = "YOUR_ENCRYPTION_KEY"
    ''' <summary>
    ''' Number of recent ledger rows averaged in CreateNewPAifNeeded.
    ''' </summary>
    Private AvgOver As Integer = 4
    ''' <summary>
    ''' Multiplier on average spend for the minimum remaining credit.
    ''' </summary>
    Private SpendFactor As Single = 2
    ''' <summary>
    ''' Multiplier on the average interval for the minimum remaining days.
    ''' </summary>
    Private TimeFactor As Single = 2
#End Region
    ''' <summary>
    ''' Creates a new instance according to the Ixmenex version - if the version does not have a time limit (if it has a per transaction fee instead), then the transaction fee is charged, otherwise it is set to zero.
    ''' </summary>
    Public Sub New(Optional ByVal ixmenexSku As IxmenexSKU = DAL.IxmenexSKU.Unlimited)

        ' The connection is only created here. SqlDataAdapter.Fill opens and closes it when it is
        ' closed, and direct commands open and close it themselves.
        conSLDB = New SqlClient.SqlConnection(DatabaseUtils.GetConnectionString(False))

        ' The Unlimited SKU charges no per-transaction fee, so TransactionFee is zeroed for it.
        If Not ChargePPFee(ixmenexSku) Then
            TransactionFee = 0
        End If
        InitURLs()

        ' These ServicePointManager settings apply to every HTTP connection in the process, not
        ' only PayPal calls.
        Net.ServicePointManager.Expect100Continue = True
        Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
    End Sub


#Region "General"

    ''' <summary>
    ''' Sets the return and cancel URLs to the practice web site if one is set in the system settings
    ''' </summary>
    Private Sub InitURLs()
        ' Any failure here is ignored and the default return and cancel URLs stay in use.
        Try
            Dim ds As New DataSet
            Dim SSDA As New SqlClient.SqlDataAdapter("SELECT PracticeWeb FROM SystemSettings", conSLDB)
            SSDA.Fill(ds, "SystemSettings")
            ' With no SystemSettings row, Rows(0) throws and the catch below keeps the default
            ' URLs.
            If Not IsDBNull(ds.Tables("SystemSettings").Rows(0)("PracticeWeb")) Then
                Dim practiceWeb As String = CType(ds.Tables("SystemSettings").Rows(0)("PracticeWeb"), String)
                If practiceWeb.Trim <> "" Then
                    Dim builder As New UriBuilder(practiceWeb)
                    CancelURL = builder.ToString
                    ReturnURL = builder.ToString
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes a message to the log
    ''' </summary>
    ''' <param name="Message"></param>
    ''' <remarks></remarks>
    Public Sub WriteToTxtLog(ByVal Message As String)
        Dim sLogPath As String
        Dim sLogFileName As String

        sLogPath = System.IO.Path.Combine(FileIO.SpecialDirectories.ProgramFiles, "Ixmenex\VelbeDex Service\Logs")
        ' One log file per day, appended to.
        sLogFileName = "ZTPService_Log_" & Format(Now.Date, "yyyy-MM-dd") & ".txt"

        Dim sPathName As String
        ' Logging failures are swallowed so they never interrupt a payment.
        Try

            If Directory.Exists(sLogPath) = False Then
                Directory.CreateDirectory(sLogPath)
            End If

            sPathName = Path.Combine(sLogPath, sLogFileName)
            Dim sw As StreamWriter = New StreamWriter(sPathName, True)
            Message = Now.ToString + vbTab + Message
            sw.WriteLine(Message)
            sw.Close()
            sw = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Determines if different fees could potentially be charged for different level of Ixmenex (e.g. with time limisations) - will return true if this is the case. Override this function to specify if this is to be the case.
    ''' </summary>
    ''' <param name="_IxmenexSKU">The Ixmenex version being queried. From license key normally.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ChargePPFee(ByVal _IxmenexSKU As IxmenexSKU) As Boolean
        Try
            ' Only Unlimited is exempt; every other SKU, including any added later, pays the fee.
            Select Case _IxmenexSKU
                Case IxmenexSKU.Unlimited
                    Return False
                Case Else
                    Return True
            End Select
        Catch ex As Exception
            Return True
        End Try
    End Function


    ''' <summary>
    ''' Constructs a name/value pair concatenated query string from a name/value collection.
    ''' </summary>
    ''' <param name="parameters">The Name/Value collection to construct</param>
    ''' <returns>String of name/value pair concatenated parameters.</returns>
    ''' <remarks>Taken from HttpValueCollection.ToString() override method using Reflector</remarks>
    ''' 
    Private Function ConstructQueryString(ByVal parameters As NameValueCollection) As String
        Try
            Dim items As New List(Of String)
            For Each name As String In parameters
                ' Only values are URL-encoded; names are used as they stand.
                items.Add(String.Concat(name, "=", HttpUtility.UrlEncode(parameters(name))))
            Next
            Return String.Join("&", items.ToArray())
        Catch ex As Exception
            ' Errors come back as text instead of an exception, since the result is only written
            ' to the log.
            Return "Cannot convert nvcoll: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Creates a string representing a NVC object with line breaks
    ''' </summary>
    ''' <param name="nvc">Name-Value pair collection</param>
    ''' <returns>string of all collection items displayed with a newline between each item in some way</returns>
    ''' <remarks></remarks>
    Private Function NVCtoString(nvc As System.Collections.Specialized.NameValueCollection) As String
        Dim sb As New StringBuilder

        For i As Integer = 0 To nvc.Count - 1
            ' Used to append the full PayPal reply to StatusNotes, one "key: value" per line.
            sb.AppendLine(String.Format("{0}: {1}", nvc.Keys(i), nvc(i)))
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Validates an email address to see if it is in valid format. Does not confirm the address exists.
    ''' </summary>
    ''' <param name="objEmailAddress">The object to assess - must be convertable to a string</param>
    ''' <returns>Boolean - true if valid, false if striled or invalid object</returns>
    ''' <remarks></remarks>
    Public Function ValidEmailFormat(ByVal objEmailAddress As Object) As Boolean

        Dim emailAddress As String
        ' DBNull becomes "", which fails the pattern.
        If IsDBNull(objEmailAddress) Then
            emailAddress = ""
        Else
            emailAddress = objEmailAddress.ToString
        End If


        Dim pattern As String = "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$"
        Dim emailAddressMatch As Match = Regex.Match(emailAddress, pattern)

        If emailAddressMatch.Success Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Creates the HTTP Authentication header
    ''' </summary>
    ''' <param name="API">API name to connect to.</param>
    ''' <remarks></remarks>
    Public Sub CreateHeader(ByVal API As String)
        ' The NV formats make PayPal accept and return name=value pairs instead of JSON or XML.
        valHeader = New WebHeaderCollection From {
            "X-PAYPAL-SECURITY-USERID:" & PPUserID,
            "X-PAYPAL-SECURITY-PASSWORD:" & PPPassword,
            "X-PAYPAL-SECURITY-SIGNATURE:" & PPSignature,
            "X-PAYPAL-REQUEST-DATA-FORMAT:NV",
            "X-PAYPAL-RESPONSE-DATA-FORMAT:NV",
            "X-PAYPAL-APPLICATION-ID:" & PPAppID
        }

        address = New Uri(PPEndpoint & API)
    End Sub

    ''' <summary>
    ''' Sends a request to the PayPal API and returns a NameValueCollection of the response.
    ''' </summary>
    ''' <param name="ReqData">The Request to send</param>
    ''' <returns>NameValueCollection of response - contains an entry "responsenvelope.ack" with a success or failure code and an entry "message" with a text message to match</returns>
    ''' <remarks></remarks>
    Public Function PayPalHttpRequest(ByVal ReqData As String) As NameValueCollection

        Dim response As NameValueCollection = New NameValueCollection

        Try

            ' This posts to the address and headers set by the most recent CreateHeader. They are
            ' instance fields, so each API call must run CreateHeader immediately before its
            ' request.
            Dim request As HttpWebRequest = WebRequest.Create(address)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.Headers = valHeader
            request.ContentLength = ReqData.Length

            Dim stOut As Stream = request.GetRequestStream()
            Dim rData As Byte() = Encoding.UTF8.GetBytes(ReqData)
            stOut.Write(rData, 0, rData.Length)

            ' GetResponse throws for a non-success HTTP status, so such replies also end up in the
            ' catch below.
            Dim webResponse As HttpWebResponse = request.GetResponse
            Dim reader As New StreamReader(webResponse.GetResponseStream())
            Dim data As String = reader.ReadToEnd()

            ' Keys such as "error(0).message" come back as literal flat names and are read that
            ' way throughout.
            response = HttpUtility.ParseQueryString(data)
            webResponse.Close()
            stOut.Close()
            reader.Close()
        Catch ex As Exception
            If Not IsNothing(response) Then
                response.Clear()
            End If

            If IsNothing(response) Then
                response = New NameValueCollection
            End If

            ' Failures are returned, not thrown. The collection always carries
            ' responseEnvelope.ack; on an exception it is FailureWithWarning with the exception
            ' text under "message", which callers match as a failure.
            response.Add("responseEnvelope.ack", PPAckCodes.FailureWithWarning.ToString)
            response.Add("message", ex.Message)
        End Try
        Return response

    End Function

    Public Function TripleDESDecode(ByVal value As String) As String
        Dim cryptoDES As New TripleDESCryptoServiceProvider

        cryptoDES.IV = New Byte(7) {}
        ' Encode and decode must derive the key and IV identically. Any change to key or
        ' derivation leaves stored PPFeesOwed values undecodable.
        cryptoDES.Key = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(key))

        Dim buffer As Byte() = Convert.FromBase64String(value)
        Dim ms As New MemoryStream(value.Length)

        Dim cs As New CryptoStream(ms, cryptoDES.CreateDecryptor(), CryptoStreamMode.Write)
        cs.Write(buffer, 0, buffer.Length)
        cs.FlushFinalBlock()

        ' The result is read before cs.Close, because closing the CryptoStream also closes ms.
        Dim result As Byte() = New Byte(CInt(ms.Length - 1)) {}
        ms.Position = 0
        ms.Read(result, 0, CInt(ms.Length))

        cs.Close()

        Return Encoding.UTF8.GetString(result)

    End Function

    Public Function TripleDESEncode(ByVal value As String) As String
        Dim cryptoDES As New TripleDESCryptoServiceProvider

        cryptoDES.IV = New Byte(7) {}
        ' This derivation must match TripleDESDecode exactly.
        cryptoDES.Key = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(key))

        Dim ms As New MemoryStream(value.Length * 2 - 1)
        Dim cs As New CryptoStream(ms, cryptoDES.CreateEncryptor(), CryptoStreamMode.Write)
        Dim buffer As Byte() = Encoding.UTF8.GetBytes(value)
        cs.Write(buffer, 0, buffer.Length)
        cs.FlushFinalBlock()

        ' The result is read before cs.Close, because closing the CryptoStream also closes ms.
        Dim result As Byte() = New Byte(CInt(ms.Length - 1)) {}
        ms.Position = 0
        ms.Read(result, 0, CInt(ms.Length))
        cs.Close()

        Return Convert.ToBase64String(result)

    End Function
#End Region

#Region "Payment"
    ''' <summary>
    ''' Pays a certain amount of money from a patient to the Ixmenex owner using a previously opened, valid and active pre-approval account from that patient.
    ''' </summary>
    ''' <param name="PatientID">The patient ID of the patient</param>
    ''' <param name="BankAccountID">Bank Account to pay to</param>
    ''' <param name="AmountToPay">Amount of money in Ixmenex currency. Function will manage conversions.</param>
    ''' <param name="TrackingID">TrackingID for the pay request (normally NeedsToPayID). Must be unique. Can be used to reverse transactions (later).</param>
    ''' <returns>Returns a PP_PayResponse object containing the status of the request. Status will be COMPLETED, ERROR or DECLINED. StatusNotes will contain additional information and response data. TimeStamp is the time the response was created. PayKey is the transaction ID from PayPal.</returns>
    ''' <remarks>Note that declining a payment does not necessarily imply that the pre-approval is out of balance. A PayPal account needs to have sufficient funds to cover the payment.</remarks>
    Public Function PP_Payment(ByVal PatientID As Guid, ByVal BankAccountID As Guid, ByVal AmountToPay As Single, ByVal TrackingID As String) As PP_PayResponse
        Dim Response As New PP_PayResponse

        Select Case AmountToPay
            ' A zero amount is reported COMPLETED without contacting PayPal, so callers can treat
            ' it as settled. No fee accrues for it.
            Case 0
                With Response
                    .StatusNotes = "Amount of zero not sent to PayPal"
                    .Status = PP_PaymentDetailsStatus.COMPLETED.ToString
                    .TimeStamp = Now
                    .PayKey = ""
                End With
                Return Response
            Case Is < 0
                With Response
                    .StatusNotes = "Amount cannot be less than zero"
                    .Status = "ERROR"
                    .TimeStamp = Now
                    .PayKey = ""
                End With
                Return Response
        End Select

        Try
            'strip out any old pre-approvals where new ones should exist
            RemoveOldPreApprovals(PatientID)

            'chect that there is not one that has the pending status updated to Approved.
            CheckForNewlyApprovedPa(PatientID)

            'get the preauth details
            Dim NewPADA As New SqlClient.SqlDataAdapter("SELECT * FROM PPPreApprovals WHERE Status = '" & PPPreAuthStatus.Approved.ToString & "' AND PatientID = @PatientID", conSLDB)
            ' The two calls above run first. Surplus approved pre-approvals are cancelled, and if
            ' none is approved locally a pending one is refreshed from PayPal, so a key approved
            ' moments ago can be used in this same call. Rows(0) is then taken without an ORDER
            ' BY.
            NewPADA.SelectCommand.Parameters.Add("@PatientID", SqlDbType.UniqueIdentifier).Value = PatientID
            Dim ds As New DataSet

            NewPADA.Fill(ds, "PreApprovals")

            If ds.Tables("PreApprovals").Rows.Count = 0 Then
                With Response
                    .StatusNotes = "Patient has no Approved Pre-Approval"
                    .Status = "ERROR"
                    .TimeStamp = Now
                    .PayKey = ""
                End With
                Return Response
            End If

            Dim drPA As DataRow = ds.Tables("PreApprovals").Rows(0)

            'gt the patient information
            Dim PatientsDA As New SqlClient.SqlDataAdapter("SELECT KnownAs, LastName FROM Patients WHERE PatientID = @PatientID", conSLDB)
            PatientsDA.SelectCommand.Parameters.Add("@PatientID", SqlDbType.UniqueIdentifier).Value = PatientID
            PatientsDA.Fill(ds, "Patients")
            ' The memo reads "Payment for <service> for <KnownAs> <LastName>". The service part is
            ' empty when GetServiceName returns "".
            Dim drPt = ds.Tables("Patients").Rows(0)

            'create a memo for the payment
            Dim Memo As String = "Payment for " & GetServiceName(TrackingID) & " for " & drPt("KnownAs") & " " & drPt("LastName")

            'get the bank account data for the payment
            Dim BADA As New SqlClient.SqlDataAdapter("SELECT BankAccountID, PPReceiverEmail, PPFeesOwed, PPCurrency, ExchangeRate FROM BankAccounts WHERE BankAccountID = @BankAccountID", conSLDB)
            BADA.SelectCommand.Parameters.Add("@BankAccountID", SqlDbType.UniqueIdentifier).Value = BankAccountID
            BADA.Fill(ds, "BankAccounts")
            If ds.Tables("BankAccounts").Rows.Count = 0 Then
                With Response
                    .StatusNotes = "PayPal account missing from Ixmenex"
                    .Status = "ERROR"
                    .TimeStamp = Now
                    .PayKey = ""
                End With
                Return Response
            ElseIf IsDBNull(ds.Tables("BankAccounts").Rows(0)("PPReceiverEmail")) OrElse CType(ds.Tables("BankAccounts").Rows(0)("PPReceiverEmail"), String).Trim = "" Then

                With Response
                    .StatusNotes = "Receiver Email missing from Ixmenex Bank Account Settings"
                    .Status = "ERROR"
                    .TimeStamp = Now
                    .PayKey = ""
                End With
                Return Response
            End If

            Dim drBA As DataRow = ds.Tables("BankAccounts").Rows(0)
            Dim ReceiverEmail As String = drBA.Item("PPReceiverEmail")

            'Determine if a fee will be charged for this transaction and increase the total amount sent
            Dim FeesOwed As Single
            If IsDBNull(drBA("PPFeesOwed")) Then
                FeesOwed = 0
            Else
                'Unencrypt fees outstanding
                FeesOwed = CType(TripleDESDecode(CType(drBA("PPFeesOwed"), String)), Single)
            End If

            'determine the Transaction Fees likewise
            FeesOwed = FeesOwed + TransactionFee
            Dim FeesOwedInPPCurrency As Single
            Dim FeeToPay As Single
            Dim FeesPaidDBCurrency As Single

            ' Fees build up in FeeCurrency and are only forwarded once the total reaches
            ' FeeThreshold. Below it, FeeToPay and FeesPaidDBCurrency stay 0 and MakePayment sends
            ' a single-receiver payment. The whole FeesOwed, including this payment's
            ' TransactionFee, is carried forward to the next payment.
            If FeesOwed >= FeeThreshold Then
                'time to send a payment. Work out how much in currency of patient PayPal account
                If FeeCurrency = drBA("PPCurrency") Then
                    FeesOwedInPPCurrency = FeesOwed
                Else
                    FeesOwedInPPCurrency = Math.Round(ConvertCurrency(FeeCurrency, drBA("PPCurrency"), FeesOwed, drBA("ExchangeRate")), 2)
                End If
                ' The fee travels as the secondary receiver of a chained payment, and that amount
                ' cannot exceed the primary amount, so it is capped at AmountToPay. For example,
                ' 2.10 owed in the account currency on a 1.50 payment sends 1.50 and leaves the
                ' rest owed.
                FeeToPay = Math.Round(Math.Min(FeesOwedInPPCurrency, AmountToPay), 2)
                ' When the whole debt fits, the exact FeeCurrency figure is cleared, so no
                ' conversion rounding is left behind. A partial fee is converted back to
                ' FeeCurrency to work out how much of the debt it settled. When ConvertCurrency
                ' could get no rate (-1), no fee is sent and the whole debt is carried forward.
                If FeeToPay < 0 Then
                    FeeToPay = 0
                ElseIf FeeToPay = FeesOwedInPPCurrency Then
                    FeesPaidDBCurrency = FeesOwed
                Else
                    FeesPaidDBCurrency = ConvertCurrency(drBA("PPCurrency"), FeeCurrency, FeeToPay, drBA("ExchangeRate"))
                End If
            End If

            'make the request for payment
            Dim Reply As NameValueCollection = MakePayment(CType(drPA("PreApprovalKey"), String), CType(drPA("Currency"), String), ReceiverEmail, AmountToPay, FeeToPay, TrackingID, Memo)

            Dim Successful As Boolean = False
            If IsNothing(Reply) Then
            Else
                Select Case Reply("responseEnvelope.ack")
                    Case Nothing
                    Case PPAckCodes.Success.ToString
                        ' Only Success with paymentExecStatus COMPLETED counts as paid.
                        ' SuccessWithWarning, or Success with any other execution status, falls
                        ' through to the not-completed branch; with no error ids it is reported as
                        ' DECLINED.
                        If Reply("paymentExecStatus") = "COMPLETED" Then
                            Successful = True
                        End If
                    Case PPAckCodes.SuccessWithWarning.ToString
                End Select
            End If

            ' After a completed payment the order matters. Spend totals and fee debt are saved
            ' first. Then the pre-approval is re-checked with zero minimums, which flags it
            ' Expired only once credit, days or payment count have run out. Renewal is checked
            ' last, against that updated row.
            If Successful Then
                'Update pre-approval spend totals in db
                drPA("CurrentPaymentsAmount") += AmountToPay
                drPA("CurrentPayments") += 1

                ' Constructing the builder registers it on NewPADA and gives Update its UPDATE
                ' command. The variable is never read, but the construction is required before
                ' Update.
                Dim da As New SqlCommandBuilder(NewPADA)
                NewPADA.Update(ds, "PreApprovals")

                'Update outstanding ixmenex fees owed in DB
                FeesOwed = FeesOwed - FeesPaidDBCurrency

                ' FeesOwed already includes this payment's TransactionFee, but it is only
                ' persisted here. Declined or failed payments therefore add nothing to the stored
                ' debt. The value must be written in the same encrypted ToString form that
                ' TripleDESDecode and CType parse when it is read back.
                drBA("PPFeesOwed") = TripleDESEncode(FeesOwed.ToString)
                Dim BADAUpdate As New SqlCommandBuilder(BADA)
                BADA.Update(ds, "BankAccounts")

                'Check pre-approval DB and update if required
                CheckPAStatus(CType(drPA("PreApprovalKey"), String), 0, 0, True)

                'Create a new pre-approval if not present and email out if necessary
                CreateNewPAifNeeded(PatientID)

                'Send response
                With Response
                    .StatusNotes = String.Format("PayPal COMPLETED. Details: {0}", NVCtoString(Reply))
                    .Status = PP_PaymentDetailsStatus.COMPLETED.ToString
                    ' The timestamp comes from PayPal's response envelope, not the local clock.
                    .TimeStamp = CType(Reply("responseEnvelope.timestamp"), Date)
                    .PayKey = Reply("payKey")
                End With
                Return Response
            Else
                'not completed

                With Response
                    ' Top-level envelope errors are checked before per-receiver payErrorList
                    ' errors. Only 520002 and unlisted top-level error ids come back as ERROR.
                    ' Everything else, including a response with no error id at all, is DECLINED.
                    Select Case Reply("error(0).errorId")
                        Case Nothing

                            Select Case Reply("payErrorList.payError(0).error.errorId")
                                Case Nothing
                                    'Payment has been DECLINED
                                    .Status = PP_PaymentDetailsStatus.DECLINED.ToString
                                    .StatusNotes = String.Format("PayPal DECLINED. Details: {0}", NVCtoString(Reply))
                                Case "580036"
                                    'Payment has been DECLINED
                                    .Status = PP_PaymentDetailsStatus.DECLINED.ToString
                                    .StatusNotes = String.Format("PayPal DECLINED. Has patient card expired?: {0}. Details: {1}", Reply("payErrorList.payError(0).error.message"), NVCtoString(Reply))
                                Case "520002"
                                    'Account sending money restricted or cannot receive funds - error for the practice
                                    .Status = "ERROR"
                                    .StatusNotes = String.Format("PayPal ERROR. Practice or Patient Paypal Account Error: {0}. Details: {1}", Reply("payErrorList.payError(0).error.message"), NVCtoString(Reply))
                                Case Else
                                    'Payment has been DECLINED
                                    .Status = PP_PaymentDetailsStatus.DECLINED.ToString
                                    .StatusNotes = String.Format("PayPal DECLINED. Practice or Patient Paypal Account Error: {0}. Details: {1}", Reply("payErrorList.payError(0).error.message"), NVCtoString(Reply))
                            End Select

                        Case "589009"
                            '589009 Pre-approved payments are not active or approved.

                            'Payment has been DECLINED
                            .Status = PP_PaymentDetailsStatus.DECLINED.ToString
                            .StatusNotes = String.Format("PayPal DECLINED: {0} - ErrorID: {1}. Details: {2}", Reply("error(0).message"), Reply("error(0).errorId"), NVCtoString(Reply))
                        Case Else
                            .Status = "ERROR"
                            .StatusNotes = String.Format("PayPal ERROR: {0} - ErrorID: {1}. Details: {2}", Reply("error(0).message"), Reply("error(0).errorId"), NVCtoString(Reply))
                    End Select
                    .TimeStamp = Now
                    ' A payKey can be present even when the payment did not complete.
                    .PayKey = If(String.IsNullOrEmpty(Reply("payKey")), "", Reply("payKey"))
                End With
                Return Response
            End If
        Catch ex As Exception
            With Response
                .StatusNotes = "clsPayPal PP_Payment Exception: " & ex.ToString
                .Status = "ERROR"
                .TimeStamp = Now
                .PayKey = ""
            End With
            Return Response
        End Try
    End Function

    ''' <summary>
    ''' Gets the name of a service for a payment based on a TrackingID for that payment
    ''' </summary>
    ''' <param name="TrackingID">NeedsTopayID</param>
    ''' <returns>Name of the service such as Membership, Schedule Pay, Schedule Payment etc.as a String</returns>
    ''' <remarks>The NeedsToPay entry for TrackingID must exist for the function to work.</remarks>
    Private Function GetServiceName(TrackingID As String) As String
        'has to do a db query to find out what the payment is for.
        'if it was generated by the velbedex server service for a pending payment, then it was generated by scheduling a payment or more likely a new payment which will be a membership.
        'if it was generated by the velbedex server service for an activated pre-authorisation then that will become a memberships for a group of services paid at the end of the day
        'if it was generated from a TreamentSheet then the product will be a service name and it will be a specific service.
        'if it was generated by a direct debit then it will be a membership or part membership payment.
        'if it was generated by an auto bill then it will be part of a scheduled pay - needs new field on the NeedsToPay row
        'if it was created by CIM then it may be a Schedule Payment

        'look in the ledger first - this will be most of the time.
        Dim LedgersDA As New SqlClient.SqlDataAdapter("select productname, ledgerdate from Products inner join ledgers on ledgers.productid = products.productid inner join Needstopay on ledgers.needstopayid = needstopay.needstopayid where ordernumber = @ordernumber", conSLDB)
        LedgersDA.SelectCommand.Parameters.Add("@ordernumber", SqlDbType.VarChar).Value = TrackingID
        Dim Ledgers As New DataTable
        LedgersDA.Fill(Ledgers)

        If Ledgers.Rows.Count = 0 Then
            'keep searching
        Else
            Return String.Format("{0} billed {1:g}", Ledgers.Rows(0)("productname"), Ledgers.Rows(0)("ledgerdate"))
        End If

        'so it is not in the ledger. Is it in the scheduledpayvelbedex table?
        Dim ScheduledPayZTCmd As New SqlCommand("select RepeatAfter from scheduledpayvelbedex inner join Needstopay on scheduledpayvelbedex.needstopayid = needstopay.needstopayid where ordernumber = @ordernumber", conSLDB)
        ScheduledPayZTCmd.Parameters.Add("@ordernumber", SqlDbType.VarChar).Value = TrackingID

        conSLDB.Open()
        ' ExecuteScalar returns Nothing when no row matches, but DBNull when a row matches with a
        ' null RepeatAfter. The two cases are handled differently below.
        Dim repeatafter As Object = ScheduledPayZTCmd.ExecuteScalar
        conSLDB.Close()
        If IsNothing(repeatafter) Then
            'search again
        Else
            If IsDBNull(repeatafter) OrElse CType(repeatafter, String) = "" Then
                Return "Schedule Pay"
            Else
                Return "Membership"
            End If
        End If

        'Now it must be an auto bill - hard to tell if it is a membership as repeatAfter is set to 0 for bill forward build schedule or 7 for scheduled pay build schedule
        'therefore assume that it is a membership if no other entries and Schedule Pay if there are other entries.
        ScheduledPayZTCmd.CommandText = "select count(*) from autobills inner join Needstopay on autobills.needstopayid = needstopay.needstopayid where ordernumber = @ordernumber"
        conSLDB.Open()
        Dim abCount As Integer = CType(ScheduledPayZTCmd.ExecuteScalar, Integer)
        conSLDB.Close()
        ' Only more than one autobill entry is named a scheduled payment; otherwise the service
        ' name is "".
        If abCount > 1 Then
            Return "Scheduled Payment"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Makes a payment request to PayPal in the amount specified
    ''' </summary>
    ''' <param name="PreApprovalKey">The PreApprovalKey of a pre-approval associated with the patient</param>
    ''' <param name="ReceiverEmail">The Recipient email for PayPal to send the payment to</param>
    ''' <param name="AmountToPay">Amount to pay (will be converted according to the Currency from the pre-approval)</param>
    ''' <param name="TrackingID">Tracking ID for the pay request</param>
    ''' <returns>A NameValueCollection of the response from PayPal</returns>
    ''' <remarks>TrackingID must be unique to avoid errors with PayPal</remarks>
    Private Function MakePayment(ByVal PreApprovalKey As String, Currency As String, ByVal ReceiverEmail As String, ByVal AmountToPay As Single, ByVal TransactionFee As Single, ByVal TrackingID As String, Optional ByVal Memo As String = "Ixmenex VelbeDex Transaction") As NameValueCollection

        'prepare and send the request
        CreateHeader("Pay")

        ' CreateHeader("Pay") above has set the endpoint and headers this request is posted with.
        Dim ReqData As String = "preapprovalKey=" & PreApprovalKey
        ReqData &= "&requestEnvelope.errorLanguage=en_US"
        ReqData &= "&actionType=PAY"
        ReqData &= "&returnUrl=" & HttpUtility.UrlEncode(ReturnURL)
        ReqData &= "&cancelUrl=" & HttpUtility.UrlEncode(CancelURL)
        ReqData &= "&currencyCode=" & Currency
        ReqData &= "&memo=" & HttpUtility.UrlEncode(Memo)
        ' The TrackingID is later used by GetPaymentDetails to find this payment again.
        ReqData &= "&trackingId=" & TrackingID
        ReqData &= "&receiverList.receiver(0).amount=" & AmountToPay
        ReqData &= "&receiverList.receiver(0).email=" & ReceiverEmail
        ' A non-zero fee makes this a chained payment. The patient is charged AmountToPay once,
        ' receiver(0) receives all of it, and the fee in receiver(1) is passed on out of the
        ' practice's share.
        If TransactionFee > 0 Then
            ReqData &= "&receiverList.receiver(0).primary=true"
            ' With PRIMARYRECEIVER the practice account bears all PayPal fees, so the fee leg
            ' arrives at IxmenexEmail in full.
            ReqData &= "&feesPayer=PRIMARYRECEIVER"
            ReqData &= "&receiverList.receiver(1).amount=" & TransactionFee
            ReqData &= "&receiverList.receiver(1).email=" & IxmenexEmail
            ReqData &= "&receiverList.receiver(1).primary=false"
            ' If either leg fails, both are reversed, so a patient payment never completes without
            ' its fee leg or the reverse.
            ReqData &= "&reverseAllParallelPaymentsOnError=true"
        Else
            ' With a single receiver, EACHRECEIVER means the practice account bears the PayPal
            ' fee.
            ReqData &= "&feesPayer=EACHRECEIVER"
        End If

        ' Both the outgoing request and PayPal's reply go to the daily text log.
        WriteToTxtLog(ReqData)

        Dim Reply As NameValueCollection = PayPalHttpRequest(ReqData)

        WriteToTxtLog(ConstructQueryString(Reply))

        Return Reply
    End Function

    ''' <summary>
    ''' Makes a check with PayPal to see the details of a previous payment. Useful to reconcile payments that are in a pending state - it may eventually be better to poll PayPal a few times before giving up in the meantime.
    ''' </summary>
    ''' <param name="TrackingID">TrackingID of the pre-approval to check</param>
    ''' <returns>Returns a PP_PayResponse object containing the status of the request. Status will be COMPLETED, ERROR or DECLINED. StatusNotes will contain additional information and response data. TimeStamp is the time the response was created. PayKey is the transaction ID from PayPal.</returns>
    ''' <remarks></remarks>
    Public Function PP_PaymentDetails(TrackingID As String) As PP_PayResponse

        Dim Response As New PP_PayResponse
        Dim Reply As NameValueCollection = GetPaymentDetails(TrackingID)

        If IsNothing(Reply) Then
            With Response
                .StatusNotes = String.Format("PayPal Re-Check FAILED: {0}. Details: {1}", Reply("status"), NVCtoString(Reply))
                .Status = PP_PaymentDetailsStatus.FAILED.ToString
                .TimeStamp = CType(Reply("responseEnvelope.timestamp"), Date)
                .PayKey = Reply("payKey")
            End With
            Return Response
        End If

        Select Case Reply("responseEnvelope.ack")
            Case Nothing
                With Response
                    .StatusNotes = String.Format("PayPal Re-Check FAILED: {0}. Details: {1}", Reply("status"), NVCtoString(Reply))
                    .Status = PP_PaymentDetailsStatus.FAILED.ToString
                    .TimeStamp = CType(Reply("responseEnvelope.timestamp"), Date)
                    .PayKey = Reply("payKey")
                End With
                Return Response
            Case PPAckCodes.Success.ToString, PPAckCodes.SuccessWithWarning.ToString
                ' This branch is only reached on a Success or SuccessWithWarning ack.
                Select Case Reply("status").ToString
                    Case PaymentDetailsStatus.COMPLETED.ToString
                        'payment was completed
                        With Response
                            .StatusNotes = String.Format("PayPal Re-Check COMPLETED. Details: {0}", NVCtoString(Reply))
                            .Status = PP_PaymentDetailsStatus.COMPLETED.ToString
                            .TimeStamp = CType(Reply("responseEnvelope.timestamp"), Date)
                            .PayKey = Reply("payKey")
                        End With
                        Return Response
                    ' CREATED means no funds moved, so it is reported as DECLINED rather than
                    ' retried.
                    Case PaymentDetailsStatus.CREATED.ToString
                        'this means that the funds were not sufficient or some other reason. Treat as declined per Ixmenex policy only not to double bill
                        With Response
                            .StatusNotes = String.Format("PayPal Re-Check CREATED only: No Funds. Details: {0}", NVCtoString(Reply))
                            .Status = PP_PaymentDetailsStatus.DECLINED.ToString
                            .TimeStamp = CType(Reply("responseEnvelope.timestamp"), Date)
                            .PayKey = Reply("payKey")
                        End With
                        Return Response
                    Case Else
                        With Response
                            .StatusNotes = String.Format("PayPal Re-Check FAILED: {0}. Details: {1}", Reply("status"), NVCtoString(Reply))
                            .Status = PP_PaymentDetailsStatus.FAILED.ToString
                            .TimeStamp = CType(Reply("responseEnvelope.timestamp"), Date)
                            .PayKey = Reply("payKey")
                        End With
                        Return Response
                End Select
            Case Else
                With Response
                    Select Case Reply("error(0).errorId")
                        Case Nothing
                            .StatusNotes = String.Format("PayPal Re-Check FAILED. Details: {0}", NVCtoString(Reply))
                            .Status = PP_PaymentDetailsStatus.FAILED.ToString
                        Case "579051"
                            .StatusNotes = String.Format("PayPal Re-Check TRACKINGID NOT PRESENT: {0}. Details: {1}", Reply("status"), NVCtoString(Reply))
                            .Status = PP_PaymentDetailsStatus.NOTPRESENT.ToString
                        Case Else
                            .StatusNotes = String.Format("PayPal Re-Check FAILED: {0}. Details: {1}", Reply("error(0).message"), NVCtoString(Reply))
                            .Status = PP_PaymentDetailsStatus.FAILED.ToString
                    End Select
                    .TimeStamp = Now
                    .PayKey = ""
                End With
                Return Response
            End Select

    End Function

    ''' <summary>
    ''' Makes a check with PayPal to see the details of a payment
    ''' </summary>
    ''' <param name="TrackingID">TrackingID of the needstopay to check</param>
    ''' <returns>A NameValueCollection of the response from PayPal</returns>
    ''' <remarks></remarks>
    Private Function GetPaymentDetails(ByVal TrackingID As String) As NameValueCollection

        CreateHeader("PaymentDetails")
        Dim ReqData As String = "trackingId=" & TrackingID
        ReqData &= "&requestEnvelope.errorLanguage=en_US"

        Return PayPalHttpRequest(ReqData)
    End Function
#End Region

#Region "Pre-Approval Creation and Deletion"

    ''' <summary>
    ''' Checks for an existing pre-approval for a patient and if there is none, creates a new one.
    ''' </summary>
    ''' <param name="PatientID">PatientID of the patient for which to create a pre-approval</param>
    ''' <param name="BankAccountID">Bank Account that will recieve the pay requests.</param>
    ''' <returns>If there is a problem, returns a NameValueCollection with one key "Error" and the error as the associated item. If successful, returns a NameValueCollection with an "Error" key with "" as the associated item and a "PreApprovalKey" with the associated item being the paypal pre-approval key</returns>
    ''' <remarks>Pre-Approvals usually take less than 12 hours to activate and a new one is only valid for 24 hours</remarks>
    Public Function CreatePreApproval(ByVal PatientID As Guid, ByVal BankAccountID As Guid) As NameValueCollection
        'connect to paypal and create a pre-approval key. save it to the new pre-approvals table. link it to the patient.
        'check that there is not already a perfectly ok one there.
        Dim Results As New NameValueCollection

        ' A pending key (Created or Emailed) is reused instead of requesting a second one, so
        ' repeated sends do not pile up pre-approvals.
        Dim PAKey As String = PendingPreApprovalKeyFromPatientID(PatientID)

        If PAKey <> "" Then
            Results.Add("Error", "")
            Results.Add("PreApprovalKey", PAKey)
            Return Results
        End If


        Dim PreApprovalParams As New PPpreApprovalParameters

        'get the pay pal paramters
        PreApprovalParams = RequestPreApproval(PatientID, BankAccountID)
        If PreApprovalParams.Status = PPAckCodes.Failure.ToString Or PreApprovalParams.Status = PPAckCodes.FailureWithWarning.ToString Then
            Results.Add("Error", "Unable to connect with Paypal." & vbCrLf & "Message: " & PreApprovalParams.StatusNotes)
            Results.Add("PreApprovalKey", "")
            Return Results
        End If

        'write to the database
        Dim NewPA As New SqlClient.SqlCommand("INSERT INTO PPpreApprovals (PreApprovalKey, PatientID, Status, EndDate, DateCreated, BankAccountID, maxTotalAmountOfAllPayments, maxNumberOfPaymentsPerPeriod, CurrentPaymentsAmount, CurrentPayments) VALUES(@PreApprovalKey, @PatientID, @Status, @EndDate, @DateCreated, @BankAccountID, @maxTotalAmountOfAllPayments, @maxNumberOfPaymentsPerPeriod, @CurrentPaymentsAmount, @CurrentPayments)", conSLDB)
        With NewPA.Parameters
            .Add("@PreApprovalKey", SqlDbType.VarChar).Value = PreApprovalParams.preApprovalKey
            .Add("@PatientID", SqlDbType.UniqueIdentifier).Value = PatientID
            .Add("@Status", SqlDbType.VarChar).Value = PPPreAuthStatus.Created.ToString
            .Add("@EndDate", SqlDbType.DateTime).Value = PreApprovalParams.EndDate
            .Add("@DateCreated", SqlDbType.DateTime).Value = Now
            .Add("@BankAccountID", SqlDbType.UniqueIdentifier).Value = BankAccountID
            ' Limits and counters start at 0 and are only filled in from PayPal by
            ' UpdatePADetails. Until then, CheckPAStatus sees no payments left and reads the row
            ' as Expired.
            .Add("@maxTotalAmountOfAllPayments", SqlDbType.Int).Value = 0
            .Add("@maxNumberOfPaymentsPerPeriod", SqlDbType.Int).Value = 0
            .Add("@CurrentPaymentsAmount", SqlDbType.Int).Value = 0
            .Add("@CurrentPayments", SqlDbType.Int).Value = 0
        End With
        Try
            'write to the db
            conSLDB.Open()

            'add a new pre-authroisation with status created
            Dim rowsWritten As Integer = NewPA.ExecuteNonQuery
            conSLDB.Close()
            Select Case rowsWritten
                Case 1
                    Results.Add("Error", "")
                    Results.Add("PreApprovalKey", PreApprovalParams.preApprovalKey)
                Case Else
                    Results.Add("Error", "Could not write to database")
                    Results.Add("PreApprovalKey", "")
            End Select
        Catch ex As Exception
            Results.Add("Error", "Cannot connect to database: " & ex.Message)
            Results.Add("PreApprovalKey", "")
        Finally
            If conSLDB.State = ConnectionState.Open Then
                conSLDB.Close()
            End If
        End Try
        Return Results
    End Function

    ''' <summary>
    ''' Cleans up any old pre-authorisations for a patient. Any active one with a longer life span than the current one, or multiples of the same time will only lead to the wrong one being used. Therefore, in this case, they should be canceled.
    ''' </summary>
    ''' <param name="PatientID">Patient ID of the patient to manage the pre-approvals for</param>
    ''' <returns>Returns an integer indicating the number of pre-approvals cancelled.</returns>
    ''' <remarks>Normally, only one pre-approval is needed, however, on occasion there may be two or more active pre-approvals, one newer and one older and still valid. This can lead to the wrong one being used which significantly reduces the length of the pre-approval overall.</remarks>
    Public Function RemoveOldPreApprovals(ByVal PatientID As Guid) As Integer

        RemoveOldPreApprovals = 0

        'get pre approval details
        Dim ds As New DataSet
        ' Rows are ordered by EndDate descending; row 0, the latest ending, is kept and the rest
        ' are cancelled.
        Dim NewPADA As New SqlClient.SqlDataAdapter("SELECT PreApprovalKey FROM PPPreApprovals WHERE PatientID = @PatientID AND Status = '" & PPPreAuthStatus.Approved.ToString & "' ORDER BY EndDate DESC", conSLDB)
        NewPADA.SelectCommand.Parameters.Add("@PatientID", SqlDbType.UniqueIdentifier).Value = PatientID
        NewPADA.Fill(ds, "PreApprovals")
        If ds.Tables("PreApprovals").Rows.Count > 1 Then
            'need to cancel some pre-approvals
            RemoveOldPreApprovals = ds.Tables("PreApprovals").Rows.Count - 1

            ' This starts at 1 so the latest-ending row survives. The return value counts
            ' cancellations attempted, not those PayPal confirmed.
            For i As Integer = 1 To ds.Tables("PreApprovals").Rows.Count - 1
                CancelPreapproval(ds.Tables("PreApprovals").Rows(i)("PreApprovalKey"))
            Next
        End If
    End Function

    ''' <summary>
    ''' Requests a pre-approval key from PayPal
    ''' </summary>
    ''' <param name="PatientID">The ID of the patient for whom a key is requested</param>
    ''' <returns>A PPpreApprovalParameters object containing the NVP from PayPal API Preapproval</returns>
    ''' <remarks></remarks>
    Private Function RequestPreApproval(ByVal PatientID As Guid, ByVal BankAccountID As Guid) As PPpreApprovalParameters
        'get the pay pal account email and limits from the bank account using the bank account id.
        'PPReceiverEmail, PPCurrency, PPmaxTotalAmountOfAllPayments, PPMaxPayments, PPpreApprovalDuration
        Dim Params As New PPpreApprovalParameters
        Dim ds As New DataSet
        Dim BADA As New SqlClient.SqlDataAdapter("Select BankAccountID, AccountType, PPReceiverEmail, PPCurrency, PPmaxTotalAmountOfAllPayments, PPmaxNumberOfPaymentsPerPeriod, PPpreApprovalDuration from BankAccounts WHERE BankAccountID = @BankAccountID", conSLDB)
        BADA.SelectCommand.Parameters.Add("@BankAccountID", SqlDbType.UniqueIdentifier).Value = BankAccountID
        BADA.Fill(ds, "BankAccounts")
        Dim drBA As DataRow = ds.Tables("BankAccounts").Rows(0)
        ' AccountType must be exactly "PayPal".
        If drBA("AccountType") <> "PayPal" Then
            Params.Status = PPAckCodes.Failure.ToString
            Params.StatusNotes = "Incorrect Ixmenex Account Type - must be 'PayPal'"
            Return Params
        End If

        If Not ValidEmailFormat(drBA("PPReceiverEmail")) Then
            Params.Status = PPAckCodes.Failure.ToString
            Params.StatusNotes = "Invalid email address in Ixmenex Bank Account Settings"
            Return Params
        End If

        'find out what the exchange should be
        'related to ixmenex membership fee which is in USD
        Dim MaxDBcurrency As Integer = CInt(ConvertCurrency(PayPalCurrencies.USD.ToString, CType(drBA("PPCurrency"), String), CType(drBA("PPmaxTotalAmountOfAllPayments"), Single), 0))
        ' PPmaxTotalAmountOfAllPayments is held in USD and converted to the account currency with
        ' a fresh rate (LastExchangeRate 0). Only 70% of it is requested. For example, 500 USD at
        ' 1.50 gives 750, then 525. CInt rounds to whole units, so the F2 value sent always ends
        ' in .00.
        MaxDBcurrency = CInt(0.7 * MaxDBcurrency)

        CreateHeader("Preapproval")

        'times to use in the request
        Dim TimeFormat As String = "yyyy-MM-ddTHH:mm:ss.fffZ"
        ' The duration in days comes from BankAccounts and is counted from UTC now.
        Dim EndDate As DateTime = DateAdd(DateInterval.Day, CDbl(drBA("PPpreApprovalDuration")), Now.ToUniversalTime)

        Dim ReqData As String = "currencyCode=" & drBA("PPCurrency")
        ' The trailing Z in TimeFormat marks UTC, which is why both times use ToUniversalTime.
        ReqData &= "&startingDate=" & Format(Now.ToUniversalTime, TimeFormat)
        ReqData &= "&endingDate=" & Format(EndDate, TimeFormat)
        ReqData &= "&maxNumberOfPayments=" & drBA("PPmaxNumberOfPaymentsPerPeriod")
        ReqData &= "&maxTotalAmountOfAllPayments=" & MaxDBcurrency.ToString("F2")
        ReqData &= "&pinType=NOT_REQUIRED"
        ReqData &= "&requestEnvelope.errorLanguage=en_US"
        ReqData &= "&returnUrl=" & ReturnURL
        ReqData &= "&cancelUrl=" & CancelURL

        'gets the response.
        Dim response As NameValueCollection = PayPalHttpRequest(ReqData)

        'wirte the response object
        Params.Status = response("responseEnvelope.ack")
        Params.StatusNotes = response("message")
        ' preapprovalKey is absent on failure; CreatePreApproval rejects Failure and
        ' FailureWithWarning acks before using it.
        Params.preApprovalKey = response("preapprovalKey")
        Params.EndDate = EndDate
        Return Params

    End Function

    ''' <summary>
    ''' Returns the first (newest) approved pre-approval for a patient.
    ''' </summary>
    ''' <param name="PatientID">Patient ID of the patient to look for</param>
    ''' <returns>String with Pre-Approval Key or a blank string if none is found.</returns>
    ''' <remarks>By stripping out old pre-pprovals with either the RemoveOlderPrevApprovals or CheckPAStatus functions, the newest pre-approval should always be the one on top.</remarks>
    Public Function PreApprovalKeyFromPatientID(ByVal PatientID As Guid) As String
        ' This can call PayPal to cancel each surplus approved pre-approval before the lookup
        ' runs.
        RemoveOldPreApprovals(PatientID)
        'here just look for an active pre-approval in the database
        Dim selectPA As New SqlClient.SqlCommand("SELECT PreApprovalKey FROM PPPreApprovals WHERE PatientID = @PatientID AND Status = '" & PPPreAuthStatus.Approved.ToString & "'", conSLDB)
        selectPA.Parameters.Add("@PatientID", SqlDbType.UniqueIdentifier).Value = PatientID

        conSLDB.Open()
        ' ExecuteScalar returns the first matching row's key, or Nothing when there is none.
        Dim PAKey As Object = selectPA.ExecuteScalar

        conSLDB.Close()

        If IsNothing(PAKey) OrElse IsDBNull(PAKey) Then
            Return ""
        Else
            Return PAKey.ToString
        End If

    End Function

    ''' <summary>
    ''' Returns the pending pre-approval for a patient.
    ''' </summary>
    ''' <param name="PatientID">Patient ID of the patient to look for</param>
    ''' <returns>String with Pre-Approval Key or a blank string if none is found.</returns>
    ''' <remarks>Only returns ones with Status Created or Emailed. Status Approved and other statuses will not be found.</remarks>
    Public Function PendingPreApprovalKeyFromPatientID(ByVal PatientID As Guid) As String
        RemoveOldPreApprovals(PatientID)
        'here just look for an active pre-approval in the database
        Dim selectPA As New SqlClient.SqlCommand("SELECT PreApprovalKey FROM PPPreApprovals WHERE PatientID = @PatientID AND (Status = '" & PPPreAuthStatus.Created.ToString & "' OR Status = '" & PPPreAuthStatus.Emailed.ToString & "')", conSLDB)
        selectPA.Parameters.Add("@PatientID", SqlDbType.UniqueIdentifier).Value = PatientID

        conSLDB.Open()
        Dim PAKey As Object = selectPA.ExecuteScalar

        conSLDB.Close()

        If IsNothing(PAKey) OrElse IsDBNull(PAKey) Then
            Return ""
        Else
            Return PAKey.ToString
        End If

    End Function

    ''' <summary>
    ''' Determines the effective status of a PayPal pre-approval
    ''' </summary>
    ''' <param name="PreApprovalKey">Pre-Approval key of Pay Approval to check</param>
    ''' <param name="MinCredit">Optional. If this amount of credit is not avaliable in the account, the account will be flagged EXPIRED. Interpretation should be back in local currency.</param>
    ''' <param name="MinDays">Optional. If this many days or less are left on the account, it will be flagged EXPIRED.</param>
    ''' <param name="WriteToDB">Optional: only Finance Officer should write though. Setting to True WILL overwrite the current pre-approval status with the resulting status (other than to reduce number of pay actions).</param>
    ''' <returns>The effective status of the pre-approval (will only show expired, approved or cancelled statuses)</returns>
    ''' <remarks></remarks>
    Public Function CheckPAStatus(ByVal PreApprovalKey As String, Optional ByVal MinCredit As Single = 0, Optional ByVal MinDays As Single = 0, Optional ByVal WriteToDB As Boolean = False) As PPPreAuthStatus

        Dim ds As New DataSet
        Dim NewPADA As New SqlClient.SqlDataAdapter("SELECT * FROM PPPreApprovals WHERE PreApprovalKey = @PreApprovalKey", conSLDB)
        NewPADA.SelectCommand.Parameters.Add("@PreApprovalKey", SqlDbType.VarChar).Value = PreApprovalKey
        NewPADA.Fill(ds, "PreApprovals")
        Dim drPA As DataRow = ds.Tables("PreApprovals").Rows(0)

        'get the current status from the db
        Dim PAStatus As PPPreAuthStatus = ConvertStringToPPPreAuthStatus(drPA("Status"))
        ' The tests below can only move the status to Expired. Otherwise the stored status is
        ' returned unchanged, whatever it is.
        Dim OldStatus As PPPreAuthStatus = PAStatus
        ' For example, a maximum of 500 with 430 spent leaves 70, which is below a MinCredit of
        ' 100, so the status becomes Expired.
        Dim AvailableCredit As Single = drPA("maxTotalAmountOfAllPayments") - drPA("CurrentPaymentsAmount")
        If AvailableCredit < MinCredit Then
            PAStatus = PPPreAuthStatus.Expired
        End If

        ' Hours divided by 24 keeps fractions; 36 hours left gives 1.5 days. The value goes
        ' negative once EndDate has passed.
        Dim AvailableDays As Single = DateDiff(DateInterval.Hour, Now, CDate(drPA("EndDate"))) / 24
        If AvailableDays < MinDays Then
            PAStatus = PPPreAuthStatus.Expired
        End If

        Dim AvailablePayments As Integer = drPA("maxNumberOfPaymentsPerPeriod") - drPA("CurrentPayments")
        ' This also trips for rows whose maxNumberOfPaymentsPerPeriod is still the 0 written at
        ' creation.
        If AvailablePayments < 1 Then
            PAStatus = PPPreAuthStatus.Expired
        End If

        If WriteToDB Then
            ' The database is written only when the status changed, so an unchanged row costs no
            ' update.
            If PAStatus = OldStatus Then
            Else
                'writing a change. first get a save
                Dim updateda As New SqlCommandBuilder(NewPADA)

                drPA("Status") = PAStatus
                NewPADA.Update(ds, "PreApprovals")

            End If
        End If

        Return PAStatus
    End Function

    Public Function CheckPAStatus(pppa As DAL.Models.PaypalPreApproval) As DAL.Models.PaypalPreApproval.Statuses

    End Function

    Public Sub CheckForNewlyApprovedPa(ByVal patientId As Guid)
        If PreApprovalKeyFromPatientID(patientId) = "" Then
            Dim pendingKey = PendingPreApprovalKeyFromPatientID(patientId)
            If pendingKey <> "" Then
                UpdatePADetails(pendingKey)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Manages a pay pal pre-approval for a patient - finds the effectiveness of it, creates, pays or cancels.
    ''' Returns an empty string if all goes well.
    ''' Returns the error if a problem occur to display to the screen
    ''' </summary>
    ''' <param name="PatientID">The patient identifier.</param>
    ''' <param name="SendEmail">send an email or not.</param>
    ''' <returns></returns>
    Public Function CreateNewPAifNeeded(ByVal PatientID As Guid, Optional ByVal SendEmail As Boolean = True) As String

        Dim PAKey As String = PreApprovalKeyFromPatientID(PatientID)
        If PAKey = "" Then
            Return "Patient has no Pre-Authorization to renew"
        End If

        Dim ActualTimeMax As Single
        Dim AvgLedgerSpend As Single
        Dim ds As New DataSet
        ' TOP uses AvgOver (4). Rows are grouped by calendar day and Billed value, newest first,
        ' and zero bills are left out.
        Dim LedgersDA As New SqlClient.SqlDataAdapter("select TOP(" & AvgOver & ") DATEADD(dd , 0, DATEDIFF(dd, 0, ledgerdate)) as LedgerDate, sum(Billed) as Billed from ledgers group by PatientID, DATEADD(dd , 0, DATEDIFF(dd, 0, ledgerdate)), Billed having PatientID = @PatientID AND Billed <> 0 ORDER BY DATEADD(dd , 0, DATEDIFF(dd, 0, ledgerdate)) DESC", conSLDB)
        LedgersDA.SelectCommand.Parameters.Add("@PatientID", SqlDbType.UniqueIdentifier).Value = PatientID
        LedgersDA.Fill(ds, "Ledgers")

        'dim the max value by the number of items in the averge

        If ds.Tables("Ledgers").Rows.Count = 0 Then
            '7 days and current adjustment fee
            ActualTimeMax = 7
            ' With no billing history, renewal is judged on a 7-day span and the primary
            ' adjustment fee.
            AvgLedgerSpend = AdjustmentFee()
        Else
            For Each dr As DataRow In ds.Tables("Ledgers").Rows
                AvgLedgerSpend += dr("Billed")
            Next
            ' For example, bills of 40, 60, 50 and 50 average 50, so with SpendFactor 2 the
            ' pre-approval needs 100 of credit left.
            AvgLedgerSpend = AvgLedgerSpend / ds.Tables("Ledgers").Rows.Count
            If ds.Tables("Ledgers").Rows.Count = 1 Then
                ActualTimeMax = 7
            Else
                ActualTimeMax = DateDiff(DateInterval.Hour, ds.Tables("Ledgers").Rows(ds.Tables("Ledgers").Rows.Count - 1)("LedgerDate"), ds.Tables("Ledgers").Rows(0)("LedgerDate")) / 24
                ActualTimeMax = ActualTimeMax / ds.Tables("Ledgers").Rows.Count
            End If
        End If

        Dim PAStatus As PPPreAuthStatus = CheckPAStatus(PAKey, AvgLedgerSpend * SpendFactor, ActualTimeMax * TimeFactor)

        ' The key was looked up as Approved, so the result here is either Approved or Expired, and
        ' only Expired triggers renewal.
        If PAStatus = PPPreAuthStatus.Expired Then 'and there is no current new one approved 

            Dim BankAccountID As Guid = GetPayPalBankAccount(PatientID)

            If BankAccountID = Guid.Empty Then
                Return "Cannot get PayPal VelbeDex account - either there is none or the patient's existing one is no longer valid for renewal and the practice has more than one account to choose between"
            End If

            'create a new one
            Dim PreApprovalDetails As NameValueCollection = CreatePreApproval(PatientID, BankAccountID)

            If PreApprovalDetails("Error") = "" Then
                'success. maybe send an email?
                If SendEmail Then
                    ' NameValueCollection lookups ignore case, so this finds the "PreApprovalKey"
                    ' entry.
                    PPSendApprovalMail(PreApprovalDetails("preapprovalkey"))
                End If
                Return ""
            Else
                Return PreApprovalDetails("Error")
            End If
        Else
            Return "Pre-Approval does not need renewal"
        End If

    End Function

    ''' <summary>
    ''' Finds the PayPal bank account to use for a new pre-approval for a patient.
    ''' </summary>
    ''' <param name="PatientID">The patient identifier.</param>
    ''' <returns>The BankAccountID, or Guid.Empty if none can be determined</returns>
    Public Function GetPayPalBankAccount(ByVal PatientID As Guid) As Guid
        Dim ds As New DataSet
        Dim BADA As New SqlClient.SqlDataAdapter("SELECT BankAccountID FROM BankAccounts WHERE ZTInactive = 0 AND AccountType = 'PayPal'", conSLDB)
        BADA.Fill(ds, "BankAccounts")

        ' With a single PayPal account it is used for every patient. With several, the patient's
        ' last pre-approval decides.
        Select Case ds.Tables("BankAccounts").Rows.Count
            Case 0
                Return Guid.Empty
            Case 1
                Return CType(ds.Tables("BankAccounts").Rows(0)("BankAccountID"), Guid)
        End Select

        'more than one account - use the one from the patient's latest pre-approval if it is still available
        Dim PADA As New SqlClient.SqlDataAdapter("SELECT TOP(1) BankAccountID FROM PPPreApprovals WHERE PatientID = @PatientID ORDER BY EndDate DESC", conSLDB)
        PADA.SelectCommand.Parameters.Add("@PatientID", SqlDbType.UniqueIdentifier).Value = PatientID
        PADA.Fill(ds, "PAs")

        If ds.Tables("PAs").Rows.Count = 1 Then
            ' The account from the patient's latest-ending pre-approval is used only if it is
            ' still in the filtered list; otherwise Guid.Empty is returned.
            Dim dvBA As New DataView(ds.Tables("BankAccounts"), "BankAccountID = '" & ds.Tables("PAs").Rows(0)("BankAccountID").ToString & "'", "", DataViewRowState.CurrentRows)
            If dvBA.Count = 1 Then
                Return CType(ds.Tables("PAs").Rows(0)("BankAccountID"), Guid)
            Else
                Return Guid.Empty
            End If
        Else
            Return Guid.Empty
        End If
    End Function

#End Region

#Region "Pre-Approval details"

    ''' <summary>
    ''' Converts a string to a PPPreAuthStatus object. SLDB migt reference different items to items that are stored in Ixmenex to allow for different versions of the software. This function is for version independence.
    ''' </summary>
    ''' <param name="input">Input status for conversion to string</param>
    ''' <returns>PPPreAuthStatus which is an enumeration that is version independent</returns>
    ''' <remarks></remarks>
    Public Function ConvertStringToPPPreAuthStatus(ByVal input As String) As PPPreAuthStatus
        Select Case input
            Case "Approved"
                Return PPPreAuthStatus.Approved
            Case "Canceled"
                Return PPPreAuthStatus.Canceled
            Case "Created"
                Return PPPreAuthStatus.Created
            Case "Emailed"
                Return PPPreAuthStatus.Emailed
            Case "Expired"
                Return PPPreAuthStatus.Expired
            ' Any unrecognised stored status is read as Expired, so it is never treated as usable.
            Case Else
                Return PPPreAuthStatus.Expired
        End Select
    End Function

    ''' <summary>
    ''' Checks if a pre-approval has been activated or if it has been cancelled or expired. Updates all info about the pre-approvel into the database.
    ''' </summary>
    ''' <param name="PreApprovalKey">Pre-Approval key of Pay Approval to check</param>
    ''' <returns>Returns an error message or a null string if succeeds</returns>
    ''' <remarks></remarks>
    Public Function UpdatePADetails(ByVal PreApprovalKey As String) As String
        UpdatePADetails = ""
        Dim Details As NameValueCollection = GetPADetails(PreApprovalKey)

        Select Case Details("responseEnvelope.ack")
            ' Warning is treated as a failure here, and the local row is left as it was.
            Case PPAckCodes.Failure.ToString, PPAckCodes.FailureWithWarning.ToString, PPAckCodes.Warning.ToString
                UpdatePADetails = "Unable to connect with Paypal." & vbCrLf & "Message: " & Details("message")
            Case PPAckCodes.Success.ToString, PPAckCodes.SuccessWithWarning.ToString

                'get existing key from the database
                Dim existingStatusSQL As New SqlClient.SqlCommand("Select Status from PPpreApprovals where PreApprovalKey = @PreApprovalKey", conSLDB)
                existingStatusSQL.Parameters.Add("@PreApprovalKey", SqlDbType.VarChar).Value = PreApprovalKey
                Dim existingStatus As String = ""
                Try
                    conSLDB.Open()
                    existingStatus = existingStatusSQL.ExecuteScalar.ToString
                Catch ex As Exception
                    Return "Can't connect to Ixmenex database: " & ex.Message
                Finally
                    If conSLDB.State = ConnectionState.Open Then
                        conSLDB.Close()
                    End If
                End Try

                ' Precedence: a cancelled or deactivated state wins outright. Otherwise
                ' approved=true sets Approved, and each later expiry test overrides it. If none
                ' applies, the stored status, such as Emailed, is kept.
                If Details("status").ToString = "CANCELED" Or Details("status").ToString = "DEACTIVED" Then
                    existingStatus = PPPreAuthStatus.Canceled.ToString
                Else
                    ' For example, an approved key with 3 of 3 payments used ends as Expired, not
                    ' Approved.
                    If Details("approved").ToString = "true" Then existingStatus = PPPreAuthStatus.Approved.ToString
                    ' PayPal's endingDate is compared with UTC now.
                    If CDate(Details("endingDate")) < Now.ToUniversalTime Then existingStatus = PPPreAuthStatus.Expired.ToString
                    If CSng(Details("curPaymentsAmount")) >= CSng(Details("maxTotalAmountOfAllPayments")) Then existingStatus = PPPreAuthStatus.Expired.ToString
                    If CInt(Details("curPayments")) >= CInt(Details("maxNumberOfPayments")) Then existingStatus = PPPreAuthStatus.Expired.ToString
                End If

                ' This overwrites the local limits, counters and dates with PayPal's figures,
                ' replacing the increments PP_Payment made locally.
                Dim cmd As New SqlClient.SqlCommand("UPDATE PPpreApprovals SET Status=@Status, EndDate = @EndDate, StartDate = @StartDate, maxTotalAmountOfAllPayments = @maxTotalAmountOfAllPayments, Currency = @Currency, maxNumberOfPaymentsPerPeriod = @maxNumberOfPaymentsPerPeriod, StatusDate = @StatusDate, StatusNotes = StatusNotes + '; ' + @StatusNotes, CurrentPayments = @CurrentPayments, CurrentPaymentsAmount = @CurrentPaymentsAmount WHERE PreApprovalKey = @PreApprovalKey", conSLDB)
                cmd.Parameters.Add("@PreApprovalKey", SqlDbType.VarChar).Value = PreApprovalKey
                cmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = CDate(Details("startingDate"))
                cmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = CDate(Details("endingDate"))
                cmd.Parameters.Add("@maxTotalAmountOfAllPayments", SqlDbType.Money).Value = CType(Details("maxTotalAmountOfAllPayments"), Single)
                cmd.Parameters.Add("@Currency", SqlDbType.VarChar).Value = Details("currencyCode").ToString()
                cmd.Parameters.Add("@maxNumberOfPaymentsPerPeriod", SqlDbType.Int).Value = CType(Details("maxNumberOfPayments"), Integer)
                cmd.Parameters.Add("@CurrentPayments", SqlDbType.Int).Value = CType(Details("curPayments"), Integer)
                cmd.Parameters.Add("@CurrentPaymentsAmount", SqlDbType.Money).Value = CType(Details("curPaymentsAmount"), Single)
                cmd.Parameters.Add("@StatusDate", SqlDbType.DateTime).Value = Now

                cmd.Parameters.Add("@Status", SqlDbType.VarChar).Value = existingStatus
                cmd.Parameters.Add("@StatusNotes", SqlDbType.VarChar).Value = ClearNull(Details("message"))

                Try
                    conSLDB.Open()

                    Select Case cmd.ExecuteNonQuery
                        Case 1
                        Case Else
                            UpdatePADetails = "Could not write to database"
                    End Select
                    conSLDB.Close()
                Catch ex As Exception
                    UpdatePADetails = "Cannot connect to database: " & ex.Message
                Finally
                    If conSLDB.State = ConnectionState.Open Then
                        conSLDB.Close()
                    End If
                End Try

        End Select

    End Function

    ''' <summary>
    ''' Gets the details of a pre-approval from PayPal. This can be used to reconcile the local database entry.
    ''' </summary>
    ''' <param name="PreApprovalKey">Pre-Approval key of Pay Approval to check</param>
    ''' <returns>A NameValueCollection containing the PayPal API Preapproval Details output</returns>
    ''' <remarks></remarks>
    Public Function GetPADetails(ByVal PreApprovalKey As String) As NameValueCollection

        CreateHeader("PreapprovalDetails")
        Dim ReqData As String = "preapprovalKey=" & PreApprovalKey
        ReqData &= "&requestEnvelope.errorLanguage=en_US"

        Return PayPalHttpRequest(ReqData)
    End Function

    ''' <summary>
    ''' Cancels a pre-approval key.
    ''' </summary>
    ''' <param name="PreApprovalKey">Pre-Approval Key to cancel</param>
    ''' <returns>An error message or an empty string if the pre-approval was cancelled successfully</returns>
    ''' <remarks></remarks>
    Public Function CancelPreapproval(ByVal PreApprovalKey As String) As String
        CancelPreapproval = ""
        Dim Details As NameValueCollection = GetCancelPADetails(PreApprovalKey)

        Select Case Details("responseEnvelope.ack")
            Case PPAckCodes.Failure.ToString, PPAckCodes.FailureWithWarning.ToString, PPAckCodes.Warning.ToString
                CancelPreapproval = "Unable to connect with Paypal." & vbCrLf & "Message: " & Details("error(0).message")
            Case PPAckCodes.Success.ToString, PPAckCodes.SuccessWithWarning.ToString
                'note that we assume success for a cancel unless there is an error - while choose tthe service at a later stage, if there is a cancel and it is not successful then it will be treated as no longer active - the approved flag is next tested as part of the active process.
                Dim newStatus As String = PPPreAuthStatus.Canceled.ToString

                ' The local row is marked Canceled only after PayPal acknowledges the cancel; on
                ' failure it keeps its current status.
                Dim cmd As New SqlClient.SqlCommand("UPDATE PPpreApprovals SET Status=@Status, StatusDate = @StatusDate WHERE PreApprovalKey = @PreApprovalKey", conSLDB)
                cmd.Parameters.Add("@PreApprovalKey", SqlDbType.VarChar).Value = PreApprovalKey
                cmd.Parameters.Add("@StatusDate", SqlDbType.DateTime).Value = Now
                cmd.Parameters.Add("@Status", SqlDbType.VarChar).Value = newStatus


                Try
                    conSLDB.Open()

                    Select Case cmd.ExecuteNonQuery
                        Case 1
                        Case Else
                            CancelPreapproval = "Could not write to database"
                    End Select
                Catch ex As Exception
                    CancelPreapproval = "Cannot connect to database: " & ex.Message
                Finally
                    If conSLDB.State = ConnectionState.Open Then
                        conSLDB.Close()
                    End If
                End Try

        End Select

    End Function

    ''' <summary>
    ''' Cancels a pre-approval key on PayPal.
    ''' </summary>
    ''' <param name="PreApprovalKey">Pre-Approval Key to cancel</param>
    ''' <returns>A NameValueCollection of the response from PayPal</returns>
    ''' <remarks>Note that if a cancellation fails on PayPal, then we asume that the pre-approval is no longer availblae and should Cancel it. This is handled by the GetPADetails functions elsewhere and by the UpdatePADetails function in this module. Therefore, report no costly error and continue on with no pre-approval</remarks>
    Private Function GetCancelPADetails(ByVal PreApprovalKey As String) As NameValueCollection

        CreateHeader("CancelPreapproval")
        Dim ReqData As String = "preapprovalKey=" & PreApprovalKey
        ReqData &= "&requestEnvelope.errorLanguage=en_US"

        Return PayPalHttpRequest(ReqData)
    End Function

#End Region

#Region "Currency Control"
    ''' <summary>
    ''' Converts a currency from one to another according to current exchange rates
    ''' </summary>
    ''' <param name="FromCurrency">3 Digits of currency to convert from</param>
    ''' <param name="ToCurrency">3 Digits of currency to convert to</param>
    ''' <param name="Amount">Amount in currency 1 to convert to currency 2</param>
    ''' <param name="LastExchangeRate">Optional: Last used exchange rate - system with not resubmit a new exchange rate if not more than 10% different from pre-exiting one. Updated with the rate used.</param>
    ''' <returns>A single with the amount in the converted currency</returns>
    ''' <remarks> Returns -1 in the event of a problem such as connection failure or invalid currency code used</remarks>
    Public Function ConvertCurrency(ByVal FromCurrency As String, ByVal ToCurrency As String, ByVal Amount As Single, Optional ByRef LastExchangeRate As Decimal = 0) As Single
        'this is the % that the exchagne rate can change before a new one is used.
        Dim CurrencyFluctuationAllowed As Single = 0.1

        ' The rate is requested for 100 units rather than 1, so an amount rounded to cents still
        ' gives the rate to four places.
        Dim Response As NameValueCollection = PPConvertCurrency(FromCurrency, ToCurrency, 100)

        Dim newRate As Decimal = 0
        Dim rateUsed As Decimal = 0

        Select Case Response("responseEnvelope.ack")
            Case PPAckCodes.Success.ToString, PPAckCodes.SuccessWithWarning.ToString
                ' The per-unit rate is the converted amount divided by 100. For example, 100 AUD
                ' returning 65.00 USD gives 0.65.
                newRate = CDec(Response("estimatedAmountTable.currencyConversionList(0).currencyList.currency(0).amount")) / 100

                If LastExchangeRate = 0 Then
                    'New rate given
                    rateUsed = newRate
                    LastExchangeRate = newRate
                Else
                    ' A stored rate is kept unless the new one differs by more than 10% of it.
                    ' With 0.60 stored, 0.65 (8.3% off) keeps 0.60, while 0.70 (16.7% off)
                    ' replaces it and updates LastExchangeRate.
                    If Math.Abs((newRate - LastExchangeRate) / LastExchangeRate) > CurrencyFluctuationAllowed Then
                        rateUsed = newRate
                        LastExchangeRate = newRate

                    Else
                        'don't need to change the rate
                        rateUsed = LastExchangeRate
                    End If
                End If
                Return Amount * CSng(rateUsed)
            Case Else
                ' On any failed lookup the result is -1 and LastExchangeRate is left untouched.
                Return -1
        End Select

    End Function


    ''' <summary>
    ''' Converts a currency according to the latest rates
    ''' </summary>
    ''' <param name="FromCurrency">3 Digits of currency to convert from</param>
    ''' <param name="ToCurrency">3 Digits of currency to convert to</param>
    ''' <param name="Amount">Amount in currency 1 to convert to currency 2</param>
    ''' <returns>NVC object with the API ConvertCurrency attributes</returns>
    ''' <remarks>Note that making a request in $1 will regturn the exchange rate between the two currencies</remarks>
    Private Function PPConvertCurrency(ByVal FromCurrency As String, ByVal ToCurrency As String, ByVal Amount As Single) As NameValueCollection
        Dim response As NameValueCollection

        CreateHeader("ConvertCurrency")
        Dim ReqData As String = "requestEnvelope.errorLanguage=en_US"
        ReqData &= "&baseAmountList.currency(0).code=" & FromCurrency
        ReqData &= "&baseAmountList.currency(0).amount=" & Amount.ToString
        ReqData &= "&convertToCurrencyList(0).currencyCode=" & ToCurrency
        response = PayPalHttpRequest(ReqData)
        Return response

    End Function

#End Region

#Region "Pre-Approval Email, SMS and other communications"


    ''' <summary>
    ''' Generates and sends an email for a pre-approval from the details and settings in the database. Used in the VelbeDex Report and maybe an Appt ASl Screen.
    ''' </summary>
    ''' <param name="PreApprovalKey">The pre-approval key to send</param>
    ''' <param name="SendAsSMS">Optional: send as SMS rather than email.</param>
    ''' <param name="UseIPad">Optional: send to the iPad email rather than the patient email.</param>
    ''' <returns>Returns string with error or a null string if no error</returns>
    ''' <remarks></remarks>
    Public Function PPSendApprovalMail(ByVal PreApprovalKey As String, Optional ByVal SendAsSMS As Boolean = False, Optional ByVal UseIPad As Boolean = False) As String
        'Note, the bank account settings for email in the Ixmenex DB are only required here in this place in the system - don't need to be sent on Ixmenex
        Dim ds As New DataSet
        Dim SSDA As New SqlClient.SqlDataAdapter("Select PracticeName, PracticeEmail, SMTPServer, SMTPPort, SMTPAuthenticate, SMTPUsername, SMTPPassword, SMTPEnableSSL, SMSProvider, SMSCountryCode, iPadEmail FROM SystemSettings", conSLDB)
        SSDA.Fill(ds, "SS")
        Dim drSS As DataRow = ds.Tables("SS").Rows(0)

        Dim PADA As New SqlClient.SqlDataAdapter("Select PreApprovalKey, PatientID, BankAccountID, Status from PPpreApprovals where PreApprovalKey = @PreApprovalKey", conSLDB)
        PADA.SelectCommand.Parameters.Add("@PreApprovalKey", SqlDbType.VarChar).Value = PreApprovalKey
        PADA.Fill(ds, "PA")
        If ds.Tables("PA").Rows.Count = 0 Then
            Return String.Format("No match for pre-approval key: {0}", PreApprovalKey)
        End If
        Dim drPA As DataRow = ds.Tables("PA").Rows(0)
        ' The builder must exist before the Update at the end, which saves the Emailed status.
        Dim updateCPA As New SqlClient.SqlCommandBuilder(PADA)

        Dim BADA As New SqlClient.SqlDataAdapter("Select PPEmailBody, PPEmailSubject from BankAccounts where BankAccountID = @BankAccountID", conSLDB)
        BADA.SelectCommand.Parameters.Add("@BankAccountID", SqlDbType.UniqueIdentifier).Value = drPA("BankAccountID")
        BADA.Fill(ds, "BA")
        If ds.Tables("BA").Rows.Count = 0 Then
            Return String.Format("Bank account for that pre-approval no longer exists. Pre-approval key: {0}", PreApprovalKey)
        End If

        Dim drBA As DataRow = ds.Tables("BA").Rows(0)

        Dim PatDA As New SqlClient.SqlDataAdapter("Select KnownAs, LastName, Email, MobilePhone FROM Patients WHERE PatientID = @PatientID", conSLDB)
        PatDA.SelectCommand.Parameters.Add("@PatientID", SqlDbType.UniqueIdentifier).Value = drPA("PatientID")
        PatDA.Fill(ds, "Patients")
        If ds.Tables("Patients").Rows.Count = 0 Then
            Return String.Format("The Patient for that pre-approval no longer exists. Pre-approval key: {0}", PreApprovalKey)
        End If
        Dim drPat As DataRow = ds.Tables("Patients").Rows(0)

        Dim ToAddress As String
        If UseIPad Then
            ' The iPad option sends to the practice-wide iPadEmail from SystemSettings instead of
            ' the patient's address.
            ToAddress = drSS("iPadEmail").ToString.Trim
        Else
            ToAddress = drPat("Email").ToString.Trim
        End If

        Dim fromAddress As String = drSS("PracticeEmail").ToString.Trim

        'dig out any problems first...
        If ds.Tables("BA").Rows.Count = 0 Then
            Return "Ixmenex Bank Account does not exist"
        ElseIf IsDBNull(ds.Tables("BA").Rows(0)("PPEmailBody")) Then
            Return "Dormenex Bank Account does not have a message body"
        ElseIf IsDBNull(ds.Tables("BA").Rows(0)("PPEmailSubject")) Then
            Return "Dormenex Bank Account does not have a message subject"
        ElseIf ValidEmailFormat(fromAddress) = False Then
            Return "Invalid Practice email address"
        ElseIf SendAsSMS = False And ValidEmailFormat(ToAddress) = False Then
            Return "Invalid Patient or iPad email address"
        ElseIf SendAsSMS = True And (IsDBNull(drPat("MobilePhone")) OrElse CType(drPat("MobilePhone"), String).Trim = "") Then
            Return "Patient MobilePhone not set"
        Else
            'compose the message
            Dim ComposedBody As String
            Dim subject As String

            If SendAsSMS Then
                ' An SMS carries only the approval link, as its message.
                subject = PPCommand_ap_preapproval & PreApprovalKey
                ComposedBody = ""
            Else
                'take out the generic components
                ComposedBody = drBA("PPEmailBody")
                subject = drBA("PPEmailSubject")

                'put in the custom components
                ComposedBody = ComposedBody.Replace("<PAKey>", PPCommand_ap_preapproval & PreApprovalKey)
                ComposedBody = ComposedBody.Replace("<KnownAs>", ClearNull(drPat("KnownAs")))
                ComposedBody = ComposedBody.Replace("<LastName>", ClearNull(drPat("LastName")))
                ComposedBody = ComposedBody.Replace("<PracticeName>", ClearNull(drSS("PracticeName")))

                subject = subject.Replace("<KnownAs>", ClearNull(drPat("KnownAs")))
                subject = subject.Replace("<LastName>", ClearNull(drPat("LastName")))
                subject = subject.Replace("<PracticeName>", ClearNull(drSS("PracticeName")))

            End If

            Try
                If SendAsSMS Then

                    Dim Sms As New EmailSms.Sms
                    With Sms

                        .Message = subject
                        .PatientId = CType(drPA("PatientID"), Guid)

                        .GeneratedBy = "Paypal Send Pre-Approval"

                        .EmailType = DAL.Models.SmtpServer.GetDefaultSmsSmtp

                        Dim item = .SendToPatient("PPSendApprovalMail", Nothing)
                        item.ThrowErrorIfPresent()
                    End With
                Else
                    Dim Email As New EmailSms.Email
                    With Email
                        .Subject = subject
                        .Body = ComposedBody
                        .PatientId = CType(drPA("PatientID"), Guid)
                        .From = EmailSms.Email.FromOptions.Practice
                        .GeneratedBy = "Paypal Send Pre-Approval"
                        Dim item As DAL.Models.EmailSmsItem
                        If UseIPad Then
                            Dim ipad As New EmailSms.EmailAddress(CType(drSS("iPadEmail"), String), "iPad")
                            item = .Send(ipad, DAL.Models.SmtpServer.EmailTypes.Normal, "PPSendApprovalMail", Nothing)
                        Else
                            item = .Send(DAL.Models.SmtpServer.EmailTypes.Normal, "PPSendApprovalMail", Nothing)
                        End If

                        item.ThrowErrorIfPresent()
                    End With
                End If


            Catch ex As Exception
                Return ex.Message
            End Try
            ' The status moves to Emailed only after the email or SMS was sent without error. A
            ' failed send leaves the status unchanged.
            drPA("Status") = PPPreAuthStatus.Emailed.ToString

            Try
                PADA.Update(ds, "PA")
            Catch ex As Exception
                Return "Email sent but unable to update record status: " & ex.Message
            End Try
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Returns an otherwise empty string for any object that is DBNull or nothing and converts any other object into a trimmed string
    ''' </summary>
    ''' <param name="o">Object to convert / return</param>
    ''' <returns>Either empty or a string</returns>
    ''' <remarks></remarks>
    Public Function ClearNull(o As Object) As String
        ' DBNull and Nothing both become "", and anything else is trimmed.
        If IsDBNull(o) OrElse IsNothing(o) Then
            Return ""
        Else
            Return o.ToString.Trim
        End If
    End Function

#End Region


    Public Shared Function GetDefaultEmailSubject() As String
        Return "IMPORTANT - Authorize VelbeDex Payment at <PracticeName>"
    End Function

    Public Shared Function GetDefaultEmailBody() As String
        Return "Dear <KnownAs>," & vbCrLf & vbCrLf _
            & "You have chosen to use VelbeDex Pay at <PracticeName>." & vbCrLf & vbCrLf _
            & "This amazing technology makes it very easy for you to pay automatically in the office using your PayPal Account." & vbCrLf & vbCrLf _
            & "Click on the following link to authorize:" & vbCrLf _
            & "<PAKey>" & vbCrLf & vbCrLf _
            & "This authority is limited and you will recieve this email again from time to time to give you the option to continue to use this service." & vbCrLf & vbCrLf _
            & "Yours in Health," & vbCrLf _
            & "<PracticeName>"

    End Function

    ''' <summary>
    ''' Finds the adjustment fee.
    ''' </summary>
    ''' <returns></returns>
    Public Function AdjustmentFee() As Single
        Dim SelectAdjustment As New SqlClient.SqlCommand("SELECT SalePrice FROM Products WHERE IsPrimaryAdjustment = 1", conSLDB)
        conSLDB.Open()
        Dim AdjPrice As Object = SelectAdjustment.ExecuteScalar
        conSLDB.Close()

        ' No matching product, or a null price, counts as a fee of 0.
        If IsDBNull(AdjPrice) OrElse IsNothing(AdjPrice) Then
            Return 0
        Else
            Return AdjPrice
        End If
    End Function

#Region "Reports"

    Public Shared Function Reports_PendingPPAgree() As DataTable
        ' The INNER JOIN on Parents leaves out patients without a parent record.
        Return DatabaseUtils.GetDataTable("SELECT Patients.KnownAs + ' ' + Patients.LastName AS Name, Patients.MobilePhone, Parents.HomePhone, PPpreApprovals.DateCreated, PPpreApprovals.Status FROM Patients INNER JOIN Parents ON Patients.ParentID = Parents.ParentID INNER JOIN PPpreApprovals ON Patients.PatientID = PPpreApprovals.PatientID WHERE (PPpreApprovals.Status = 'Emailed') OR (PPpreApprovals.Status = 'Created')", False, False, Nothing)

    End Function

    Public Shared Function Reports_ActivePPAgree() As DataTable
        ' Program falls back to the patient's off-program payment class when no care program is
        ' current.
        Return DatabaseUtils.GetDataTable("SELECT Patients.KnownAs + ' ' + Patients.LastName AS Name, PPpreApprovals.DateCreated, PPpreApprovals.StartDate, PPpreApprovals.EndDate," & vbCrLf _
            & "CASE WHEN (SELECT PaymentClass.Name FROM PatientsCarePrograms INNER JOIN PaymentClass ON PatientsCarePrograms.PaymentClassID = PaymentClass.PaymentClassID WHERE (PatientsCarePrograms.PatientID = Patients.PatientID) AND (PatientsCarePrograms.StartDate < GETDATE()) AND (PatientsCarePrograms.EndDate > GETDATE())) IS NULL THEN (SELECT PaymentClass.Name FROM Patients as Patients_2 INNER JOIN PaymentClass ON Patients_2.OffProgramPaymentClassID = PaymentClass.PaymentClassID and Patients_2.PatientID = Patients.PatientID) ELSE (SELECT PaymentClass.Name FROM PatientsCarePrograms INNER JOIN PaymentClass ON PatientsCarePrograms.PaymentClassID = PaymentClass.PaymentClassID WHERE (PatientsCarePrograms.PatientID = Patients.PatientID) AND (PatientsCarePrograms.StartDate < GETDATE()) AND (PatientsCarePrograms.EndDate > GETDATE())) END AS Program, (SELECT COUNT(*) AS CNT FROM ScheduledPayVelbeDex WHERE (Patients.PatientID = PatientID) AND (NeedsToPayID IS NULL OR NeedsToPayID = '00000000-0000-0000-0000-000000000000')) AS PaymentSet," & vbCrLf _
            & "PPpreApprovals.Status" & vbCrLf _
            & "FROM Patients" & vbCrLf _
            & "INNER JOIN Parents ON Patients.ParentID = Parents.ParentID" & vbCrLf _
            & "INNER JOIN PPpreApprovals ON Patients.PatientID = PPpreApprovals.PatientID" & vbCrLf _
            & "WHERE (PPpreApprovals.Status = 'Approved')", False, False, Nothing)

    End Function
#End Region


#Region "Enumerations"

    ''' <summary>
    ''' PP_PayResponse.Status also carries the literal "ERROR", which is not in this enum.
    ''' </summary>
    Public Enum PP_PaymentDetailsStatus
        COMPLETED
        DECLINED
        FAILED
        NOTPRESENT
    End Enum

    ''' <summary>
    ''' Matched against PayPal's status string through ToString.
    ''' </summary>
    Public Enum PaymentDetailsStatus
        CREATED
        COMPLETED
        INCOMPLETE
        _ERROR
        REVERSALERROR
        PROCESSING
        PENDING
    End Enum

#End Region

End Class
