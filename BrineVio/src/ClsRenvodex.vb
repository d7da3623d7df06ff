' Imports payments from the Renvodex provider into the practice database, one settlement day at a
' time. CheckForPayments reads the stored settings and initialises the provider client. It then
' walks from two days before the last check date up to yesterday, saving each finished day as the
' new last check date. For each payment not already recorded and matched to a patient, one
' transaction writes a ledger line, a payment, the junction row linking them and the
' RenvodexPayments record. The patient's unallocated credit is then allocated. The payment product
' id is looked up once and cached on the instance.
Imports System.Data.SqlClient
Imports DAL
Imports RenvoDex

Public Class ClsRenvodex
    ''' <summary>
    ''' Guid.Empty means the product has not been found yet, so GetPaymentProductId queries again
    ''' until it gets a non-empty id.
    ''' </summary>
    Dim _paymentProductId As Guid = Guid.Empty

    ''' <summary>
    ''' Exits quietly when GetSettings returns Nothing, whether because the settings row is missing,
    ''' a read failed, or the client or account id is zero.
    ''' </summary>
    Public Sub CheckForPayments()
        Dim settings = GetSettings()

        If settings Is Nothing Then Exit Sub

        InitializeRenvodex(settings)

        ' Starting two days back re-reads days already checked, and PaymentIsNew keeps repeats
        ' out. Example: with a stored date D and today D+2, the days D-2, D-1, D and D+1 are
        ' checked, and D+1 is saved last.
        Dim currentCheckDate = settings.LastCheckDate.AddDays(-2)
        Do While currentCheckDate < Date.Today
            CheckForPayments(currentCheckDate)
            ' Saving after each day lets an interrupted run resume near the last completed day.
            ' Today itself is never checked; a later run covers it.
            SaveLastCheckDate(currentCheckDate)
            currentCheckDate = currentCheckDate.AddDays(1)
        Loop
    End Sub

    Private Sub CheckForPayments(currentCheckDate As Date)
        Dim results = GetRenvodexPayments(currentCheckDate)

        For Each psPayment In results
            ' Each payment gets its own connection. The lookups rely on it being closed:
            ' PaymentIsNew opens and closes it itself, and a data adapter's Fill opens a closed
            ' connection and closes it again.
            Using conn As New SqlConnection(DatabaseUtils.GetConnectionString(False))
                ' Payments that are zero, negative or have no patient match get no
                ' RenvodexPayments row. They are read and skipped again on every run that covers
                ' their day.
                If PaymentIsNew(psPayment, conn) AndAlso
                  psPayment.PaymentReceived > 0 Then
                    ' Ledger and payment dates come from DateSettled. An unset settlement date
                    ' (Date.MinValue) is replaced by the day being checked.
                    FixPsPaymentSettlementDate(psPayment, currentCheckDate)

                    ' The match uses only CustomerReference against ReadablePatientID; with no
                    ' match nothing is written.
                    Dim patient = GetPatientForPayment(psPayment, conn)

                    If patient IsNot Nothing Then
                        ' This is Nothing when no care programme is current. The ledger then gets
                        ' an empty programme id, and the bank account comes from the patient row.
                        Dim pcp = GetCurrentPcp(patient, conn)
                        ' This is opened here because BeginTransaction needs an open connection,
                        ' and the lookups above have left it closed.
                        conn.Open()
                        ' The four writes share t1. If any of them throws before Commit, disposing
                        ' the transaction rolls all of them back. The RenvodexPayments row is
                        ' written last, so a payment only counts as done when its ledger, payment
                        ' and link exist.
                        Using t1 = conn.BeginTransaction
                            Dim ledger = CreateLedger(patient, pcp, psPayment, conn, t1)
                            Dim payment = CreatePayment(psPayment, ledger, conn, t1)
                            CreateLedgerPayment(payment, ledger, psPayment, conn, t1)
                            SaveRenvodexPayment(psPayment, patient, conn, t1)
                            t1.Commit()
                        End Using
                        ' This runs after Commit and outside the transaction. An exception here
                        ' leaves the payment committed, leaves the loop, and skips
                        ' SaveLastCheckDate for that day.
                        AllocateUnallocatedCredit(patient, pcp)
                    End If
                End If
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Collects the ids the credit allocation needs; the programme id is Guid.Empty when pcp is
    ''' Nothing.
    ''' </summary>
    Private Sub AllocateUnallocatedCredit(patient As DataRow, pcp As DataRow)
        Dim patientId As Guid = CleanGuid(patient("PatientID"))
        Dim pcpId As Guid = GetCurrentPcpId(pcp)
        Dim parentId As Guid = CleanGuid(patient("ParentID"))
        Dim bankAccountId = GetBankAccountId(pcp, patient)

        AllocateCredit.AllocateUnallocatedCredit(patientId, pcpId, parentId, bankAccountId)
    End Sub

    ''' <summary>
    ''' The current programme's ZTPaymentAccount takes precedence; the patient's own account is used
    ''' only when no programme is current.
    ''' </summary>
    Private Function GetBankAccountId(pcp As DataRow, patient As DataRow) As Guid
        If pcp IsNot Nothing Then
            Return CleanGuid(pcp("ZTPaymentAccount"))
        Else
            Return CleanGuid(patient("ZTPaymentAccount"))
        End If
    End Function

    Private Sub FixPsPaymentSettlementDate(ByRef psPayment As Payment, currentCheckDate As Date)
        If psPayment.DateSettled = Date.MinValue Then
            psPayment.DateSettled = currentCheckDate
        End If
    End Sub

    Private Function GetRenvodexPayments(currentCheckDate As Date) As List(Of Payment)
        ' In debug mode the provider is never called. The same single mock payment comes back for
        ' every day, so after its first day it is already recorded and skipped.
        If modLocalSettings.IsDebugMode Then
            Return GetMockPayments()
        Else
            Return RenvoDex.Renvodex.Proxy.GetPayments(currentCheckDate)
        End If
    End Function

    Private Function GetMockPayments() As List(Of Payment)
        ' The fixed test payment settles today, has transaction id 1234, and matches the patient
        ' whose readable id is "1234".
        Dim payment1 As New Payment With {
                .CustomerReference = "1234",
                .DateSettled = Date.Today,
                .TransactionId = 1234,
                .PaymentReceived = 60,
                .FirstName = "Test",
                .LastName = "Patient",
                .PaymentType = "DD"
            }
        Dim mockPayments As New List(Of Payment)
        mockPayments.Add(payment1)
        Return mockPayments
    End Function

    Private Sub InitializeRenvodex(settings As Settings)
        ' The connection type is always Live. In debug mode the proxy is not called, so these
        ' credentials go unused.
        Dim creds As New Creds With {
            .AccountId = settings.AccountId,
            .ClientId = settings.ClientId,
            .Password = settings.Password,
            .ConnectionType = Creds.CredsType.Live
        }
        ' This must run before GetRenvodexPayments calls the proxy.
        RenvoDex.Renvodex.Initialize(creds, modLocalSettings.conSLDBConnectionString)
    End Sub

    Private Sub SaveLastCheckDate(lastCheckDate As Date)
        Using conn As New SqlConnection(DatabaseUtils.GetConnectionString(False))
            ' There is no WHERE clause, so every SystemSettings row receives the date.
            Dim updateCommand As New SqlCommand("Update SystemSettings set RenvodexLastCheckDate = @d", conn)
            updateCommand.Parameters.AddWithValue("@d", lastCheckDate)
            conn.Open()
            updateCommand.ExecuteNonQuery()
        End Using
    End Sub

    Private Function GetSettings() As Settings
        Dim result As New Settings
        Using conn As New SqlConnection(DatabaseUtils.GetConnectionString(False))
            Dim dt As New DataTable
            Dim da As New SqlDataAdapter("Select RenvodexClientId, RenvodexAccountId, RenvodexPassword, RenvodexLastCheckDate From SystemSettings", conn)
            Try
                da.Fill(dt)
                ' Rows.Item(0) throws on an empty table. The Catch turns that, like any read
                ' error, into Nothing. Only the first row is read.
                Dim settingsRow = dt.Rows.Item(0)

                With result
                    .ClientId = clsMiscClasses.CleanInteger(settingsRow("RenvodexClientId"))
                    .AccountId = clsMiscClasses.CleanInteger(settingsRow("RenvodexAccountId"))
                    .Password = CleanString(settingsRow("RenvodexPassword"))
                    ' A practice that has never checked starts from today, so only the last two days
                    ' are read (an empty date would start the walk in 1753).
                    .LastCheckDate = If(IsDBNull(settingsRow("RenvodexLastCheckDate")), Date.Today, CleanDate(settingsRow("RenvodexLastCheckDate")))
                End With
            Catch ex As Exception
                Return Nothing
            End Try
        End Using

        ' A zero client or account id counts as not configured; the password is not checked.
        If result.ClientId = 0 OrElse result.AccountId = 0 Then
            Return Nothing
        Else
            Return result
        End If
    End Function

    ''' <summary>
    ''' Duplicates are detected by provider transaction id alone. The connection is opened and
    ''' closed here, so the caller must pass it closed.
    ''' </summary>
    Private Function PaymentIsNew(payment As Payment, conn As SqlConnection) As Boolean
        Dim testCommand As New SqlCommand("Select count(*) from RenvodexPayments Where TransactionID = @tid", conn)
        testCommand.Parameters.AddWithValue("@tid", payment.TransactionId)
        conn.Open()
        Dim count = clsMiscClasses.CleanInteger(testCommand.ExecuteScalar)
        conn.Close()
        Return count = 0
    End Function

    Private Function GetPatientForPayment(psPayment As Payment, conn As SqlConnection) As DataRow
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter("Select * From Patients where ReadablePatientID = @rpid", conn)
        da.SelectCommand.Parameters.AddWithValue("@rpid", psPayment.CustomerReference)
        da.Fill(dt)
        If dt.Rows.Count = 0 Then
            Return Nothing
        Else
            ' If several patients share the readable id, the first row returned is used.
            Return dt.Rows.Item(0)
        End If
    End Function

    Private Sub SaveRenvodexPayment(psPayment As Payment, patient As DataRow, conn As SqlConnection, t1 As SqlTransaction)
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter("Select * from RenvodexPayments", conn)
        ' The select command must carry t1, because SqlClient rejects commands on a connection
        ' with a pending transaction unless they are enlisted in it.
        da.SelectCommand.Transaction = t1
        Dim cb As New SqlCommandBuilder(da)
        ' FillSchema loads only the columns, no rows. The command builder derives the INSERT that
        ' Update runs for the single added row.
        da.FillSchema(dt, SchemaType.Source)
        Dim dr = dt.NewRow
        dr("RenvodexPaymentID") = Guid.NewGuid
        dr("CustomerReference") = psPayment.CustomerReference
        dr("PaymentReceived") = psPayment.PaymentReceived
        dr("TransactionID") = psPayment.TransactionId
        dr("FirstName") = psPayment.FirstName
        dr("LastName") = psPayment.LastName
        dr("DateSettled") = psPayment.DateSettled
        dr("PaymentType") = psPayment.PaymentType
        dr("PatientID") = patient("PatientID")
        dt.Rows.Add(dr)
        Retries.SqlRetry(Sub() da.Update(dt))
    End Sub

    Private Function CreateLedger(patient As DataRow, pcp As DataRow, psPayment As Payment,
                                  conn As SqlConnection, t1 As SqlTransaction) As DataRow
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter("Select * from Ledgers", conn)
        da.SelectCommand.Transaction = t1
        Dim cb As New SqlCommandBuilder(da)
        ' This uses the same schema-only insert pattern as SaveRenvodexPayment, enlisted in t1.
        da.FillSchema(dt, SchemaType.Source)
        Dim dr = dt.NewRow
        dr("LedgerId") = Guid.NewGuid
        dr("PatientId") = patient("PatientId")
        dr("ParentId") = patient("ParentId")
        dr("PatientsCareProgramId") = GetCurrentPcpId(pcp)
        ' The patient's preferred doctor fills both the user and doctor columns.
        dr("UserId") = patient("PreferredDoctorId")
        dr("DoctorId") = patient("PreferredDoctorId")
        dr("LedgerDate") = psPayment.DateSettled
        dr("ProductId") = GetPaymentProductId(conn, t1)
        ' Fee, taxes, quantity and total are zero while PaidAmount holds the amount received, so
        ' the row records money in rather than a charge.
        dr("Fee") = 0
        dr("Billed") = 0
        dr("GST") = 0
        dr("StateTax") = 0
        dr("Quantity") = 0
        dr("Total") = 0
        dr("Paid") = True
        dr("PaidAmount") = psPayment.PaymentReceived
        dr("ModifiedByUserId") = Guid.Empty
        dr("Void") = False
        dr("NeedsToPayId") = Guid.Empty
        dt.Rows.Add(dr)
        Retries.SqlRetry(Sub() da.Update(dt))
        ' The row is returned so CreatePayment can copy its ParentId and CreateLedgerPayment can
        ' read its LedgerID.
        Return dr
    End Function

    Private Function GetCurrentPcpId(pcp As DataRow) As Guid
        If pcp Is Nothing Then
            Return Guid.Empty
        Else
            Return CleanGuid(pcp("PatientsCareProgramId"))
        End If
    End Function

    Private Function GetCurrentPcp(patient As DataRow, conn As SqlConnection) As DataRow
        Dim dt As New DataTable
        ' The comparisons are strict, so a programme starting or ending at this exact moment is
        ' excluded. When several are current, whichever row the server returns first is used.
        Dim da As New SqlDataAdapter("Select * from PatientsCarePrograms Where StartDate < GETDATE() and EndDate > GETDATE() and PatientId = @pid", conn)
        da.SelectCommand.Parameters.AddWithValue("@pid", patient("PatientID"))
        da.Fill(dt)
        If dt.Rows.Count = 0 Then
            Return Nothing
        Else
            Return dt.Rows.Item(0)
        End If
    End Function

    ''' <summary>
    ''' The first lookup runs inside t1 on the shared connection, as the pending transaction
    ''' requires. A result equal to Guid.Empty is not treated as cached.
    ''' </summary>
    Private Function GetPaymentProductId(conn As SqlConnection, t1 As SqlTransaction)
        If _paymentProductId <> Guid.Empty Then
            Return _paymentProductId
        Else
            Dim cmdGetPaymentProductId As New SqlCommand("Select ProductId from Products where producttype = 'payment' and ProductName='Payment'", conn, t1)
            _paymentProductId = CleanGuid(cmdGetPaymentProductId.ExecuteScalar)
            Return _paymentProductId
        End If
    End Function

    Private Function CreatePayment(psPayment As Payment, ledger As DataRow, conn As SqlConnection, t1 As SqlTransaction) As DataRow
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter("Select * from Payments", conn)
        da.SelectCommand.Transaction = t1
        Dim cb As New SqlCommandBuilder(da)
        da.FillSchema(dt, SchemaType.Source)

        Dim dr = dt.NewRow
        dr("PaymentId") = Guid.NewGuid
        dr("ParentId") = ledger("ParentId")
        dr("Date") = psPayment.DateSettled
        dr("Amount") = psPayment.PaymentReceived
        dr("PaymentMethodId") = ZTPayments.GetZtPaymentMethodId
        ' The card columns are reused: the name holds the payer's name, the number holds the fixed
        ' text "Renvodex", the expiry is null and the CVN is empty.
        dr("CreditCardName") = $"{psPayment.FirstName} {psPayment.LastName}"
        dr("CreditCardExpiry") = DBNull.Value
        dr("CreditCardNumber") = "Renvodex"
        dr("CreditCardCvn") = ""
        ' This account is read on a separate connection outside t1. It is the Renvodex account,
        ' not the patient's ZTPaymentAccount, which is used only for credit allocation.
        dr("BankAccountId") = GetRenvodexBankAccountId()
        dr("ZTMachineName") = Environment.MachineName
        ' The provider transaction id doubles as the receipt number, which links this row back to
        ' RenvodexPayments.
        dr("ReceiptNumber") = psPayment.TransactionId
        dt.Rows.Add(dr)
        Retries.SqlRetry(Sub() da.Update(dt))
        Return dr
    End Function

    Private Function GetRenvodexBankAccountId() As Guid
        Using conn As New SqlConnection(DatabaseUtils.GetConnectionString(False))
            Dim cmd = New SqlCommand("Select BankAccountId from BankAccounts Where AccountType = 'Renvodex'", conn)
            conn.Open()
            ' Returning inside Using still disposes the connection. If several Renvodex accounts
            ' exist, the first one returned is used.
            Return CleanGuid(cmd.ExecuteScalar)
        End Using
    End Function

    Private Sub CreateLedgerPayment(payment As DataRow, ledger As DataRow, psPayment As Payment, conn As SqlConnection, t1 As SqlTransaction)
        ' Create a SQL command to insert a new row into the LedgerPaymentJunction table.
        Dim sqlCmd As New SqlCommand("INSERT INTO LedgerPaymentJunction (LedgerID, PaymentID, ProviderID, PaymentNo, PaidAmount) " &
                                     "VALUES (@LedgerID, @PaymentID, @ProviderID, @PaymentNo, @PaidAmount)", conn, t1)

        ' Add parameters to the command.
        sqlCmd.Parameters.Add("@LedgerID", SqlDbType.UniqueIdentifier).Value = ledger("LedgerID")
        sqlCmd.Parameters.Add("@PaymentID", SqlDbType.UniqueIdentifier).Value = payment("PaymentId")
        ' ProviderID is always 0 for these junction rows.
        sqlCmd.Parameters.Add("@ProviderID", SqlDbType.Int).Value = 0
        ' The numeric transaction id is sent as a varchar of up to 50 characters.
        sqlCmd.Parameters.Add("@PaymentNo", SqlDbType.VarChar, 50).Value = psPayment.TransactionId
        sqlCmd.Parameters.Add("@PaidAmount", SqlDbType.Money).Value = psPayment.PaymentReceived

        ' Execute the SQL command.
        sqlCmd.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' Holds the four values GetSettings reads from SystemSettings, for use within this class only.
    ''' </summary>
    Private Class Settings
        Public Property ClientId As Integer
        Public Property AccountId As Integer
        Public Property Password As String
        Public Property LastCheckDate As Date
    End Class
End Class
