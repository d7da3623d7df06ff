' Maps rows of the EmailSMSTemplates table to message templates with body, subject, message type
' and flags, loading and saving through the ObjectCrud base. Instances come from a data row or id,
' or are created blank with a new id. Shared helpers find system templates by name, serve
' short-lived cached copies and save edited DataTables back.
Namespace Models
<TableName("EmailSMSTemplates")>
Public Class EmailSmsTemplate
    Inherits ObjectCrud(Of EmailSmsTemplate)

    Private Const TableName As String = "EmailSMSTemplates"
    ''' <summary>
    ''' Shared by every instance, so all callers of GetCachedEmailSmsTemplate draw on the same
    ''' entries.
    ''' </summary>
    Private Shared ReadOnly Cache As New Cache(Of EmailSmsTemplate)

    Public Property Body As String
    Public Property EmailSMSTemplateID As Guid
    Public Property Name As String
    Public Property Subject As String
    Public Property System As Boolean
    Public Property MessageType As String
    Public Property DisableAutoSignature As Boolean

    Public Sub New(drOrId)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ' The key is set here so an unsaved template already has an id to link attachments to.
        EmailSMSTemplateID = Guid.NewGuid()
        DisableAutoSignature = False
    End Sub

#Region "Overrides"

    Public Function AttachmentDocumentTemplateIds() As List(Of Guid)
        ' Queries the attachment link table on every call; a template with no links yields an
        ' empty list.
        Dim dt = DatabaseUtils.GetDataTable($"Select DocumentTemplateID From EmailTemplateAttachments where EmailSMSTemplateID = '{EmailSMSTemplateID}'", False, False, Nothing)
        Return dt.Rows.Cast(Of DataRow).Select(Function(dr) CType(dr("DocumentTemplateID"), Guid)).ToList()
    End Function
#End Region

#Region "Shared"

    Public Shared Function GetByName(name As String) As EmailSmsTemplate
        ' Only system templates match; a Nothing name becomes an empty string, and single quotes
        ' are doubled to stay inside the SQL literal, e.g. O'Neil becomes O''Neil.
        Return GetOne($"system = 1 and name = '{If(name, "").Replace("'", "''")}'", Nothing)
    End Function

    Public Shared Function GetCachedEmailSmsTemplate(id As Guid, Optional maxAgeSec As Integer = 10) As EmailSmsTemplate
        Return Cache.GetObject(id, maxAgeSec, True).Value
    End Function

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of EmailSmsTemplate)(dt, TableName)
    End Sub

#End Region

End Class
End Namespace
