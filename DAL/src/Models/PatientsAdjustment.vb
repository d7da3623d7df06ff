Namespace Models
<TableName("PatientsAdjustments")>
Public Class PatientsAdjustment
    Inherits ObjectCrud(Of PatientsAdjustment)

    ''' <summary>
    ''' The constructors pass this name to ObjectCrud, while the TableName attribute above names the
    ''' same table for the shared lookups.
    ''' </summary>
    Private Const TableName As String = "PatientsAdjustments"

    Public Property PatientsAdjustmentID As Guid
    Public Property PatientID As Guid
    Public Property [Date] As Date

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ' Each new adjustment gets a fresh ID here, so it never starts with an empty Guid.
        PatientsAdjustmentID = Guid.NewGuid
    End Sub
End Class
End Namespace
