' Records one OrthoTest entry for a patient's exam in ExamsOrthoTests, with a severity, a note and
' an ordinal position.
Namespace Models
Public Class ExamsOrthoTest
	Inherits ObjectCrud(Of ExamsOrthoTest)
	Private Const TableName As String = "ExamsOrthoTests"

	Public Property ExamsOrthoTestID As Guid

	Public Property Note As String

	Public Property Ordinal As Integer

	Public Property OrthoTest As String

	Public Property PatientID As Guid

	Public Property PatientsExamID As Guid

	Public Property Severity As Double
	Public Sub New(drOrId As Object)
		MyBase.New(drOrId, TableName)
	End Sub

	''' <summary>
	''' New entries get a fresh ID, Ordinal 1, Severity 0 and an empty (not null) Note.
	''' </summary>
	Public Sub New()
		MyBase.New(TableName)
		Ordinal = 1
		ExamsOrthoTestID = Guid.NewGuid
		Severity = 0.0
		Note = ""
	End Sub
End Class
End Namespace
