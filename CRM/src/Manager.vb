' Keeps patients in local CrmPatients rows and contacts in an external CRM in step. The local side
' uses CrmPatients rows flagged Changed, and the CRM side uses contacts changed since the last
' sync. MainEvent first queues recently active patients that are not yet tracked. It then merges
' the two change streams by DateChanged, so the older change is applied first: local changes are
' pushed to the CRM, and CRM changes are saved locally. IsRunning blocks overlapping runs, and
' StopSrvc ends the loop after the contact in progress.
Imports DAL
Imports DAL.Models
Imports CrmInterfaces

Public Class Manager
    Public Property CrmId As Guid
    Private ReadOnly _crmSrvc As Service
    Private _stopping As Boolean

    Public Property InitializationException As Exception
    ''' <summary>
    ''' A failure while building the Service is stored in InitializationException and logged instead
    ''' of thrown, so callers must check that property.
    ''' </summary>
    Public Sub New(crmId As Guid)
        Me.CrmId = crmId
        Try
            _crmSrvc = New Service(crmId)
        Catch ex As Exception
            InitializationException = ex
            LogOrReportEx(ex)
        End Try
    End Sub

    Public Sub StopSrvc()
        _stopping = True
    End Sub

    Private Sub LogOrReportEx(ex As Exception)
        ' Each exception goes to Logging.ReportOrLog along with message fragments for transient
        ' gateway, timeout, authorization and dropped-connection failures.
        Logging.ReportOrLog(ex, New String() {"Don't report", "(503) Server Unavailable", "(502) Bad Gateway", "(504) Gateway Timeout",
                                              "The remote server returned an error: (520)", "The remote server returned an error: (521)",
                                              "(401) Unauthorized", "The underlying connection was closed", "Unable to connect to the remote server",
                                              "The operation has timed out", "RunAll timed out", "remote party has closed the transport stream"})
    End Sub

    Private Class LookbackPatient
        Public Property PatientId As Guid
        Public Property LastActivity As Date
        Public Property Dob As Date
        Public Property Email As String
        Public Sub New(dr As DataRow)
            PatientId = Clean.CleanGuid(dr("PatientID"))
            ' The 1753 to 9999 bounds match the SQL Server datetime range.
            LastActivity = Clean.CleanDate(dr("LastActivity"), #1/1/1753#, #12/31/9999#)
            Dob = Clean.CleanDate(dr("DOB"), #1/1/1753#, #12/31/9999#)
            Email = Clean.CleanString(dr("Email"), "", False)
        End Sub

        ''' <summary>
        ''' Candidates come from two queries that share the same exclusions: not already in
        ''' CrmPatients by id or by email, and a non-blank email. The first finds patients with a
        ''' fulfilled appointment after today minus MaxDaysLookBack. The second finds patients
        ''' created after that date.
        ''' </summary>
        Public Shared Function GetList(crmId As Guid) As List(Of LookbackPatient)
            Dim crm = ObjectCrud(Of CrmInterfaces.Crm).GetOneById(crmId)
            Dim maxLookbackDays = crm.MaxDaysLookBack
            Dim minDate = Today.AddDays(-maxLookbackDays)

            Dim whereNotYetStarted = "AND PatientID not in (select patientid from CrmPatients)
AND NOT COALESCE(LTRIM(RTRIM(Email)), '') = ''
AND COALESCE(LTRIM(RTRIM(Email)), '') NOT IN (SELECT Email FROM CrmPatients)"

            ' The subquery yields the most recent fulfilled appointment date inside the window,
            ' and it serves as filter, column and sort key.
            Dim coreLookback = $"(Select top(1) Date from PatientsAppointments where patientid = patients.patientid and status = 'fulfilled' and date > {DatabaseUtils.ToSqlQueryDate(minDate)} order by date desc)"
            Dim whereLookback = $"exists{coreLookback} {whereNotYetStarted}"

            Dim sql = $"SELECT PatientID, {coreLookback} as LastActivity, DOB, Email FROM Patients WHERE {whereLookback} ORDER BY {coreLookback}"
            Dim dt = DAL.DatabaseUtils.GetDataTable(sql, False, False, Nothing)
            Dim lbpDateApp = dt.Rows.Cast(Of DataRow).Select(Function(dr) New LookbackPatient(dr)).ToList

            'In some cases the patient would not have been in the CrmPatients table before because they were ineligible to be 
            'uploaded. This is functioin is getting called after some period of time when maybe they have targetGroups associated
            'and they are now eligible. This should renmove any possibility that somehow the CrmPatients row was deleted before 
            'the patient was included into the list of CrmPatients according to the stored procedure
            sql = $"SELECT PatientID, DateCreated as LastActivity, DOB, Email FROM Patients 
WHERE DateCreated > {DatabaseUtils.ToSqlQueryDate(minDate)}
{whereNotYetStarted}
ORDER BY DateCreated"
            dt = DatabaseUtils.GetDataTable(sql, False, False, Nothing)
            Dim lbpNoApp = dt.Rows.Cast(Of DataRow).Select(Function(dr) New LookbackPatient(dr)).ToList
            ' Patients already found through an appointment are dropped here, so their appointment
            ' date wins over DateCreated.
            Dim lbpNoAppMinusLbpDateAppPatientIds = lbpNoApp.Where(Function(lbp2) Not (lbpDateApp.Any(Function(lbp1) lbp1.PatientId = lbp2.PatientId))).ToList
            Dim result = lbpDateApp.Concat(lbpNoAppMinusLbpDateAppPatientIds).OrderBy(Function(lp) lp.LastActivity).ToList


            ' Keeps one patient per exact email, namely the one with the earliest DOB, since
            ' GroupBy keeps element order. For example, DOBs 1980 and 2010 sharing an email leave
            ' only the 1980 patient.
            Return result.OrderBy(Function(lbp) lbp.Dob).GroupBy(Function(lbp) lbp.Email).Select(Function(g) g.First).ToList
        End Function

    End Class
    Public Sub MainEvent()
        ' A Nothing CRM contact means the local one is processed, and a Nothing local one means
        ' the CRM one is. On equal DateChanged the CRM contact goes first.
        Dim comparerChanged = Function(c1 As Contact, c2 As Contact)
                                  If c2 Is Nothing Then Return True
                                  If c1 Is Nothing Then Return False
                                  Return c1.DateChanged < c2.DateChanged
                              End Function

        If IsRunning Then Exit Sub
        IsRunning = True
        Try

            FindAndQueueLocalUnSynced()

            Dim localContact As Contact = Nothing
            Dim crmContact As Contact = Nothing
            Dim getNextContacts = Sub()
                                      Dim getNextLocal = Sub() localContact = GetNextLocalContact()
                                      Dim getNextCrm = Sub() crmContact = _crmSrvc.GetNextChangedContact()
                                      Retries.RunAllNamed(
                                          Retries.NamedOp("LocalContact", getNextLocal),
                                          Retries.NamedOp("CrmContact", getNextCrm))
                                  End Sub
            ' Both cursors are refreshed after every step, and the loop ends once both sources
            ' return Nothing.
            getNextContacts()

            While localContact IsNot Nothing OrElse crmContact IsNot Nothing
                If comparerChanged(localContact, crmContact) Then
                    ' Errors are only logged here, so a local change that failed still has its
                    ' Changed flag cleared and the loop moves on.
                    ApplyChangeCatchingEx(localContact)
                    LocalContactProcessed(localContact)
                Else
                    ' Advancing the CRM cursor through ContactProcessed also moves the stored
                    ' LastSyncDate forward.
                    crmContact.SaveToIxmenex()
                    _crmSrvc.ContactProcessed(crmContact)
                End If
                If _stopping Then
                    Exit While
                End If

                getNextContacts()
            End While
        Catch ex As Exception
            LogOrReportEx(ex)
        Finally
            IsRunning = False
        End Try
    End Sub

    Private Sub ApplyChangeCatchingEx(localContact As Contact)
        Try
            _crmSrvc.ApplyChange(localContact)
        Catch ex As Exception
            LogOrReportEx(ex)
        End Try
    End Sub

    Private Function GetNextLocalContact() As Contact
        ' Returns the oldest flagged row for this CRM by DateChanged. LocalContactProcessed clears
        ' the flag, so the next call returns a different row.
        Dim crmPatient = ObjectCrud(Of CrmPatient).GetOne($"Changed = 1 AND CrmId = '{CrmId}'", "DateChanged")
        Return If(crmPatient Is Nothing, Nothing, New Contact(crmPatient))
    End Function

    Private Sub LocalContactProcessed(localContact As Contact)
        Dim sql = $"UPDATE CrmPatients SET Changed = 0 WHERE CrmId = '{CrmId}' AND PatientId = '{localContact.PatientId}'"
        DatabaseUtils.ExecuteNonQuery(sql, 30, False)
    End Sub


    Public Sub TestFindAndQueueLocalUnSynced()
        FindAndQueueLocalUnSynced()
    End Sub
    Private Sub FindAndQueueLocalUnSynced()
        ' Rows are saved with Changed set and an empty ContactId, and DateChanged is the patient's
        ' last activity. GetNextLocalContact then picks them up in date order, and GetList skips
        ' them on later runs.
        Dim lbps = LookbackPatient.GetList(CrmId)
        lbps.ForEach(Sub(lbp)
                         With New CrmPatient
                             .CrmId = CrmId
                             .PatientId = lbp.PatientId
                             .ContactId = ""
                             .Changed = True
                             .DateChanged = lbp.LastActivity
                             .Email = Clean.CleanString(lbp.Email, "", False)
                             .Save(True)
                         End With
                     End Sub)
    End Sub

    Public Property IsRunning As Boolean

End Class
