' Holds one queued card payment from the NeedsToPay table: card details, patient link, attempt and
' retry counters, and a text Status backed by the Statuses enum. New records start Pending,
' stamped with server time, with blank card fields. Workers claim a record through
' GetOneWithStatus, which reads a candidate, moves it from one status to another with a
' conditional UPDATE and rereads it. Reset puts a record back to Pending with counters cleared,
' and the linked patient and bank account come from their caches.
Imports DAL.Models
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace Models
<TableName("NeedsToPay")>
Public Class NeedsToPay
    Inherits ObjectCrud(Of NeedsToPay)

    Private Const TableName As String = "NeedsToPay"
    Public Const MaxDayRetries As Integer = 3

    ''' <summary>
    ''' Status stores the member name, such as "Processing", not its number; SetStatus and GetStatus
    ''' convert both ways.
    ''' </summary>
    Public Enum Statuses
        Pending = 0
        Processing = 1
        Failed = 2
        Success = 3
        Deleted = 4
        Errored = 5
    End Enum

    Public Property Amount As Decimal
    Public Property CCCVN As String
    Public Property CCExpiryMonth As String
    Public Property CCExpiryYear As String
    Public Property CCHolderName As String
    Public Property CCNumber As String
    Public Property CCProvidername As String
    Public Property [Date] As Date
    Public Property DetailedStatus As String
    Public Property LastAttemptOn As Date
    Public Property Message As String
    Public Property NeedstoPayID As Guid
    Public Property NoOfAttempts As Integer
    Public Property OrderNumber As String
    Public Property ParentID As Guid
    Public Property PatientEmail As String
    Public Property PatientID As Guid
    Public Property PatientMobilePhone As String
    Public Property PCPID As Guid
    Public Property ReceiptNumber As String
    Public Property SettlementDate As Date
    Public Property Status As String
    Public Property TransactionDate As Date
    Public Property UserID As Guid

    Public Property ZTPaymentAccount As Guid

    Public Property ZtRetryCount As Integer

    Public Property ZtNextRetryAt As Date

    Public Sub New(dr As Object)
        MyBase.New(dr, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        NeedstoPayID = Guid.NewGuid()
        SetStatus(Statuses.Pending)
        [Date] = MyDateAndTime.GetServerTime()
        CCCVN = ""
        CCExpiryMonth = ""
        CCExpiryYear = ""
        CCNumber = ""
        ' 1900-01-01 is the default for both date fields, the same value Reset writes to
        ' ZtNextRetryAt.
        LastAttemptOn = New Date(1900, 1, 1)
        NoOfAttempts = 0
        ZtRetryCount = 0
        ZtNextRetryAt = New Date(1900, 1, 1)
    End Sub

    Public Function BankAccount() As BankAccount
        ' Guid.Empty means no account is linked, so no cache lookup is made.
        If ZTPaymentAccount = Guid.Empty Then
            Return Nothing
        End If
        Return DAL.Models.BankAccount.GetCachedBankAccount(ZTPaymentAccount, 10)
    End Function

    Public Function Patient() As Patient
        If PatientID = Guid.Empty Then
            Return Nothing
        End If
        Return DAL.Models.Patient.GetCachedPatient(PatientID, 10)
    End Function

    Public Sub SetCcHolderName(cchName As String)
        CCHolderName = StringProcessing.ToLetters(cchName, True)
    End Sub

    Public Sub SetStatus(s As Statuses)
        Status = s.ToString
    End Sub

#Region "Overrides"

    Public Function GetStatus() As Statuses
        Dim s As Statuses
        ' On text that doesn't parse, TryParse leaves s at its default 0, so an unknown Status
        ' reads as Pending.
        [Enum].TryParse(Status, s)
        Return s
    End Function

    Public Function CreateLogMessage(source As String) As String
        ' Patient() returns Nothing for an empty PatientID, so this needs a linked patient.
        Dim pName = Patient().FullName()
        ' Amount is formatted as currency in the current culture.
        Return $"{pName} | {Amount:c} | Marked for ZT payment | {source}"
    End Function

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder
        sb.AppendLine($"ntpId: {NeedstoPayID}")
        sb.AppendLine($"patientId: {PatientID}")
        sb.AppendLine($"Date: {[Date]}")
        sb.AppendLine($"Amount: {Amount}")
        sb.AppendLine($"Status: {Status}")
        Return sb.ToString
    End Function

#End Region

#Region "Shared"

    Public Shared Function GetOneWithStatus(originalStatus As Statuses, finalStatus As Statuses, ntpId As Guid) As NeedsToPay
        ' Filtering on both id and original status makes GetOne return Nothing once the record has
        ' moved on.
        Return GetOneWithStatus(originalStatus, finalStatus, $"NeedsToPayID = '{ntpId}' AND Status = '{originalStatus}'", Nothing)
    End Function

    Public Shared Function GetOneWithStatus(originalStatus As Statuses, finalStatus As Statuses, Optional [where] As String = Nothing, Optional orderBy As String = Nothing) As NeedsToPay
        ' Nothing here means no row matches the filter, which ends the claim loop.
        Dim ntp = GetOne(where, orderBy)
        If ntp Is Nothing Then
            ' No more NTP to process
            Return Nothing
        End If
        If ntp.GetStatus = originalStatus Then
            ' Repeating the original-status condition lets only one caller win; e.g. two workers
            ' both read a Pending row, the first UPDATE changes one row, the second changes zero
            ' and gets Nothing.
            Dim sql = $"UPDATE NeedsToPay SET Status = '{finalStatus}' WHERE NeedsToPayID = '{ntp.NeedstoPayID}' AND Status = '{originalStatus}'"
            ' No row changed means another caller moved it first.
            If DatabaseUtils.ExecuteNonQuery(sql, 30, False) = 0 Then Return Nothing
            ' Rereads the row so the caller gets stored values after the change.
            Dim ntp2 = GetOneById(ntp.NeedstoPayID)
            ' If unable to update, such as for concurrency error, return nothing
            Return If(ntp2.GetStatus = finalStatus, ntp2, Nothing)
        End If
        ' Otherwise, the ntp was changed by something else. Wait and try again.
        System.Threading.Thread.Sleep(1000)
        ' The candidate had another status, so after a one-second pause the same filter is tried
        ' again, repeating until a match has originalStatus or nothing matches.
        Return GetOneWithStatus(originalStatus, finalStatus, where, orderBy)
    End Function

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of NeedsToPay)(dt, TableName)
    End Sub

    Public Shared Sub Reset(needsToPayId As Guid)
        ' Clears counters and OrderNumber and writes the text that SetStatus(Statuses.Pending)
        ' would store, whatever the current status.
        Dim sql = $"UPDATE NeedsToPay SET NoOfAttempts = 0, Status = 'Pending', OrderNumber = '', ZtRetryCount = 0, ZtNextRetryAt = '1900-01-01' WHERE NeedsToPayID = '{needsToPayId}'"
        DatabaseUtils.ExecuteNonQuery(sql, 30, False)
    End Sub

#End Region

End Class
End Namespace
