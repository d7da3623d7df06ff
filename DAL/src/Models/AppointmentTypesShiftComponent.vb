' Maps AppointmentTypesShiftComponents table records to typed properties through ObjectCrud; one
' constructor passes drOrId with the table name, the other passes only the table name.
Namespace Models


<TableName("AppointmentTypesShiftComponents")>
Public Class AppointmentTypesShiftComponent
    Inherits ObjectCrud(Of AppointmentTypesShiftComponent)

    Private Const TableName As String = "AppointmentTypesShiftComponents"

    Public Property AppointmentTypeID As Guid
    Public Property ShiftComponentID As Guid

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
    End Sub

End Class


End Namespace
