' Maps AppointmentTypesDcTime table records to typed properties through ObjectCrud; one
' constructor passes drOrId with the table name, the other passes only the table name.
Namespace Models


<TableName("AppointmentTypesDcTime")>
Public Class AppointmentTypesDcTime
    Inherits ObjectCrud(Of AppointmentTypesDcTime)

    Private Const TableName As String = "AppointmentTypesDcTime"

    Public Property AppointmentTypeID As Guid
    Public Property Time As Double
    Public Property UserID As Guid

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
    End Sub

End Class


End Namespace
