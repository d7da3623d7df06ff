Namespace Models
''' <summary>
''' A message shown for a patient, now or when they next arrive.
''' </summary>
<TableName("PatientsMessages")>
Public Class PatientsMessage
    Inherits ObjectCrud(Of PatientsMessage)

    Private Const TableName As String = "PatientsMessages"

    ''' <summary>
    ''' Stored by name in DeliverAt.
    ''' </summary>
    Public Enum DeliverAts
        Now
        Arrival
    End Enum

    Public Property PatientsMessageID As Guid
    Public Property PatientID As Guid
    Public Property Message As String
    Public Property DeliverAt As String

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        PatientsMessageID = Guid.NewGuid
    End Sub

    Public Sub SetDeliverAt(d As DeliverAts)
        DeliverAt = d.ToString
    End Sub
End Class
End Namespace
