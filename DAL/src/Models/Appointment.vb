' Appointment is a record in the PatientsAppointments table, with lookups for its type, patient,
' doctor, care program detail and arrival. Status is stored as text, but reading it goes through
' GetStatusAsString. That method turns a stored Pending into Missed, Arrived or On Table depending
' on the arrival row and the clock. GetStatus, StatusIs, StatusIn and StatusColour all build on
' that derived value, so they can differ from the raw Status field. RollBack and RollBackAsync
' undo a fulfilment: they reset the status, delete the arrival and cancel unpaid billing rows, in
' that order.
Imports System.Drawing

Namespace Models
    <TableName("PatientsAppointments")>
    Public Class Appointment
        Inherits ObjectCrud(Of Appointment)

        Private Const TableName As String = "PatientsAppointments"
        Public Property AppointmentTypeID As Guid
        Public Property CareProgramDetailID As Guid
        Public Property Confirmed As Boolean
        Public Property CreatedByUserID As Guid
        Public Property CreatedDate As Date
        Public Property [Date] As Date
        Public Property DayID As Guid
        Public Property DoctorID As Guid
        Public Property DocumentTemplateID As Guid
        Public Property FollowUpInitiated As Boolean
        Public Property KeepWithReMAP As Boolean
        Public Property MicroTicID As Guid
        Public Property ModifiedByUserID As Guid
        Public Property ModifiedDate As Date
        Public Property NonProgramAppointment As Boolean
        Public Property Note As String
        Public Property OSA As Boolean
        Public Property ParentID As Guid
        Public Property PatientID As Guid
        Public Property PatientsAppointmentID As Guid
        Public Property PatientsCareProgramID As Guid
        Public Property Status As String
        Public Property RendavioChanged As Boolean
        Public Property RendavioClientId As String
        Public Property RendavioHash As Long

        Public Sub New(drOrId As Object)
            MyBase.New(drOrId, TableName)
        End Sub

        ''' <summary>
        ''' A new appointment gets a fresh PatientsAppointmentID, the server time as CreatedDate and
        ''' the current user as creator. It starts flagged as a non-program appointment.
        ''' </summary>
        Public Sub New()
            MyBase.New(TableName)
            Me.PatientsAppointmentID = Guid.NewGuid()
            Me.CreatedDate = MyDateAndTime.GetServerTime()
            Me.CreatedByUserID = Properties.CurrentUserId
            Me.NonProgramAppointment = True
        End Sub

        Public Function GetAppointmentName() As String
            Dim sql As String = String.Format("Select AppointmentName from AppointmentTypes where AppointmentTypeID = '{0}'", Me.AppointmentTypeID)
            Return DatabaseUtils.ExecuteScalarAsString(sql, 0)
        End Function

        Public Function IsPast() As Boolean
            Dim ss As SystemSettings = SystemSettings.GetCachedSystemSettings(10)
            ' The appointment counts as past only once its start plus AppBookInterval minutes has
            ' gone by. For example, a 09:00 booking with an interval of 15 becomes past after
            ' 09:15.
            Return Me.Date.AddMinutes(ss.AppBookInterval) < Now
        End Function

        Public Function AppointmentType() As AppointmentType
            ' An empty AppointmentTypeID skips the cache lookup and yields Nothing, which
            ' AppointmentName and TextColour treat as a plain note.
            If Me.AppointmentTypeID = Guid.Empty Then Return Nothing
            Return Models.AppointmentType.GetCachedAppointmentType(Me.AppointmentTypeID, 10)
        End Function

        Public Function AppointmentName() As String
            Dim apt As AppointmentType = Me.AppointmentType
            If apt Is Nothing Then Return "Note"
            Return apt.AppointmentName
        End Function

        Public Function Patient() As Patient
            If Me.PatientID = Guid.Empty Then Return Nothing
            Return Models.Patient.GetCachedPatient(Me.PatientID, 10)
        End Function

        Public Function PatientName() As String
            Dim p As Patient = Me.Patient
            If p Is Nothing Then Return ""
            Return p.FullName()
        End Function

        Public Function Doctor() As User
            If Me.DoctorID = Guid.Empty Then Return Nothing
            Return User.GetCachedUser(Me.DoctorID, 30)
        End Function

        Public Function DoctorName() As String
            Dim d As User = Me.Doctor()
            If d Is Nothing Then Return ""
            Return d.GetName()
        End Function
        Public Function DoctorShortName() As String
            Dim d As User = Me.Doctor()
            If d Is Nothing Then Return ""
            Return d.GetShortName()
        End Function

        Public Function CareProgramDetail() As CareProgramDetail
            ' Unlike the other lookups, there is no Guid.Empty guard here, so an empty
            ' CareProgramDetailID still goes to the cached lookup.
            Return Models.CareProgramDetail.GetCachedCareProgramDetail(Me.CareProgramDetailID, 10)
        End Function

        ''' <summary>
        ''' Only a found arrival is cached. A missing arrival is queried again on every call, and a
        ''' cached one is kept until RollBack deletes it.
        ''' </summary>
        Private _arrival As Arrival
        Public Function GetArrival() As Arrival
            If _arrival Is Nothing Then
                _arrival = ObjectCrud(Of Arrival).GetOne($"PatientsAppointmentID = '{Me.PatientsAppointmentID}'", Nothing)
            End If
            Return _arrival
        End Function

        ''' <summary>
        ''' Shares _arrival with GetArrival, so an arrival found by either method is reused by both.
        ''' </summary>
        Public Async Function GetArrivalAsync() As Task(Of Arrival)
            If _arrival Is Nothing Then
                _arrival = Await ObjectCrud(Of Arrival).GetOneAsync($"PatientsAppointmentID = '{Me.PatientsAppointmentID}'", Nothing)
            End If
            Return _arrival
        End Function

        ''' <summary>
        ''' DayID is looked up by the English weekday name from DayOfWeek, for example "Monday". A
        ''' Days table whose Day values do not match those names throws KeyNotFoundException here.
        ''' </summary>
        Public Sub SetDate(newDate As Date)
            InitDays()
            Me.Date = newDate
            Me.DayID = _days(newDate.DayOfWeek.ToString)
        End Sub

        ''' <summary>
        ''' Shared by all instances and loaded once per process on first use. Later changes to the
        ''' Days table are not seen. A duplicate Day value makes Dictionary.Add throw during
        ''' loading.
        ''' </summary>
        Private Shared _days As Dictionary(Of String, Guid)
        Private Sub InitDays()
            If _days IsNot Nothing Then Return
            _days = New Dictionary(Of String, Guid)
            Dim dt As DataTable = DatabaseUtils.GetDataTable("SELECT * FROM Days", False, False, Nothing)
            For Each row In dt.Rows
                _days.Add(row("Day"), row("DayID"))
            Next
        End Sub

        Public Sub AppendNote(newNote As String)
            Me.Note = StringProcessing.MyAppend(Me.Note, newNote, "; ", 512)
        End Sub

        ''' <summary>
        ''' Saves immediately, so the status change is persisted as soon as this returns.
        ''' </summary>
        Public Sub MakeFulfilled()
            SetStatus(Statuses.Fulfilled)
            Save(True)
        End Sub

        ''' <summary>
        ''' The status is saved before the arrival and billing rows are removed. Clearing _arrival
        ''' after the delete stops GetStatusAsString from still seeing the deleted arrival.
        ''' </summary>
        Public Sub RollBack()
            SetStatus(Statuses.Pending)
            Save(True)
            ' Delete any arrival
            Dim arrival As Arrival = Me.GetArrival()
            If arrival IsNot Nothing Then
                arrival.Delete()
                _arrival = Nothing
            End If

            ' Cancel any pending needsToPay
            Dim sql As String =
                "UPDATE NeedsToPay" &
                " SET Status = 'Deleted'" &
                " WHERE Status NOT IN ('Success', 'Deleted')" &
                " AND NeedsToPayID IN" &
                " (SELECT NeedsToPayID FROM Ledgers" &
                $" WHERE PaidAmount = 0 AND PatientsAppointmentID = '{Me.PatientsAppointmentID}' AND NeedsToPayID IS NOT NULL)"
            ' Must run before the Ledgers delete below, because it finds the NeedsToPay rows
            ' through this appointment's unpaid ledger rows. Once those rows are gone, nothing
            ' would match. NeedsToPay rows already in Success or Deleted are left alone.
            DatabaseUtils.ExecuteNonQuery(sql, 30, False)

            sql =
                $"DELETE FROM Ledgers WHERE PaidAmount = 0 AND PatientsAppointmentID = '{Me.PatientsAppointmentID}'"
            ' Only ledger rows with PaidAmount = 0 are removed, so any recorded payment for the
            ' appointment survives the rollback.
            DatabaseUtils.ExecuteNonQuery(sql, 30, False)

        End Sub

        ''' <summary>
        ''' Follows the same order as RollBack; only the arrival lookup and the two SQL statements
        ''' are awaited.
        ''' </summary>
        Public Async Function RollBackAsync() As Task
            SetStatus(Statuses.Pending)
            Save(True)
            ' Delete any arrival
            Dim arrival As Arrival = Await Me.GetArrivalAsync()
            If arrival IsNot Nothing Then
                arrival.Delete()
                _arrival = Nothing
            End If

            ' Cancel any pending needsToPay
            Dim sql As String =
                "UPDATE NeedsToPay" &
                " SET Status = 'Deleted'" &
                " WHERE Status NOT IN ('Success', 'Deleted')" &
                " AND NeedsToPayID IN" &
                " (SELECT NeedsToPayID FROM Ledgers" &
                $" WHERE PaidAmount = 0 AND PatientsAppointmentID = '{Me.PatientsAppointmentID}' AND NeedsToPayID IS NOT NULL)"
            Await DatabaseUtils.ExecuteNonQueryAsync(sql, 30, False)

            sql =
                $"DELETE FROM Ledgers WHERE PaidAmount = 0 AND PatientsAppointmentID = '{Me.PatientsAppointmentID}'"
            Await DatabaseUtils.ExecuteNonQueryAsync(sql, 30, False)
        End Function

        ''' <summary>
        ''' The two Missed variants are stored with spaces so that CleanStatusString and
        ''' StatusAsEnum can map them back. Every other value is stored under its enum name.
        ''' </summary>
        Public Sub SetStatus(newStatus As Statuses)
            Select Case newStatus
                Case Statuses.MissedAndCancelled
                    Status = "Missed and Cancelled"
                Case Statuses.MissedAndRescheduled
                    Status = "Missed and Rescheduled"
                Case Else
                    Status = newStatus.ToString
            End Select

        End Sub

        ''' <summary>
        ''' This compares against the derived status, so StatusIs(Statuses.Pending) is False for a
        ''' stored Pending appointment that has an arrival or is already past.
        ''' </summary>
        Public Function StatusIs(testStatus As Statuses) As Boolean
            Return testStatus = Me.GetStatus
        End Function

        Public Function StatusIn(statuses As List(Of Statuses)) As Boolean
            ' A Nothing list is treated as matching no status rather than throwing.
            If statuses Is Nothing Then Return False
            Dim currentStatus As Statuses = Me.GetStatus
            Return statuses.Contains(currentStatus)
        End Function

        Public Function GetStatusAsString() As String
            Dim rv As String = CleanStatusString(Me.Status)
            ' Only Pending is refined. An appointment with no arrival becomes Missed once IsPast
            ' holds, and stays Pending before then. With an arrival, its Called flag picks On
            ' Table over Arrived. Any other stored status is returned as cleaned.
            If rv = "Pending" Then
                If Me.GetArrival Is Nothing Then
                    If Me.IsPast Then
                        Return "Missed"
                    End If
                Else
                    If Me.GetArrival.Called Then
                        Return "On Table"
                    Else
                        Return "Arrived"
                    End If
                End If
            End If
            Return rv
        End Function

        Private Shared Function CleanStatusString(s As String) As String
            ' A blank or missing stored status is read as Pending, so newly created rows with no
            ' status behave as pending.
            If String.IsNullOrWhiteSpace(s) Then Return "Pending"
            ' The match ignores case and surrounding spaces, so " MISSED AND CANCELLED " cleans to
            ' "Missed and Cancelled".
            Select Case s.Trim.ToLower
                Case "missed and cancelled"
                    Return "Missed and Cancelled"
                Case "missed and rescheduled"
                    Return "Missed and Rescheduled"
                Case "pending"
                    Return "Pending"
                Case Else
                    Return StringProcessing.Capitalize(s.Trim)
            End Select
        End Function

        Public Function GetStatus() As Statuses
            Dim s As String = Me.GetStatusAsString
            Return StatusAsEnum(s)
        End Function

        Public Shared Function StatusAsEnum(s As String) As Statuses
            ' Strings with spaces are mapped by hand. Everything else goes to Enum.Parse, which is
            ' case-sensitive here and throws ArgumentException for any name not in Statuses.
            Select Case s
                Case "Missed and Cancelled"
                    Return Statuses.MissedAndCancelled
                Case "Missed and Rescheduled"
                    Return Statuses.MissedAndRescheduled
                Case "On Table"
                    Return Statuses.OnTable
                Case Else
                    Return [Enum].Parse(GetType(Statuses), s)
            End Select

        End Function

        ''' <summary>
        ''' Works only on the string, without consulting the arrival or the clock. A stored
        ''' "pending" always gives Bisque, while StatusColour on the same appointment may give
        ''' OrangeRed or CornflowerBlue.
        ''' </summary>
        Public Shared Function StatusToColour(s As String) As Color
            Dim rv As String = CleanStatusString(s)
            Dim ss As Statuses = StatusAsEnum(rv)
            Return StatusToColour(ss)
        End Function

        Public Shared Sub SaveDataTableChanges(dt As DataTable)
            ChangeSet.SaveDataTableChanges(Of Appointment)(dt, TableName)
        End Sub

        ''' <summary>
        ''' ROW_NUMBER restarts for each PatientID in date order, so rn = 1 keeps each patient's
        ''' earliest future pending appointment. A patient with bookings on two future dates is
        ''' listed once, with the earlier one. Rows with an empty type or a type hidden from clients
        ''' are excluded before numbering.
        ''' </summary>
        Private Const SqlNextAppointments As String = "
WITH cte AS
(
   SELECT *, ROW_NUMBER() OVER (PARTITION BY PatientID ORDER BY Date ASC) AS rn
   FROM PatientsAppointments 
   WHERE Status = 'Pending' AND Date > GETDATE() AND AppointmentTypeID <> '00000000-0000-0000-0000-000000000000'
   AND (SELECT HideFromClient FROM AppointmentTypes WHERE AppointmentTypeID = PatientsAppointments.AppointmentTypeID) = 0
)
SELECT *
FROM cte
WHERE rn = 1"


        Public Shared Function GetNextAppointments() As List(Of Appointment)
            Dim dt As DataTable = DatabaseUtils.GetDataTable(SqlNextAppointments, False, False, Nothing)
            Return DatabaseUtils.TableToList(Of Appointment)(dt)
        End Function

        Public Shared Function GetPendingForDoctorInRange(doctorId As Guid, fromDt As Date, toDt As Date?) As List(Of Appointment)
            ' Both bounds are inclusive and written as yyyy-MM-dd HH:mm:ss text. A toDt of Nothing
            ' leaves the range open-ended. Results are ordered by [Date].
            Dim wh = $"DoctorID = '{doctorId}' AND Status = 'Pending' AND [Date] >= '{fromDt:yyyy-MM-dd HH:mm:ss}'"
            If toDt.HasValue Then
                wh &= $" AND [Date] <= '{toDt.Value:yyyy-MM-dd HH:mm:ss}'"
            End If
            Return GetList(wh, "[Date]")
        End Function


        Public Function StatusColour() As Color
            Return StatusToColour(Me.GetStatus)
        End Function

        ''' <summary>
        ''' OnTable and Arrived are never stored by the derivation in GetStatusAsString; they only
        ''' come out of it for stored Pending rows.
        ''' </summary>
        Public Enum Statuses
            Cancelled
            Pending
            Fulfilled
            Missed
            MissedAndCancelled
            MissedAndRescheduled
            Rescheduled
            OnTable
            Arrived
        End Enum

        Private Shared Function StatusToColour(s As Statuses) As Color
            Select Case s
                Case Statuses.Cancelled
                    Return Color.MediumPurple
                Case Statuses.Pending
                    Return Color.Bisque
                Case Statuses.Fulfilled
                    Return Color.LightGreen
                ' All three missed variants share one colour. Rescheduled and Arrived also share
                ' CornflowerBlue, so colour alone does not tell them apart.
                Case Statuses.Missed,
                    Statuses.MissedAndCancelled,
                    Statuses.MissedAndRescheduled
                    Return Color.OrangeRed
                Case Statuses.Rescheduled
                    Return Color.CornflowerBlue
                Case Statuses.OnTable
                    Return Color.Orange
                Case Statuses.Arrived
                    Return Color.CornflowerBlue
                Case Else
                    Return SystemColors.ControlLight
            End Select
        End Function


        Public Function TextColour() As Color
            Dim apt As AppointmentType = Me.AppointmentType
            If apt Is Nothing Then Return SystemColors.ControlText
            Return NumberToColour(apt.TextColour)
        End Function

        ''' <summary>
        ''' The integer is read as packed 32-bit ARGB, with alpha in the top byte. For example, 255
        ''' gives alpha 0 and blue 255, a fully transparent colour, while -16777216 gives opaque
        ''' black.
        ''' </summary>
        Public Shared Function NumberToColour(attc As Integer) As Color
            Return Color.FromArgb(attc)
        End Function


    End Class

End Namespace
