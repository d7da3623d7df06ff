' Maps a row of the Experts table, with its group, an inactive flag and modification stamps. The
' parameterless constructor assigns a new ExpertID, and the other constructor passes its argument
' to ObjectCrud.
Namespace Models
<TableName("Experts")>
Public Class Expert
	Inherits ObjectCrud(Of Expert)
	Private Const TableName As String = "Experts"

	Public Property DateCreated As Date

	Public Property DateModified As Date

	Public Property ExpertID As Guid

	Public Property ExpertName As String

	Public Property GroupID As Guid

	Public Property Inactive As Boolean

	Public Property LinkedToPatient As Boolean

	Public Property ModifiedbyUserID As Guid
	Public Sub New(drOrId As Object)
		MyBase.New(drOrId, TableName)
	End Sub

	Public Sub New()
		MyBase.New(TableName)
		ExpertID = Guid.NewGuid
	End Sub

	''' <summary>
	''' Saves DataTable edits through ChangeSet under the Experts table name.
	''' </summary>
	Public Shared Sub SaveDataTableChanges(dt As DataTable)
		ChangeSet.SaveDataTableChanges(Of Expert)(dt, TableName)
	End Sub
End Class
End Namespace
