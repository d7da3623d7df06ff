' Maps a row of the PatientPractitioners table that links a patient to a practitioner, with a
' note. Only the parameterless constructor assigns a new ID.
Imports DAL.Helper

Namespace Models
    <TableName("PatientPractitioners")>
    Public Class PatientPractitioner
        Inherits ObjectCrud(Of PatientPractitioner)

        Private Const TableName As String = "PatientPractitioners"

        Public Sub New(drOrId As Object)
            MyBase.New(drOrId, TableName)
        End Sub

        Public Sub New()
            MyBase.New(TableName)
            PatientPractitionerID = Guid.NewGuid
        End Sub

        Public Property Note As String

        Public Property PatientID As Guid

        Public Property PatientPractitionerID As Guid

        Public Property PractitionerID As Guid

    End Class
End Namespace
