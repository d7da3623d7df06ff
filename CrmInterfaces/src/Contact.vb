Imports System.Data.SqlClient
Imports DAL
Imports DAL.Models

''' <summary>
''' One person as both sides see them: loaded from a queued local patient to be sent to the CRM, or filled from the
''' CRM and saved back to the patient that CrmPatients links to its ContactId.
''' </summary>
Public Class Contact
    Public Property CrmId As Guid
    Public Property ContactId As String
    Public Property PatientId As Guid
    Public Property Email As String
    Public Property FirstName As String
    Public Property LastName As String
    Public Property PhoneNumber As String
    Public Property InActive As Boolean
    Public Property Deceased As Boolean
    Public Property Dob As Date
    ''' <summary>
    ''' Nothing leaves the tags on the CRM side as they are.
    ''' </summary>
    Public Property Tags As List(Of String)
    Public Property DateChanged As Date
    Public Property LastActivity As Date
    Public Property FulfilledAppointmentCount As Integer

    Public Sub New(crmId As Guid, contactId As String)
        Me.CrmId = crmId
        Me.ContactId = contactId
    End Sub

    ''' <summary>
    ''' Loads the queued patient with the count and date of their fulfilled appointments. A patient that no longer
    ''' exists goes to the CRM as inactive, under the address the row holds.
    ''' </summary>
    Public Sub New(crmPatient As CrmPatient)
        CrmId = crmPatient.CrmId
        ContactId = crmPatient.ContactId
        PatientId = crmPatient.PatientId
        DateChanged = crmPatient.DateChanged

        Dim patient = ObjectCrud(Of Patient).GetOneById(PatientId)
        If patient Is Nothing Then
            Email = crmPatient.Email
            InActive = True
            Return
        End If
        Email = patient.Email
        FirstName = patient.FirstName
        LastName = patient.LastName
        PhoneNumber = patient.MobilePhone
        InActive = patient.Inactive
        Deceased = patient.Deceased
        Dob = patient.DOB

        Using cmd As New SqlCommand("SELECT COUNT(*) AS Fulfilled, MAX(Date) AS LastActivity FROM PatientsAppointments WHERE PatientID = @PatientID AND Status = 'fulfilled'")
            cmd.Parameters.AddWithValue("@PatientID", PatientId)
            Dim dr = DatabaseUtils.GetDataRow(cmd)
            FulfilledAppointmentCount = Clean.CleanNumberInteger(dr("Fulfilled"))
            LastActivity = Clean.CleanDate(dr("LastActivity"))
        End Using
    End Sub

    ''' <summary>
    ''' Writes a CRM-side change to the linked patient, marked as updated by the CRM. Fields the CRM did not send stay
    ''' as they are, and a contact that no patient is linked to is left alone.
    ''' </summary>
    Public Sub SaveToIxmenex()
        Dim link = CrmPatient.GetOneByIds(CrmId, ContactId)
        If link Is Nothing Then Return
        Dim patient = ObjectCrud(Of Patient).GetOneById(link.PatientId)
        If patient Is Nothing Then Return

        With patient
            If Email IsNot Nothing Then .Email = Email
            If FirstName IsNot Nothing Then .FirstName = FirstName
            If LastName IsNot Nothing Then .LastName = LastName
            If PhoneNumber IsNot Nothing Then .MobilePhone = PhoneNumber
            If Dob <> Date.MinValue Then .DOB = Dob
            .Inactive = InActive
            .Deceased = Deceased
            .SetUpdatedBy(Patient.UpdatedBys.CRM)
            .Save(True)
        End With
        PatientId = patient.PatientID
        link.Email = patient.Email
        link.Save(True)
    End Sub

    ''' <summary>
    ''' Links this contact's patient to the CRM's contact id: the CrmPatients row for this CRM and patient is updated,
    ''' or added when there is none. The contact takes the id too.
    ''' </summary>
    Public Sub UpsertCrmPatient(contactId As String)
        Me.ContactId = contactId
        Dim link = If(CrmPatient.GetOneByIds(CrmId, PatientId), New CrmPatient With {.CrmId = CrmId, .PatientId = PatientId})
        With link
            .ContactId = contactId
            .Email = Email
            .DateChanged = DateChanged
            .Save(True)
        End With
    End Sub
End Class
