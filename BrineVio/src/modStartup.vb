' Builds two kinds of startup state: an in-memory DataSet of empty, typed tables filled by the
' create routines, and guarded schema and data upgrades against the SQL database run through
' ApplyDbUpdates. ApplyDbUpdates invokes a fixed list of routines in sequence, and each runs
' inside its own Try so a failure is logged and the remaining routines still run. The routines
' build T-SQL through the Helpers region, whose "if (not) exists" guards let the same statements
' run on later starts without changing an already upgraded schema. Some routines also repair data
' or settings: stuck NeedsToPay rows, the transactional SMTP server choice and the retry switch.
Imports DAL
Imports DAL.Models

Public Module modStartup

    ''' <summary>
    ''' Shared by the create routines below; each adds one named table with typed columns and no
    ''' rows to this DataSet.
    ''' </summary>
    Public DsDbupdateFailed As New DataSet

    ''' <summary>
    ''' Adds the "Payment" table, holding payment, card and bank account fields, with each column's
    ''' type resolved from a System type name.
    ''' </summary>
    Public Sub createPaymentTable()
        Try
            DsDbupdateFailed.Tables.Add("Payment")
            DsDbupdateFailed.Tables("Payment").Columns.Add("PaymentID", Type.GetType("System.Guid"))
            DsDbupdateFailed.Tables("Payment").Columns.Add("NeedsToPayID", Type.GetType("System.Guid"))
            DsDbupdateFailed.Tables("Payment").Columns.Add("ParentID", Type.GetType("System.Guid"))
            DsDbupdateFailed.Tables("Payment").Columns.Add("Date", Type.GetType("System.DateTime"))
            DsDbupdateFailed.Tables("Payment").Columns.Add("Amount", Type.GetType("System.Decimal"))
            DsDbupdateFailed.Tables("Payment").Columns.Add("PaymentMethodID", Type.GetType("System.Guid"))
            DsDbupdateFailed.Tables("Payment").Columns.Add("CreditCardName", Type.GetType("System.String"))
            DsDbupdateFailed.Tables("Payment").Columns.Add("CreditCardExpiry", Type.GetType("System.DateTime"))
            DsDbupdateFailed.Tables("Payment").Columns.Add("CreditCardNumber", Type.GetType("System.String"))
            DsDbupdateFailed.Tables("Payment").Columns.Add("CreditCardCVN", Type.GetType("System.String"))
            DsDbupdateFailed.Tables("Payment").Columns.Add("BankAccountID", Type.GetType("System.Guid"))
        Catch ex As Exception
            ' The exception is rethrown only when its text contains the listed error code, the
            ' SqlException type name or the timeout message. Anything else is swallowed. A second
            ' call raises a duplicate-name error from Tables.Add before any column is added, so
            ' the existing table is left unchanged.
            If ex.ToString.Contains("ErrorCode=-2146232060") OrElse ex.ToString.Contains("System.Data.SqlClient.SqlException") _
                OrElse ex.ToString.Contains("System.InvalidOperationException: Timeout expired") = True Then
                Throw ex
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds "LedgerPaymentJunctions"; ProviderID is the only Int32 column here, and the rest are
    ''' Guid, String and Decimal.
    ''' </summary>
    Public Sub createLedgerPaymentJunctionTable()
        Try
            DsDbupdateFailed.Tables.Add("LedgerPaymentJunctions")
            DsDbupdateFailed.Tables("LedgerPaymentJunctions").Columns.Add("LedgerID", Type.GetType("System.Guid"))
            DsDbupdateFailed.Tables("LedgerPaymentJunctions").Columns.Add("PaymentID", Type.GetType("System.Guid"))
            DsDbupdateFailed.Tables("LedgerPaymentJunctions").Columns.Add("ProviderID", Type.GetType("System.Int32"))
            DsDbupdateFailed.Tables("LedgerPaymentJunctions").Columns.Add("PaymentNo", Type.GetType("System.String"))
            DsDbupdateFailed.Tables("LedgerPaymentJunctions").Columns.Add("PaidAmount", Type.GetType("System.Decimal"))
            DsDbupdateFailed.Tables("LedgerPaymentJunctions").Columns.Add("NeedstoPayID", Type.GetType("System.Guid"))
        Catch ex As Exception
            If ex.ToString.Contains("ErrorCode=-2146232060") OrElse ex.ToString.Contains("System.Data.SqlClient.SqlException") _
                OrElse ex.ToString.Contains("System.InvalidOperationException: Timeout expired") = True Then
                Throw ex
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds a two-column "Ledger" table that links a PaymentID to a NeedstoPayID.
    ''' </summary>
    Public Sub createLedgerTable()
        Try
            DsDbupdateFailed.Tables.Add("Ledger")
            DsDbupdateFailed.Tables("Ledger").Columns.Add("PaymentID", Type.GetType("System.Guid"))
            DsDbupdateFailed.Tables("Ledger").Columns.Add("NeedstoPayID", Type.GetType("System.Guid"))
        Catch ex As Exception
            If ex.ToString.Contains("ErrorCode=-2146232060") OrElse ex.ToString.Contains("System.Data.SqlClient.SqlException") _
                OrElse ex.ToString.Contains("System.InvalidOperationException: Timeout expired") = True Then
                Throw ex
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The approved/declined table keeps both TransactionDate and SettlementDate.
    ''' </summary>
    Public Sub NeedsToPayTableForApprovedDeclined()
        Try
            DsDbupdateFailed.Tables.Add("NeedToPayApproved")
            DsDbupdateFailed.Tables("NeedToPayApproved").Columns.Add("NeedsToPayID", Type.GetType("System.Guid"))
            DsDbupdateFailed.Tables("NeedToPayApproved").Columns.Add("ReceiptNumber", Type.GetType("System.String"))
            DsDbupdateFailed.Tables("NeedToPayApproved").Columns.Add("TransactionDate", Type.GetType("System.DateTime"))
            DsDbupdateFailed.Tables("NeedToPayApproved").Columns.Add("SettlementDate", Type.GetType("System.DateTime"))
            DsDbupdateFailed.Tables("NeedToPayApproved").Columns.Add("DetailedStatus", Type.GetType("System.String"))
            DsDbupdateFailed.Tables("NeedToPayApproved").Columns.Add("Status", Type.GetType("System.String"))
        Catch ex As Exception
            If ex.ToString.Contains("ErrorCode=-2146232060") OrElse ex.ToString.Contains("System.Data.SqlClient.SqlException") _
                OrElse ex.ToString.Contains("System.InvalidOperationException: Timeout expired") = True Then
                Throw ex
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same shape as the approved table but without SettlementDate.
    ''' </summary>
    Public Sub NeedsToPayTableForErroredRejected()
        Try
            DsDbupdateFailed.Tables.Add("NeedToPayErrored")
            DsDbupdateFailed.Tables("NeedToPayErrored").Columns.Add("NeedsToPayID", Type.GetType("System.Guid"))
            DsDbupdateFailed.Tables("NeedToPayErrored").Columns.Add("ReceiptNumber", Type.GetType("System.String"))
            DsDbupdateFailed.Tables("NeedToPayErrored").Columns.Add("TransactionDate", Type.GetType("System.DateTime"))
            DsDbupdateFailed.Tables("NeedToPayErrored").Columns.Add("DetailedStatus", Type.GetType("System.String"))
            DsDbupdateFailed.Tables("NeedToPayErrored").Columns.Add("Status", Type.GetType("System.String"))
        Catch ex As Exception
            If ex.ToString.Contains("ErrorCode=-2146232060") OrElse ex.ToString.Contains("System.Data.SqlClient.SqlException") _
                OrElse ex.ToString.Contains("System.InvalidOperationException: Timeout expired") = True Then
                Throw ex
            End If
        End Try
    End Sub

    ''' <summary>
    ''' NoOfAttempts is Int16, so values are held in the Short range.
    ''' </summary>
    Public Sub createNeedsToPayTable()
        Try
            DsDbupdateFailed.Tables.Add("NeedToPay")
            DsDbupdateFailed.Tables("NeedToPay").Columns.Add("NeedsToPayID", Type.GetType("System.Guid"))
            DsDbupdateFailed.Tables("NeedToPay").Columns.Add("NoOfAttempts", Type.GetType("System.Int16"))
            DsDbupdateFailed.Tables("NeedToPay").Columns.Add("Status", Type.GetType("System.String"))
            DsDbupdateFailed.Tables("NeedToPay").Columns.Add("LastAttemptOn", Type.GetType("System.DateTime"))
        Catch ex As Exception
            If ex.ToString.Contains("ErrorCode=-2146232060") OrElse ex.ToString.Contains("System.Data.SqlClient.SqlException") _
                OrElse ex.ToString.Contains("System.InvalidOperationException: Timeout expired") = True Then
                Throw ex
            End If
        End Try
    End Sub

    Public Sub ApplyDbUpdates()

        ' List order is execution order, and it matters: RecoverStuckProcessingPayments writes
        ' DetailedStatus, which NeedsToPayColumns adds earlier in the list.
        Dim updates As New List(Of Action) From {
                AddressOf NeedsToPayColumns,
                AddressOf LedgersColumns,
                AddressOf PaymentsColumns,
                AddressOf ProductsColumns,
                AddressOf ScheduledPayColumns,
                AddressOf RecoverStuckProcessingPayments,
                AddressOf ModifiedUtc,
                AddressOf EmailSendStatusLogging,
                AddressOf EmailSendLogging,
                AddressOf TransactionalSmtpServer,
                AddressOf EnsureZtUseRetries
            }

        updates.ForEach(Sub(update)
                            Try
                                update.Invoke()
                            Catch ex As Exception
                                ' Statements that completed before the failure stay applied,
                                ' because each helper call runs as a separate statement; the loop
                                ' then moves on to the next routine.
                                ztpEventLog.LogAndReportException("modStartup - ApplyDbUpdates", ex, Nothing)
                            End Try
                        End Sub)

    End Sub

    Private Sub NeedsToPayColumns()
        AddColumn("NeedsToPay", "OrderNumber", "VARCHAR(25)", allowNull:=True)
        AddColumn("NeedsToPay", "ReceiptNumber", "VARCHAR(30)", allowNull:=True)
        AddColumn("NeedsToPay", "TransactionDate", "DATETIME", allowNull:=True)
        AddColumn("NeedsToPay", "SettlementDate", "DATETIME", allowNull:=True)
        AddColumn("NeedsToPay", "DetailedStatus", "VARCHAR(1500)", allowNull:=True)
        ' AddColumn skips a DetailedStatus column that already exists, so this AlterColumn brings
        ' an older column to VARCHAR(1500) NULL; on a new column it restates the same definition.
        AlterColumn("NeedsToPay", "DetailedStatus", "VARCHAR(1500)", allowNull:=True)

        ' the reasoning behind these is to allow for retries, the below fields are default to allow for upgrade,
        'the retry count determines the number of daily retries, the nextretry determines when the next retry becomes due.
        AddColumn("NeedsToPay", "ZtRetryCount", "INT", "0", allowNull:=True)
        ' "0" passes IsNumeric and is written unquoted as default 0, while "1900-01-01" does not
        ' and becomes default '1900-01-01'.
        AddColumn("NeedsToPay", "ZtNextRetryAt", "DATETIME", "1900-01-01", allowNull:=True)

    End Sub

    Private Sub LedgersColumns()
        AddColumn("Ledgers", "LedgerProductName", "VARCHAR(200)", allowNull:=True)
    End Sub

    Private Sub PaymentsColumns()
        AddColumn("Payments", "TppPaymentId", "UNIQUEIDENTIFIER", allowNull:=True)
        AddColumn("Payments", "ZTMachineName", "VARCHAR(100)", allowNull:=True)
        AddColumn("Payments", "ReceiptNumber", "VARCHAR(50)", allowNull:=True)
    End Sub

    Private Sub ProductsColumns()
        ' Without allowNull this becomes BIT default 0 not null; SQL Server fills existing rows
        ' with the default so the NOT NULL add can succeed on a populated table.
        AddColumn("Products", "AlwaysBillOffProgram", "BIT", "0")
    End Sub

    Private Sub ScheduledPayColumns()
        AddColumn("ScheduledPayVelbeDex", "Error", "VARCHAR(200)", allowNull:=True)
        AddColumn("ScheduledPayVelbeDex", "CreatedBy", "VARCHAR(200)", allowNull:=True)
    End Sub

    ''' <summary>
    ''' The three updates must run in this order. Allocated rows leave Processing/Pending first,
    ''' then charged Processing rows get the reconciliation message, and the final catch-all sees
    ''' only what remains. Pending rows that are not allocated are left untouched by all three.
    ''' </summary>
    Private Sub RecoverStuckProcessingPayments()
        ' Recover cases where payment was allocated but status update failed after DB reinstall.
        ' These should be set to Success (payment exists in correct book), not Failed (which creates duplicates).
        Dim aqrRecoverAllocated = "UPDATE NeedsToPay SET Status = 'Success', DetailedStatus = 'Recovered: payment was allocated but status was not updated' WHERE Status IN ('Processing', 'Pending') AND NeedsToPayID IN (  SELECT L.NeedsToPayID FROM Ledgers L   INNER JOIN LedgerPaymentJunction LPJ ON L.LedgerID = LPJ.LedgerID   WHERE L.NeedsToPayID IS NOT NULL AND L.NeedsToPayID <> '00000000-0000-0000-0000-000000000000')"
        ' The returned row count is used only to decide whether to log; zero affected rows writes
        ' nothing.
        Dim recoverCountAllocated As Integer = DatabaseUtils.ExecuteNonQuery(aqrRecoverAllocated, 30, False)
        If recoverCountAllocated > 0 Then
            ztpEventLog.WriteToEventAndFileLogs($"Recovered {recoverCountAllocated} NeedsToPay record(s) where payment was already allocated.", EventLogEntryType.Warning)
        End If

        ' Recover cases where gateway charged the card but payment recording failed (e.g. DeadlockException in SaveNoTransaction).
        ' Checks ztTrials for a successful gateway charge. If found, do NOT retry - marks as Failed for manual reconciliation.
        Dim aqrFindCharged = "UPDATE NeedsToPay SET Status = 'Failed', DetailedStatus = 'CHARGED BUT NOT RECORDED: Gateway charged the card but recording the payment failed. Do not retry - manually reconcile this transaction.' WHERE Status = 'Processing' AND NeedsToPayID IN (  SELECT DISTINCT NeedsToPayID FROM VelbeDexTrials   WHERE Message LIKE '%Transaction SUCCESS%')"
        ' Rows already moved to Success by the first update no longer match Status = 'Processing',
        ' so an allocated payment is not also flagged as charged-but-unrecorded.
        Dim recoverCountCharged As Integer = DatabaseUtils.ExecuteNonQuery(aqrFindCharged, 30, False)
        If recoverCountCharged > 0 Then
            ztpEventLog.WriteToEventAndFileLogs($"ATTENTION: {recoverCountCharged} NeedsToPay record(s) were charged by the gateway but not recorded. Marked as Failed for manual reconciliation.", EventLogEntryType.Error)
        End If

        ' Recover remaining Processing records: never allocated, no evidence of gateway charge.
        Dim aqrRecoverStuckProcessing = "UPDATE NeedsToPay SET Status = 'Failed', DetailedStatus = 'Stuck in Processing - gateway charge status unknown. Check gateway portal before retrying.' WHERE Status = 'Processing'"
        ' Catches whatever is still Processing after the two earlier updates, so this message
        ' applies only to rows with neither an allocation nor a successful trial message.
        Dim recoverCountStuck As Integer = DatabaseUtils.ExecuteNonQuery(aqrRecoverStuckProcessing, 30, False)
        If recoverCountStuck > 0 Then
            ztpEventLog.WriteToEventAndFileLogs($"{recoverCountStuck} NeedsToPay record(s) stuck in Processing with unknown charge status. Marked as Failed.", EventLogEntryType.Warning)
        End If

    End Sub

    Private Sub ModifiedUtc()
        ' CRM.Host.InitDb runs before the two column additions in this routine.
        CRM.Host.InitDb()
        AddColumn("PatientDocuments", "ModifiedUtc", "DATETIME", allowNull:=True)
        AddColumn("CrmPatients", "Email", "VarChar(200)", allowNull:=True)
    End Sub

    Private Sub EmailSendStatusLogging()
        ' CreateTable strips the trailing "s", so the new table's key column is
        ' EmailSmsItemStateID.
        CreateTable("EmailSmsItemStates")
        ' Columns added without allowNull are declared NOT NULL.
        AddColumn("EmailSmsItemStates", "EmailSmsItemID", "UNIQUEIDENTIFIER")
        AddColumn("EmailSmsItemStates", "Status", "VARCHAR(50)")
        AddColumn("EmailSmsItemStates", "StatusDate", "DATETIME")
        AddColumn("EmailSmsItemStates", "Details", "VARCHAR(500)", allowNull:=True)
        AddColumn("EmailSmsItemStates", "UserID", "UNIQUEIDENTIFIER", allowNull:=True)
    End Sub

    Private Sub EmailSendLogging()
        ' Creates EmailSmsItems with key EmailSmsItemID if it is absent.
        CreateTable("EmailSmsItems")
        ' From and To are bracketed because they are T-SQL keywords. AddColumn strips the brackets
        ' for the sys.columns lookup but keeps them in the ALTER statement.
        AddColumn("EmailSmsItems", "[From]", "VARCHAR(500)")
        AddColumn("EmailSmsItems", "[To]", "VARCHAR(500)")
        AddColumn("EmailSmsItems", "Body", "VARCHAR(500)", allowNull:=True)
        AddColumn("EmailSmsItems", "Subject", "VARCHAR(500)", allowNull:=True)
        AddColumn("EmailSmsItems", "Attachments", "VARCHAR(500)", allowNull:=True)
        AddColumn("EmailSmsItems", "GeneratedBy", "VARCHAR(100)", allowNull:=True)
        AddColumn("EmailSmsItems", "DateCreated", "DATETIME")
        AddColumn("EmailSmsItems", "MessageType", "VARCHAR(50)") ' Sms/Mail
        AddColumn("EmailSmsItems", "MessageCategory", "VARCHAR(50)") ' Marketing/Transactional
        AddColumn("EmailSmsItems", "Status", "VARCHAR(50)")
        AddColumn("EmailSmsItems", "StatusDate", "DATETIME")
        AddColumn("EmailSmsItems", "MessageId", "VARCHAR(200)", allowNull:=True)
        AddColumn("EmailSmsItems", "UserID", "UNIQUEIDENTIFIER", allowNull:=True)
        AddColumn("EmailSmsItems", "PatientID", "UNIQUEIDENTIFIER", allowNull:=True)
        AddColumn("EmailSmsItems", "PatientDocumentID", "UNIQUEIDENTIFIER", allowNull:=True)
        ' The empty-Guid text is not numeric, so it is quoted: default
        ' '00000000-0000-0000-0000-000000000000' not null.
        AddColumn("EmailSmsItems", "BatchID", "UNIQUEIDENTIFIER", defaultValue:="00000000-0000-0000-0000-000000000000")
    End Sub

    Private Sub TransactionalSmtpServer()
        ' These three columns are added before the settings and servers are read below.
        AddColumn("SystemSettings", "SmtpServerTransID", "UniqueIdentifier", defaultValue:="00000000-0000-0000-0000-000000000000")
        AddColumn("SystemSettings", "SmsSmtpServer", "VARCHAR(50)", defaultValue:="Marketing")
        AddColumn("SmtpServers", "IsSystem", "Bit", defaultValue:="0")
        'override if not there
        Dim superAU = SmtpServer.GetOne("IsSystem = 1", Nothing)
        Dim ss = SystemSettings.GetCachedSystemSettings(10)
        ' Everything below runs only while no IsSystem server exists or SmtpServerTransID is not
        ' yet set. After the first successful start, the choice of SmtpServerTransID is never
        ' revisited here.
        If superAU IsNot Nothing AndAlso ss.SmtpServerTransID <> Guid.Empty Then Return
        ' sah ends up as either the existing IsSystem server or the first of the two system
        ' servers created here.
        Dim sah = superAU
        ' Both system servers are created only when no IsSystem server was found; otherwise the
        ' existing one is reused, and the code runs on only because SmtpServerTransID is still
        ' empty.
        If sah Is Nothing Then
            sah = New SmtpServer With {.Description = "Ixmenex Transactional Server AU", .ServerName = "APSoutheast2", .Username = "<SMTP_ACCESS_KEY_ID>", .Password = "<SMTP_SECRET_ACCESS_KEY>", .IsSystem = True}
            sah.Save(True)
            Dim superIE = New SmtpServer With {.Description = "Ixmenex Transactional Server IE", .ServerName = "EUWest1", .Username = "<SMTP_ACCESS_KEY_ID>", .Password = "<SMTP_SECRET_ACCESS_KEY>", .IsSystem = True}
            superIE.Save(True)
        End If

        ' if it is a trusted server, overrdie
        Dim transSvr = SmtpServer.GetCurrent(SmtpServer.EmailTypes.Marketing, 10)
        ' The marketing server is compared against these hosts to decide whether it may also carry
        ' transactional mail.
        Dim acceptableServers As New List(Of String) From {"smtp.office365.com", "smtp-relay.gmail.com", "smtp.gmail.com", "awsapps.com"}
        ' Matching is by substring on the lower-cased ServerName. For example,
        ' "SMTP.Office365.com" becomes "smtp.office365.com" and matches, while a missing marketing
        ' server (Nothing) counts as not acceptable.
        Dim transServerOk = transSvr IsNot Nothing AndAlso acceptableServers.Any(Function(name) transSvr.ServerName.ToLower.Contains(name))
        ' When the marketing server is not acceptable, the system server becomes the
        ' transactional server.
        ss.SmtpServerTransID = If(transServerOk, transSvr.SmtpServerID, sah.SmtpServerID)
        ' CCEmailandSMS is reset to False on this first-time or repair path.
        ss.CCEmailandSMS = False 'default to false
        ' Saves both SmtpServerTransID and CCEmailandSMS in one write.
        ss.Save(True)
        ' Also fires when no marketing server exists; the message body then reads "None set".
        If Not transServerOk Then NotifyUsOfUnAcceptableServer(transSvr, ss)
    End Sub

    ''' <summary>
    ''' Sends a transactional notice that names the practice and the current marketing server. Any
    ''' send error is swallowed so startup continues.
    ''' </summary>
    Private Sub NotifyUsOfUnAcceptableServer(marketingSmptServer As SmtpServer, ss As SystemSettings)
        Try
            Dim email As New EmailSms.Email
            email.Subject = $"SMTP Server for {ss.PracticeName} not approved"
            email.Body = $"Current marketing smtp server: {If(marketingSmptServer Is Nothing, "None set", marketingSmptServer.ServerName)}"
            email.From = EmailSms.Email.FromOptions.Accounts
            email.EmailType = SmtpServer.EmailTypes.Transactional
            email.GeneratedBy = "Startup Notification"
            email.Send("info@vendor-support.example", SmtpServer.EmailTypes.Transactional, NameOf(NotifyUsOfUnAcceptableServer), Guid.Empty)
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' SystemSettings.ZtUseRetries turns the retry logic on or off as a whole. The retry count and the time at
    ''' which the next retry becomes due are kept on each NeedsToPay record in the database.
    ''' </summary>
    Private Sub EnsureZtUseRetries()
        ' The column is added before the settings are read, so ZtUseRetries is present when the
        ' next line loads it.
        AddColumn("SystemSettings", "ZtUseRetries", "BIT", defaultValue:="0")
        Dim ss = SystemSettings.GetCachedSystemSettings(0)
        ' For example, Version 357 with ZtUseRetries off runs the update, while Version 356 leaves
        ' the flag as it is. The statement has no WHERE clause, so it sets the flag on every
        ' SystemSettings row.
        If ss.Version >= 357 AndAlso Not ss.ZtUseRetries Then
            'Beginning with version 357, do the retries as standard.
            DatabaseUtils.ExecuteNonQuery("UPDATE SystemSettings SET ZtUseRetries = 1", 30, False)
        End If
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Derives the key column name from the table name. "EmailSmsItems" becomes "EmailSmsItemID",
    ''' and "Ledger" has no trailing "s", so it becomes "LedgerID". An empty name makes Substring
    ''' throw.
    ''' </summary>
    Private Sub CreateTable(tableName As String)
        ' e.g. Patients -> PatientID
        Dim sKeyName As String = tableName
        If sKeyName.Substring(sKeyName.Length - 1, 1) = "s" Then sKeyName = sKeyName.Substring(0, sKeyName.Length - 1)
        sKeyName &= "ID"
        Dim sbSql As New Text.StringBuilder
        ' The existence check on information_schema.tables makes repeated calls a no-op once the
        ' table exists. A new table has only the UniqueIdentifier primary key, and columns are
        ' added afterwards.
        sbSql.AppendFormat("if not Exists(SELECT * FROM information_schema.tables where TABLE_NAME = '{0}') BEGIN ", tableName)
        sbSql.AppendFormat("CREATE TABLE {0} ([{1}] UniqueIdentifier PRIMARY KEY NOT NULL) ", tableName, sKeyName)
        sbSql.Append("END")
        DatabaseUtils.ExecuteNonQuery(sbSql.ToString, 30, False)
    End Sub

    ''' <summary>
    ''' Runs only when the column already exists; it then redefines the type and appends NULL or NOT
    ''' NULL from allowNull.
    ''' </summary>
    Private Sub AlterColumn(tableName As String, columnName As String, sqlType As String, Optional allowNull As Boolean = False)
        Dim esql As New Text.StringBuilder
        esql.AppendFormat("if Exists(select * from sys.columns where Name = N'{0}' and Object_ID = Object_ID(N'{1}')) ", columnName, tableName)
        esql.AppendFormat("BEGIN ALTER TABLE {0} ALTER COLUMN {1} {2} ", tableName, columnName, sqlType)
        If allowNull Then esql.Append("NULL ") Else esql.Append("NOT NULL ")
        esql.Append("END")
        DatabaseUtils.ExecuteNonQuery(esql.ToString, 30, False)
    End Sub


    ''' <summary>
    ''' Example: ("Products", "AlwaysBillOffProgram", "BIT", "0") produces "if not Exists(... Name =
    ''' N'AlwaysBillOffProgram' ...) BEGIN ALTER TABLE Products ADD AlwaysBillOffProgram BIT default
    ''' 0 not null END". With allowNull the not-null part is left out.
    ''' </summary>
    Private Sub AddColumn(tableName As String, columnName As String, sqlType As String, Optional defaultValue As String = "", Optional allowNull As Boolean = False)
        Dim esql As New Text.StringBuilder
        esql.AppendFormat("if not Exists(select * from sys.columns where Name = N'{0}' and Object_ID = Object_ID(N'{1}')) ", columnName.Replace("[", "").Replace("]", ""), tableName)
        esql.AppendFormat("BEGIN ALTER TABLE {0} ADD {1} {2} ", tableName, columnName, sqlType)
        Dim delim As String = "'"
        ' Numeric defaults and getdate() go in unquoted; every other non-empty default is wrapped
        ' in single quotes.
        If IsNumeric(defaultValue) Then delim = ""
        If defaultValue.ToLower = "getdate()" Then delim = ""
        ' An empty defaultValue adds no default clause at all.
        If defaultValue <> "" Then
            esql.AppendFormat("default {1}{0}{1} ", defaultValue, delim)
        End If
        If Not allowNull Then
            esql.Append("not null ")
        End If
        esql.Append("END")
        DatabaseUtils.ExecuteNonQuery(esql.ToString, 30, False)
        ' Runs after every call, including when the guard found the column already present and
        ' nothing was altered.
        DatabaseUtils.InvalidateTableColumns(tableName)
    End Sub

#End Region

End Module
