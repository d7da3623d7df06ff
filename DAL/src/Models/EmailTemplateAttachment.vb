' Links a document template to an email or SMS template as a row in EmailTemplateAttachments. The
' parameterless constructor assigns a new ID, and SaveDataTableChanges saves a DataTable of such
' rows through ChangeSet.
Namespace Models
Public Class EmailTemplateAttachment
	Inherits ObjectCrud(Of EmailTemplateAttachment)
	Private Const TableName As String = "EmailTemplateAttachments"

	Public Property DocumentTemplateID As Guid

	Public Property EmailSmsTemplateID As Guid

	Public Property EmailTemplateAttachmentID As Guid
	Public Sub New(drOrId As Object)
		MyBase.New(drOrId, TableName)
	End Sub

	Public Sub New()
		MyBase.New(TableName)
		EmailTemplateAttachmentID = Guid.NewGuid
	End Sub

	Public Shared Sub SaveDataTableChanges(dt As DataTable)
		ChangeSet.SaveDataTableChanges(Of EmailTemplateAttachment)(dt, TableName)
	End Sub
End Class
End Namespace
