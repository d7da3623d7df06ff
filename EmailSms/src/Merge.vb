' Replaces ~Field~ placeholders in a text template with patient, appointment, user and practice
' values. CreateFromTemplate builds the full value dictionary on first use through GetNewMergeData
' and reuses it for later templates on the same instance, so changing the Id properties afterwards
' has no effect. GetNewMergeData gathers values from the patient, the given appointment, the next
' two upcoming and the last missed pending appointments, the user and the system settings.
' AddAppointment and GetField fill the dictionary by key. Placeholders whose value was never
' gathered become empty strings.
Imports System.Data.SqlClient
Imports DAL
Imports DAL.Models

Public Class Merge
    Public Property UserId As Guid
    Public Property PatientId As Guid
    Public Property AppointmentId As Guid

    ''' <summary>
    ''' Builds a new list on each call; these names are the only placeholders CreateFromTemplate
    ''' replaces, so an unknown "~Foo~" is left as is.
    ''' </summary>
    Public Shared ReadOnly Property FieldList As List(Of String)
        Get
            Return PatientFieldList.Concat(AppointmentFieldList).Concat(UserFieldList).Concat(SiteFieldList).ToList
        End Get
    End Property

    ''' <summary>
    ''' Each name must match a Patient property, because GetField reads it by name.
    ''' </summary>
    Private Shared ReadOnly PatientFieldList As New List(Of String) From {"KnownAs", "FirstName", "LastName"}
    ''' <summary>
    ''' Names follow the prefixes "Missed", "", "Next" and "NextNext" that AddAppointment combines
    ''' with its four suffixes.
    ''' </summary>
    Private Shared ReadOnly AppointmentFieldList As New List(Of String) From {
        "MissedAppointmentName", "MissedAppointmentDate", "MissedAppointmentDoctor", "MissedAppointmentDoctorShort",
        "AppointmentName", "AppointmentDate", "AppointmentDoctor", "AppointmentDoctorShort",
        "NextAppointmentName", "NextAppointmentDate", "NextAppointmentDoctor", "NextAppointmentDoctorShort",
        "NextNextAppointmentName", "NextNextAppointmentDate", "NextNextAppointmentDoctor", "NextNextAppointmentDoctorShort",
        "TimeSinceLastAdjustment"
        }
    Private Shared ReadOnly UserFieldList As New List(Of String) From {"UserName", "UserFullName"}
    ''' <summary>
    ''' Each name must match a property of Config.SystemSettings, read through GetField.
    ''' </summary>
    Private Shared ReadOnly SiteFieldList As New List(Of String) From {"PracticeName", "PracticeTelephone", "PracticeEmail", "PracticeAddress"}

    ''' <summary>
    ''' Stays Nothing until the first template containing "~" is merged.
    ''' </summary>
    Private _mergeData As Dictionary(Of String, String)

    Public Function CreateFromTemplate(template As String) As String
        ' A Nothing template makes the condition Nothing, which is treated as false, so Nothing is
        ' returned. "See you ~NextAppointmentDate~" gets the date of the earliest upcoming
        ' appointment.
        If template?.Contains("~") Then
            If _mergeData Is Nothing Then
                _mergeData = GetNewMergeData()
            End If
            For Each field As String In FieldList
                template = template.Replace($"~{field}~", GetValue(field))
            Next
        End If
        Return template
    End Function

    Private Function GetValue(key As String) As String
        ' Keys are absent when their source was skipped, such as an empty PatientId or UserId.
        If Not _mergeData.ContainsKey(key) Then Return ""
        Return _mergeData(key)
    End Function

    Private Function GetNewMergeData() As Dictionary(Of String, String)
        Dim mergeData As New Dictionary(Of String, String)

        Dim patient As Patient = If(PatientId = Guid.Empty, Nothing, ObjectCrud(Of Patient).GetOneById(PatientId))
        If patient IsNot Nothing Then
            PatientFieldList.ForEach(Sub(f) mergeData.Add(f, GetField(f, patient)))
        End If

        ' Only a set AppointmentId adds the unprefixed Appointment keys; otherwise they merge as
        ' empty strings.
        Dim currentAppointment As Appointment = If(AppointmentId = Guid.Empty, Nothing, New Appointment(AppointmentId))
        If currentAppointment IsNot Nothing Then
            AddAppointment(mergeData, currentAppointment, "")
        End If

        ' The next two upcoming pending appointments, soonest first, skipping those with an empty
        ' type id or a type hidden from clients.
        Dim command As New SqlCommand("SELECT TOP(2) * FROM PatientsAppointments 
WHERE status = 'pending' 
AND date > GETDATE() 
AND PatientID = @PatientID
AND appointmenttypeid <> '00000000-0000-0000-0000-000000000000' 
AND (SELECT HideFromClient FROM AppointmentTypes WHERE AppointmentTypeID = PatientsAppointments.AppointmentTypeID) = 0
ORDER BY date")
        command.Parameters.AddWithValue("@PatientID", Me.PatientId)
        Dim dataTable As DataTable = DatabaseUtils.GetDataTable(command, False)
        ' With only one row, Next is filled and NextNext gets the defaults "NoAppointment",
        ' "Anytime", "NoDoctor" and "NoDoc".
        AddAppointment(mergeData, If(dataTable.Rows.Count > 0, New Appointment(dataTable.Rows(0)), Nothing), "Next")
        AddAppointment(mergeData, If(dataTable.Rows.Count > 1, New Appointment(dataTable.Rows(1)), Nothing), "NextNext")

        ' The most recent pending appointment already in the past; unlike the query above it does
        ' not check HideFromClient.
        command = New SqlCommand("select top(1) * from PatientsAppointments where status = 'pending' and date < getdate() and PatientID=@PatientID and appointmenttypeid <> '00000000-0000-0000-0000-000000000000' order by date desc")
        command.Parameters.AddWithValue("@PatientID", PatientId)
        Dim dataRow As DataRow = DatabaseUtils.GetDataRow(command)
        ' With no row the Missed keys are absent and merge as empty strings, not the defaults used
        ' for Next.
        If dataRow IsNot Nothing Then
            AddAppointment(mergeData, New Appointment(dataRow), "Missed")
        End If

        If Me.UserId <> Guid.Empty Then
            Dim user As New User(Me.UserId)
            mergeData.Add("UserName", user.Username)
            mergeData.Add("UserFullName", user.GetName)
        End If

        SiteFieldList.ForEach(Sub(f) mergeData.Add(f, GetField(f, Config.SystemSettings)))

        ' Latest adjustment for the patient, newest date first.
        Dim lastPatientAdjustment As PatientsAdjustment = ObjectCrud(Of PatientsAdjustment).GetOne($"PatientID = '{PatientId}'", "Date DESC")
        ' "Never" when the patient has no adjustment; otherwise the span from now back to that
        ' date is humanized.
        Dim humanTimeSinceLastAdjustment As String = If(lastPatientAdjustment Is Nothing, "Never", MyDateAndTime.HumanizeTimespan(lastPatientAdjustment.Date - Now))
        mergeData.Add("TimeSinceLastAdjustment", humanTimeSinceLastAdjustment)

        Return mergeData
    End Function

    ''' <summary>
    ''' Dictionary.Add throws on a repeated key, so each prefix may be used once per build; prefix
    ''' "" gives "AppointmentName".
    ''' </summary>
    Private Shared Sub AddAppointment(mergeData As Dictionary(Of String, String), appointment As Appointment, prefix As String)
        With mergeData
            .Add($"{prefix}AppointmentName", If(appointment Is Nothing, "NoAppointment", appointment.GetAppointmentName))
            .Add($"{prefix}AppointmentDate", If(appointment Is Nothing, "Anytime", appointment.Date.ToString("g")))
            .Add($"{prefix}AppointmentDoctor", If(appointment Is Nothing, "NoDoctor", appointment.DoctorName))
            .Add($"{prefix}AppointmentDoctorShort", If(appointment Is Nothing, "NoDoc", appointment.DoctorShortName))
        End With
    End Sub

    Private Shared Function GetField(fieldName As String, o As Object) As String
        ' CallByName reads the property late-bound, so a field name with no matching property
        ' fails at run time.
        Return Clean.CleanString(CallByName(o, fieldName, CallType.Get), "", False)
    End Function
End Class
