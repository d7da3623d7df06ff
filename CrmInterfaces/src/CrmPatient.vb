' Maps one CrmPatients row linking a patient to a contact in a CRM, with loading and saving
' inherited from ObjectCrud. The parameterless constructor builds a new link, while the other
' loads an existing one from a data row or id.
Imports DAL.Models
Imports DAL

<TableName("CrmPatients")>
Public Class CrmPatient
    Inherits ObjectCrud(Of CrmPatient)

    Private Const TableName As String = "CrmPatients"

    Public Property CrmPatientID As Guid

    Public Property CrmId As Guid

    Public Property DateAdded As Date

    Public Property ContactId As String

    Public Property PatientId As Guid

    Public Property Changed As Boolean

    Public Property DateChanged As Date

    Public Property Email As String

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)

    End Sub

    Public Sub New()
        MyBase.New(TableName)

        ' A new record gets its own key, server-side time as DateAdded, and an empty contact id.
        CrmPatientID = Guid.NewGuid
        DateAdded = MyDateAndTime.GetServerTime
        ContactId = ""
    End Sub

    Public Shared Function GetOneByIds(crmId As Guid, patientId As Guid) As CrmPatient
        Return Lists(Of CrmPatient).GetOne(TableName, $"PatientId = '{patientId}' AND CrmId = '{crmId}'", Nothing)
    End Function

    Public Shared Function GetOneByIds(crmId As Guid, contactId As String) As CrmPatient
        ' A null contact id becomes empty and single quotes are doubled so the value stays inside
        ' the quoted literal, so O'Neil becomes O''Neil.
        Return Lists(Of CrmPatient).GetOne(TableName, $"ContactId = '{If(contactId, "").Replace("'", "''")}' AND CrmId = '{crmId}'", Nothing)
    End Function
End Class
