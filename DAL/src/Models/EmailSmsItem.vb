' Holds one outgoing email or SMS record with its addresses, trimmed subject and body, category,
' batch and latest status, stored in the EmailSMSItems table through the ObjectCrud base. Each
' status event becomes a separate EmailSmsItemState row. SetStatus parses the incoming status
' text, skips exact duplicates, saves a new state row, and copies it onto this item's Status only
' when none is set or it ranks higher. GetError and GetStatusLog read those rows back, and a
' shared cache returns recently loaded items by id.
Imports System.Text
Namespace Models
<TableName("EmailSMSItems")>
Public Class EmailSmsItem
    Inherits ObjectCrud(Of EmailSmsItem)

    Public Enum MessageTypes
        Email
        Sms
    End Enum

    Private Const TableName As String = "EmailSMSItems"


    Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    ''' <summary>
    ''' A new item gets fresh ids, the creating user, the server time and the Transactional
    ''' category; its own BatchID keeps it ungrouped until SetBatchId is called.
    ''' </summary>
    Sub New()
        MyBase.New(TableName)
        EmailSmsItemID = Guid.NewGuid
        UserID = Properties.CurrentUserId
        DateCreated = MyDateAndTime.GetServerTime
        BatchID = Guid.NewGuid
        SetMessageCategory(SmtpServer.EmailTypes.Transactional)
    End Sub

    '   properties
    Public Property From As String

    Public Property [To] As String

    Public Property Body As String

    Public Property Subject As String

    Public Property Attachments As String

    Public Property EmailSmsItemID As Guid

    Public Property GeneratedBy As String

    Public Property DateCreated As DateTime

    Public Property MessageType As String  'Options are Email, Sms

    Public Property MessageCategory As String  'Options are Marketing, Transactional or custom

    Public Property Status As String  'last status

    Public Property StatusDate As Date

    Public Property MessageId As String

    Public Property UserID As Guid  'Logged In User ID

    Public Property PatientID As Guid  'Selected Patient ID

    Public Property PatientDocumentID As Guid  'Selected Document ID for which this email/sms relates to

    Public Property BatchID As Guid  'Groups items together

    Public Sub SetMessageType(mt As MessageTypes)
        Me.MessageType = mt.ToString
    End Sub

    Public Sub SetMessageCategory(mc As SmtpServer.EmailTypes)
        Me.MessageCategory = mc.ToString
    End Sub

    Public Sub AppendToMessageCategory(msg As String)
        ' Appends msg to the current category with a "; " separator, passing 50 as the limit to
        ' MyAppend.
        Me.MessageCategory = StringProcessing.MyAppend(MessageCategory, msg, "; ", 50)
    End Sub


    '   change status
    Public Sub SetStatus(s As EmailSmsItemState.Statuses, details As String)
        ' Stamps the event with the current server time.
        SetStatus(s.ToString, details, MyDateAndTime.GetServerTime)
    End Sub

    Public Sub SetStatus(s As String, details As String, d As Date)
        Dim st As EmailSmsItemState.Statuses = ParseStatusString(s)
        ' Rounds the date to SQL precision first, so the duplicate lookup and the saved row use
        ' the same value.
        Dim stDate As Date = DatabaseUtils.ToSqlDate(d)
        Dim sqlDate = DatabaseUtils.ToSqlQueryDate(stDate)
        ' A state row with the same item, date and status is treated as a repeat event: nothing is
        ' saved and Status stays unchanged.
        Dim prevItem As EmailSmsItemState = EmailSmsItemState.GetOne($"EmailSmsItemId = '{EmailSmsItemID}' AND StatusDate = {sqlDate} AND Status = '{st}'", Nothing)
        If prevItem IsNot Nothing Then
            Exit Sub
        End If
        ' For an unrecognised status, the details are prefixed with the capitalised raw status
        ' text so its name is kept in the log.
        Dim det As String = If(st = EmailSmsItemState.Statuses.Other, $"{StringProcessing.Capitalize(s)}: {details}", details)
        Dim si As New EmailSmsItemState
        With si
            .SetStatus(st)
            .StatusDate = stDate
            .Details = StringProcessing.MyTrim(det, 500, False, True)
            .EmailSmsItemID = EmailSmsItemID
            .UserID = GetUserId(st)
            .Save(True)
        End With
        ' Compares enum positions, so a status declared earlier in Statuses never replaces one
        ' declared later, whatever order the events arrive in.
        If Me.Status Is Nothing OrElse si.GetStatus > GetStatus() Then
            Me.Status = si.Status
            Me.StatusDate = si.StatusDate
        End If
    End Sub

    Public Sub ThrowErrorIfPresent()
        Dim err As String = GetError()
        If err IsNot Nothing Then
            Throw New Exception(err)
        End If
    End Sub

    Public Function GetError() As String
        ' Sorting by StatusDate descending makes this return the details of the newest Error row.
        Dim st As EmailSmsItemState = EmailSmsItemState.GetOne($"EmailSmsItemID = '{EmailSmsItemID}' AND Status = 'Error'", "StatusDate DESC")
        Return If(st Is Nothing, Nothing, st.Details)
    End Function

    Private Function GetUserId(s As EmailSmsItemState.Statuses) As Guid
        Select Case s
            ' Only these statuses record the current user; all others store Guid.Empty.
            Case EmailSmsItemState.Statuses.Clicked, EmailSmsItemState.Statuses.Opened, EmailSmsItemState.Statuses.Error
                Return Properties.CurrentUserId
            Case Else
                Return Guid.Empty
        End Select
    End Function

    '   retrieve status
    Public Function GetStatus() As EmailSmsItemState.Statuses
        Dim s As EmailSmsItemState.Statuses
        ' Matching is case-insensitive, and any Status that does not parse counts as Other.
        If [Enum].TryParse(Status, True, s) Then
            Return s
        End If
        Return EmailSmsItemState.Statuses.Other
    End Function

    Private Function ParseStatusString(s As String) As EmailSmsItemState.Statuses
        Dim esis As EmailSmsItemState.Statuses
        ' Exact enum names are tried first. Lowercase event words such as "bounce" are then
        ' mapped, and any other text becomes Other.
        If [Enum].TryParse(s, esis) Then
            Return esis
        End If
        Select Case s
            Case "send"
                Return EmailSmsItemState.Statuses.Sent
            Case "reject"
                Return EmailSmsItemState.Statuses.Rejected
            Case "delivery"
                Return EmailSmsItemState.Statuses.Delivered
            Case "open"
                Return EmailSmsItemState.Statuses.Opened
            Case "click"
                Return EmailSmsItemState.Statuses.Clicked
            Case "bounce"
                Return EmailSmsItemState.Statuses.Bounced
            Case "complaint"
                Return EmailSmsItemState.Statuses.Complaint
            Case Else
                Return EmailSmsItemState.Statuses.Other
        End Select
    End Function

    Public Function GetStatusLog() As List(Of EmailSmsItemState)
        ' The log is ordered by status rank first and date second, so it is not strictly
        ' chronological.
        Return EmailSmsItemState.GetList($"EmailSmsItemID = '{EmailSmsItemID}'", Nothing).OrderBy(Function(esis) esis.GetStatus).ThenBy(Function(esis) esis.StatusDate).ToList
    End Function

    '   set "To"
    Public Sub SetTo(toAddress As String,
                     ccAddress As List(Of String),
                     bccAddress As List(Of String))

        ' Adds "; CC: x" or "; BCC: x" for each address. For example, To "a" with CC ["b"] and no
        ' BCC produces "TO: a; CC: b".
        Dim addToSb As Action(Of StringBuilder, List(Of String), String) = Sub(sb1, aa, desc)
                                                                               aa.ForEach(Sub(a) sb1.Append($"; {desc}: {a}"))
                                                                           End Sub

        Dim sb As New StringBuilder
        sb.Append($"TO: {toAddress}")

        addToSb(sb, ccAddress, "CC")
        addToSb(sb, bccAddress, "BCC")
        Me.To = sb.ToString
    End Sub

    '   set subject
    Public Sub SetSubject(s As String)
        Subject = StringProcessing.MyTrim(s, 500, False, True)
    End Sub

    '   set body
    Public Sub SetBody(s As String)
        ' The body is trimmed with the same 500 limit as the subject.
        Body = StringProcessing.MyTrim(s, 500, False, True)
    End Sub

    'Returns the PatientDocument Object referenced by PatientDocumentID. If PatientDocumentID is empty, return Nothing.
    Public Function GetPatientDocument() As PatientDocument
        If PatientDocumentID <> Guid.Empty Then
            Return PatientDocument.GetOneById(PatientDocumentID)
        Else
            Return Nothing
        End If
    End Function

    'Updates the BatchId
    Public Sub SetBatchId(bId As Guid)
        ' An empty Guid is ignored, so the item keeps the batch id assigned in the constructor.
        If bId <> Guid.Empty Then
            BatchID = bId
        End If
    End Sub

    Private Shared ReadOnly Cache As Cache(Of EmailSmsItem) = New Cache(Of EmailSmsItem)
    ' Retrieves the cached EmailSmsItem.
    Public Shared Function GetCachedEmailSmsItem(id As Guid, Optional maxAgeSec As Integer = 10) As EmailSmsItem
        ' Entries older than maxAgeSec seconds, 10 by default, are not returned from the cache as
        ' they are.
        Return Cache.GetObject(id, maxAgeSec, True).Value
    End Function
    ''' <summary>
    ''' Saves the changes to the DataTable to the EmailSmsItem
    ''' </summary>
    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ' Saves the table's changes through ChangeSet against the EmailSMSItems table.
        ChangeSet.SaveDataTableChanges(Of EmailSmsItem)(dt, TableName)
    End Sub

End Class
End Namespace
