Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Windows.Forms
Imports DAL.Models
Imports PayPal
Imports Xunit

''' <summary>
''' PayPal's clsPayPal against the Adaptive Payments handler of the local web stand-in (setting
''' PPEndpoint). The patient approving a pre-approval on PayPal's page is done here through the
''' stand-in's approval page. Each test has its own PayPal bank account and patient.
''' </summary>
<Collection("WinForms")>
Public Class PayPalTests
    ''' <summary>
    ''' xUnit makes a new instance for each fact, so each test gets its own bank account id.
    ''' </summary>
    Private ReadOnly _baId As Guid = Guid.NewGuid()
    Private ReadOnly _patient As Patient

    Public Sub New()
        TestConfig.Use()
        ' 500 USD of payments a pre-approval, for 30 days: 525 AUD once converted and cut to 70%.
        Sql("INSERT INTO BankAccounts (BankAccountID, Name, AccountType, ZTInactive, PPReceiverEmail, PPCurrency, ExchangeRate, " &
            "PPmaxTotalAmountOfAllPayments, PPmaxNumberOfPaymentsPerPeriod, PPpreApprovalDuration) " &
            "VALUES (@id, 'PayPal', 'PayPal', 0, 'clinic@example.com', 'AUD', 0, 500, 10, 30)", "@id", _baId)
        ' A new patient for each test keeps pre-approvals and payments from mixing across tests.
        _patient = New Patient With {.FirstName = "Paula", .KnownAs = "Paula", .LastName = "Pal", .Email = "paula@example.com"}
        _patient.Save()
    End Sub

    Private Shared Function Sql(text As String, ParamArray args() As Object) As Object
        Using conn As New SqlConnection(DAL.DatabaseUtils.GetConnectionString(False)), cmd As New SqlCommand(text, conn)
            For i = 0 To args.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(args(i)), args(i + 1))
            Next
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Reads one column of the pre-approval row with this key.
    ''' </summary>
    Private Function PreApprovalRow(key As String, column As String) As Object
        Return Sql($"SELECT {column} FROM PPpreApprovals WHERE PreApprovalKey = @k", "@k", key)
    End Function

    ''' <summary>The patient opens the approval link and approves with this PayPal account.</summary>
    Private Shared Sub ApproveAtPayPal(key As String, sender As String)
        ' Derives the approval page from PPEndpoint by replacing "AdaptivePayments/" with
        ' "webscr". EnsureSuccessStatusCode throws on a non-2xx reply, so a failed approval stops
        ' the test at this point.
        Dim page = ConfigurationManager.AppSettings("PPEndpoint").Replace("AdaptivePayments/", "webscr")
        Using http As New HttpClient
            http.GetAsync($"{page}?cmd=_ap-preapproval&preapprovalkey={key}&sender={sender}").Result.EnsureSuccessStatusCode()
        End Using
    End Sub

    ''' <summary>
    ''' Creates a pre-approval, approves it as the given sender, then refreshes it, so the key
    ''' returned is already approved.
    ''' </summary>
    Private Function ApprovedPreApproval(sender As String) As String
        Dim pp As New clsPayPal()
        Dim created = pp.CreatePreApproval(_patient.PatientID, _baId)
        ' An empty Error entry means creation succeeded.
        Assert.Equal("", created("Error"))
        Dim key = created("PreApprovalKey")
        ApproveAtPayPal(key, sender)
        pp.CheckForNewlyApprovedPa(_patient.PatientID)
        Return key
    End Function

    <Fact>
    Public Sub PreApproval_CreatedThenRefreshedOnceApproved()
        Dim pp As New clsPayPal()
        Dim created = pp.CreatePreApproval(_patient.PatientID, _baId)
        Assert.Equal("", created("Error"))
        Dim key = created("PreApprovalKey")
        Assert.Equal("Created", PreApprovalRow(key, "Status"))
        Assert.Equal(key, pp.PendingPreApprovalKeyFromPatientID(_patient.PatientID))
        ' Asking again while one is pending returns the same key, not a new pre-approval.
        Assert.Equal(key, pp.CreatePreApproval(_patient.PatientID, _baId)("PreApprovalKey"))

        ' Refreshing before the patient approves must not mark it approved; "" means the patient
        ' has no approved key.
        pp.CheckForNewlyApprovedPa(_patient.PatientID)
        Assert.Equal("", pp.PreApprovalKeyFromPatientID(_patient.PatientID))

        ApproveAtPayPal(key, "paula@example.com")
        pp.CheckForNewlyApprovedPa(_patient.PatientID)
        Assert.Equal(key, pp.PreApprovalKeyFromPatientID(_patient.PatientID))
        ' The stored maximum is the converted and reduced AUD figure, not the 500 USD from the
        ' account row.
        Assert.Equal(525D, CDec(PreApprovalRow(key, "maxTotalAmountOfAllPayments")))
        ' CheckPAStatus reports Approved for 500 and Expired for 600.
        Assert.Equal(PPPreAuthStatus.Approved, pp.CheckPAStatus(key, 500))
        Assert.Equal(PPPreAuthStatus.Expired, pp.CheckPAStatus(key, 600))

        ' An empty reply means the cancel succeeded, and the row then reads "Canceled".
        Assert.Equal("", pp.CancelPreapproval(key))
        Assert.Equal("Canceled", PreApprovalRow(key, "Status"))
    End Sub

    <Fact>
    Public Sub Payment_UnderAnApprovedPreApproval_KeepsTheVendorFeeOwed()
        Dim key = ApprovedPreApproval("paula@example.com")
        ' This instance is built with IxmenexSKU.Full; the fee checks below run against it.
        Dim pp As New clsPayPal(DAL.IxmenexSKU.Full)
        Dim tracking = Guid.NewGuid().ToString("N")

        Dim paid = pp.PP_Payment(_patient.PatientID, _baId, 25.5F, tracking)
        Assert.Equal("COMPLETED", paid.Status)
        Assert.StartsWith("AP-", paid.PayKey)
        Assert.Equal(1, CInt(PreApprovalRow(key, "CurrentPayments")))
        Assert.Equal(25.5D, CDec(PreApprovalRow(key, "CurrentPaymentsAmount")))
        ' The fee is kept encrypted until it reaches the threshold (1), then paid with the next payment.
        Dim owed = Function() pp.TripleDESDecode(CStr(Sql("SELECT PPFeesOwed FROM BankAccounts WHERE BankAccountID = @id", "@id", _baId)))
        ' After the 25.5 payment the debt is 0.2, under the threshold of 1, so it is kept.
        Assert.Equal(0.2F, CSng(owed()))
        ' The debt is written in the same TripleDES-encoded form the class reads back.
        Sql("UPDATE BankAccounts SET PPFeesOwed = @f WHERE BankAccountID = @id", "@f", pp.TripleDESEncode(0.9F.ToString()), "@id", _baId)

        Assert.Equal("COMPLETED", pp.PP_Payment(_patient.PatientID, _baId, 10, Guid.NewGuid().ToString("N")).Status)
        ' 0.9 owed plus this payment's 0.2 gives 1.1, which passes the threshold, so the debt is
        ' paid and returns to 0.
        Assert.Equal(0F, CSng(owed()))
        ' CurrentPayments counts each completed payment under the pre-approval.
        Assert.Equal(2, CInt(PreApprovalRow(key, "CurrentPayments")))

        ' With no exchange rate for the account's currency, no fee goes and the whole debt is kept.
        Sql("UPDATE BankAccounts SET PPFeesOwed = @f, PPCurrency = 'XXX' WHERE BankAccountID = @id", "@f", pp.TripleDESEncode(0.9F.ToString()), "@id", _baId)
        Assert.Equal("COMPLETED", pp.PP_Payment(_patient.PatientID, _baId, 10, Guid.NewGuid().ToString("N")).Status)
        ' With currency XXX there is no rate, so 0.9 + 0.2 = 1.1 stays owed even though it is past
        ' the threshold.
        Assert.Equal(1.1F, CSng(owed()))
    End Sub

    <Fact>
    Public Sub PreApproval_RenewedOnAnActiveAccountWhenItEndsWithinTwiceTheBillingInterval()
        Dim key = ApprovedPreApproval("paula@example.com")
        Dim pp As New clsPayPal()
        ' Bills 40 days apart: 20 days a bill, so 40 days must be left, and 30 are.
        For Each day In {Date.Today.AddDays(-40), Date.Today}
            Sql("INSERT INTO Ledgers (LedgerID, PatientID, LedgerDate, Billed) VALUES (NEWID(), @p, @d, 10)", "@p", _patient.PatientID, "@d", day)
        Next

        ' The pre-approval lasts 30 days, fewer than the 40 needed, so a renewal is created; an
        ' empty reply means no error.
        Assert.Equal("", pp.CreateNewPAifNeeded(_patient.PatientID, False))
        Dim renewal = pp.PendingPreApprovalKeyFromPatientID(_patient.PatientID)
        Assert.NotEqual(key, renewal)
        ' The renewal belongs to the same bank account as the original.
        Assert.Equal(_baId, CType(PreApprovalRow(renewal, "BankAccountID"), Guid))
    End Sub

    <Fact>
    Public Sub Payment_DeclinedByTheSendersAccountOrWithoutAnApproval()
        Dim pp As New clsPayPal()
        ' Before any approval, the payment is refused with ERROR and the note below.
        Dim refused = pp.PP_Payment(_patient.PatientID, _baId, 10, Guid.NewGuid().ToString("N"))
        Assert.Equal("ERROR", refused.Status)
        Assert.Equal("Patient has no Approved Pre-Approval", refused.StatusNotes)

        Dim key = ApprovedPreApproval("payer7@example.com")
        Dim declined = pp.PP_Payment(_patient.PatientID, _baId, 10, Guid.NewGuid().ToString("N"))
        Assert.Equal("DECLINED", declined.Status)
        Assert.Equal(0, CInt(PreApprovalRow(key, "CurrentPayments")))
    End Sub

    <Fact>
    Public Sub PaymentDetails_RecheckByTrackingId()
        ApprovedPreApproval("paula@example.com")
        Dim pp As New clsPayPal()
        Dim tracking = Guid.NewGuid().ToString("N")
        Dim paid = pp.PP_Payment(_patient.PatientID, _baId, 12, tracking)

        ' Looks the payment up again by tracking id; an unknown id gives "NOTPRESENT".
        Dim recheck = pp.PP_PaymentDetails(tracking)
        Assert.Equal("COMPLETED", recheck.Status)
        Assert.Equal(paid.PayKey, recheck.PayKey)
        Assert.Equal("NOTPRESENT", pp.PP_PaymentDetails(Guid.NewGuid().ToString("N")).Status)
    End Sub

    <Fact>
    Public Sub ConvertCurrency_KeepsARateWithinTenPercent()
        Dim pp As New clsPayPal()
        ' With no rate given, 10 USD converts to 15 AUD.
        Assert.Equal(15.0F, pp.ConvertCurrency("USD", "AUD", 10))

        Dim rate = 1.45D
        ' The rate is passed ByRef: 1.45 is within 10% of 1.5, so it is used (14.5) and left
        ' unchanged.
        Assert.Equal(14.5F, pp.ConvertCurrency("USD", "AUD", 10, rate), 3)
        Assert.Equal(1.45D, rate)
        rate = 1.2D
        ' 1.2 is 20% off 1.5, so it is replaced by 1.5 and the caller's variable is updated to
        ' match.
        Assert.Equal(15.0F, pp.ConvertCurrency("USD", "AUD", 10, rate), 3)
        Assert.Equal(1.5D, rate)
        ' An unknown currency gives -1.
        Assert.Equal(-1.0F, pp.ConvertCurrency("USD", "XYZ", 10))
    End Sub

    <Fact>
    Public Sub ApprovalLinkIsEmailedToThePatient()
        ' Points mail at the SMTP sink and sets "Harbour Clinic", which appears in the expected
        ' subject.
        MessagingKit.UsePractice()
        Dim email = MessagingKit.UniqueEmail("paula")
        _patient.Email = email
        _patient.Save()
        ' The mail uses the account's subject and body, so the defaults are stored on it first.
        Sql("UPDATE BankAccounts SET PPEmailSubject = @s, PPEmailBody = @b WHERE BankAccountID = @id",
            "@s", clsPayPal.GetDefaultEmailSubject(), "@b", clsPayPal.GetDefaultEmailBody(), "@id", _baId)
        Dim pp As New clsPayPal()
        Dim key = pp.CreatePreApproval(_patient.PatientID, _baId)("PreApprovalKey")

        ' An empty reply means the mail was sent, and the row then reads "Emailed".
        Assert.Equal("", pp.PPSendApprovalMail(key))
        Dim mail = Assert.Single(MessagingKit.MailTo(email))
        Assert.Equal("IMPORTANT - Authorize VelbeDex Payment at Harbour Clinic", mail.Subject)
        ' The body carries the approval command followed by the key.
        Assert.Contains(pp.PPCommand_ap_preapproval & key, mail.TextBody)
        Assert.Contains("Dear Paula,", mail.TextBody)
        Assert.Equal("Emailed", PreApprovalRow(key, "Status"))
    End Sub

    <Fact>
    Public Sub ApprovalDialogReturnsTheChosenWay()
        Using dlg As New dlgNewPreApproval()
            ' The btnEmail click is registered before GetSelection is called, so that the
            ' selection comes back as "Email".
            WhenFormOpens(dlg.Text, Sub(f) FindControl(Of Button)(f, "btnEmail").PerformClick())
            Assert.Equal("Email", dlg.GetSelection())
            Assert.NotNull(FindControl(Of Button)(dlg, "btnNow").Image)
        End Using
    End Sub
End Class
