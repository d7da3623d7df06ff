' Maps one ExpertDetails row that belongs to an expert. The row holds display text, a tooltip, an
' ordinal and hyperlink fields, including an InternalHyperlink flag, an external file name and an
' argument. New instances get a fresh ExpertDetailID.
Namespace Models
Public Class ExpertDetail
	Inherits ObjectCrud(Of ExpertDetail)
	Private Const TableName As String = "ExpertDetails"

	Public Property ChildExpertID As Guid

	Public Property ExpertDetailID As Guid

	Public Property ExpertHyperlinkID As Guid

	Public Property ExpertHyperlinkType As String

	Public Property ExpertID As Guid

	Public Property ExternalFileName As String

	Public Property ExternalHyperlinkArgument As String

	Public Property InternalHyperlink As Boolean

	Public Property Name As String

	''' <summary>
	''' Ordinal is a Byte, so ordering values run from 0 to 255.
	''' </summary>
	Public Property Ordinal As Byte

	Public Property Text As String

	Public Property ToolTip As String
	Public Sub New(drOrId As Object)
		MyBase.New(drOrId, TableName)
	End Sub

	Public Sub New()
		MyBase.New(TableName)
		ExpertDetailID = Guid.NewGuid
	End Sub

	''' <summary>
	''' Saves DataTable edits through ChangeSet under the ExpertDetails table name.
	''' </summary>
	Public Shared Sub SaveDataTableChanges(dt As DataTable)
		ChangeSet.SaveDataTableChanges(Of ExpertDetail)(dt, TableName)
	End Sub
End Class
End Namespace
