' Records which image types are shown for a patient, one row per patient and image type pair.
' AddToCollection writes that pair directly with SQL. The PatientImage overload forwards that
' image's patient and image type IDs.
Imports System.Data.SqlClient

Namespace Models

    <TableName("PatientsDisplayImageTypes")>
    Public Class PatientsDisplayImageType
        Inherits ObjectCrud(Of PatientsDisplayImageType)

        Private Const TableName As String = "PatientsDisplayImageTypes"

        Public Sub New(drOrId As Object)
            MyBase.New(drOrId, TableName)
        End Sub

        Public Sub New()
            MyBase.New(TableName)
            PatientsDisplayImageTypeID = Guid.NewGuid
        End Sub

        Public Property ImageTypeID As Guid

        Public Property PatientID As Guid

        Public Property PatientsDisplayImageTypeID As Guid

        Public Shared Sub AddToCollection(pi As PatientImage)
            AddToCollection(pi.PatientID, pi.ImageTypeID)
        End Sub

        Public Shared Sub AddToCollection(patientId As Guid, imageTypeId As Guid)
            ' The NOT EXISTS check turns repeat calls for the same pair into no-ops. The INSERT
            ' has no column list, so it relies on the table's column order: the new ID, then the
            ' patient, then the image type.
            Dim sql = $"
BEGIN
   IF NOT EXISTS (SELECT * FROM PatientsDisplayImageTypes 
                   WHERE PatientID = '{patientId}'
                   AND ImageTypeID = '{imageTypeId}')
   BEGIN
       INSERT INTO PatientsDisplayImageTypes
       VALUES(NewID(), '{patientId}', '{imageTypeId}')
   END
END"
            DatabaseUtils.ExecuteNonQuery(sql, 30, False)
        End Sub

    End Class
End Namespace
