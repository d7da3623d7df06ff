' Holds one scheduled payment row that links a patient and a care program, with lookups for the
' related records and a validation pass that stores its result in the Error text. Validate skips
' rows already linked to a NeedsToPayID. For other rows it loads the care program for PCPID and
' PatientID, runs every check and joins the failure messages into Error. IsError and IsPending
' then read that stored state, so Validate should run before IsError is checked.
Imports System.Net.Mail
Imports DAL.MyDateAndTime

Namespace Models
<TableName("ScheduledPayVelbeDex")>
Public Class ScheduledPayVelbeDex
    Inherits ObjectCrud(Of ScheduledPayVelbeDex)

    Private Const TableName As String = "ScheduledPayVelbeDex"

    Public Property ScheduledPayVelbeDexID As Guid
    Public Property ParentID As Guid
    Public Property PatientID As Guid
    Public Property PCPID As Guid
    Public Property NeedsToPayID As Guid
    Public Property PaymentAmount As Decimal
    Public Property CreatedDate As Date
    Public Property ScheduledPayStartDate As Date
    Public Property PaymentDate As Date
    Public Property CreatedBy As String
    Public Property [Error] As String

    Public Sub New()
        MyBase.New(TableName)
        ScheduledPayVelbeDexID = Guid.NewGuid()
    End Sub

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Function GetPatientsCareProgram() As PatientCareProgram
        ' A Guid renders only hex digits and hyphens, so it can go straight into the quoted filter
        ' without escaping.
        Return ObjectCrud(Of PatientCareProgram).GetOne($"PatientsCareProgramID = '{PCPID}'", Nothing)
    End Function

    Public Function GetPatient() As Patient
        Return ObjectCrud(Of Patient).GetOne($"PatientID = '{PatientID}'", Nothing)
    End Function

    Public Sub Validate()
        If NeedsToPayID <> Guid.Empty Then Exit Sub ' Repeating/duplicate items may fail to save due to unique index - no need to validate them.
        Dim pcp = PatientCareProgram.GetOneByIds(PCPID, PatientID)
        ' If no care program matches this pair, only this message is stored and none of the other
        ' checks run.
        If pcp Is Nothing Then
            [Error] = "Invalid PatientsCareProgramID"
            Exit Sub
        End If
        Dim containsDate = pcp.ContainsDate(PaymentDate)
        Dim cancelled = pcp.Cancelled
        Dim isSpzt = pcp.PaymentType = "VelbeDex" AndAlso pcp.PaymentClass() = "Schedule Pay"
        Dim validAmount = PaymentAmount > 0
        ' The cutoff is one calendar month before the current time, so on 15 March at noon, a
        ' payment dated 15 February at 11:00 fails and one at 12:00 passes.
        Dim dateIsRecent = PaymentDate >= Now.AddMonths(-1)
        Dim bankAccountExists = pcp.GetBankAccount IsNot Nothing
        Dim list As New List(Of String)
        If cancelled Then list.Add("Care program is cancelled")
        If Not containsDate Then list.Add("Scheduled payment falls outside of care program")
        If Not isSpzt Then list.Add("Program is not Scheduled Pay and VelbeDex")
        If Not validAmount Then list.Add("Payment amount must be greater than zero")
        If Not bankAccountExists Then list.Add("Bank account must be set")
        ' This message appears only when PaymentDate is more than a month in the past, so the span
        ' passed here is negative.
        If Not dateIsRecent Then list.Add($"Payment is too old, due {HumanizeTimespan(PaymentDate - Now, HumanizeTsOptions.InAgo)}")

        If list.Count = 0 Then
            ' Clearing Error when all checks pass means a row that failed before no longer reports
            ' IsError.
            [Error] = Nothing
        Else
            ' Messages go one per line, and the whole text is cut to 200 characters.
            [Error] = MyTrim(String.Join(vbNewLine, list), 200, False, True)
        End If
    End Sub

    Public Function IsError() As Boolean
        Return Not String.IsNullOrWhiteSpace([Error])
    End Function

    Public Function IsPending() As Boolean
        ' This is the same condition Validate uses to skip a row, so only pending rows are
        ' validated.
        Return NeedsToPayID = Guid.Empty
    End Function

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of ScheduledPayVelbeDex)(dt, TableName)
    End Sub

End Class
End Namespace
