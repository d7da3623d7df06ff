Imports System.Diagnostics.Eventing.Reader
Imports DAL.MyDateAndTime

Namespace Models
<TableName("Tables")>
Public Class Table
    Inherits ObjectCrud(Of Table)

    Private Const TableName As String = "Tables"

    Public Property Active As Boolean
    Public Property ArrivalID As Guid
    Public Property Available As Boolean
    Public Property LastPatientID As Guid
    Public Property Location As String
    Public Property LoggedOnDoctorID As Guid
    Public Property Name As String
    Public Property PatientID As Guid
    Public Property PID As Integer
    Public Property TableID As Guid
    Public Property TickerTime As DateTime
    Public Property TableCallingToneID As Guid

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        TableID = Guid.NewGuid()
    End Sub

    Public Enum States
        NotAvailable
        AvailableAndInactive
        AvailableAndActive
        Loaded
    End Enum

    ''' <summary>
    ''' Order matters: an unavailable table is never Loaded, and a loaded table ignores Active.
    ''' </summary>
    Public Function GetState() As States
        If Not Available Then Return States.NotAvailable
        If PatientID <> Guid.Empty Then Return States.Loaded
        Return If(Active, States.AvailableAndActive, States.AvailableAndInactive)
    End Function

    Public Sub SetState(newState As States)
        Select Case newState
            Case States.NotAvailable
                Available = False
                Active = False
                ' Without a last patient, ReadyToCall skips the calling interval wait.
                LastPatientID = Nothing
                ' Only going unavailable logs the doctor off.
                LoggedOnDoctorID = Nothing
            Case States.AvailableAndInactive
                Available = True
                Active = False
                LastPatientID = Nothing
            ' LastPatientID is kept, so the calling interval still applies after reactivation.
            Case States.AvailableAndActive
                Available = True
                Active = True
        End Select
        ' Every state change unseats the current patient and arrival.
        RemovePatient()
    End Sub

    Public Sub RemovePatient()
        ArrivalID = Nothing
        PatientID = Nothing
    End Sub

    ''' <summary>
    ''' True if the table is ready for a patients to call to it.
    ''' False if a patient has recently been called to the table and it is not ready.
    ''' </summary>
    ''' <remarks>Each table is only ready for a new patient when a time interval has passed.</remarks>
    Public Function ReadyToCall() As Boolean
        If GetState() <> States.AvailableAndActive Then Return False
        If LastPatientID = Guid.Empty Then Return True  ' Newly started table ready for patients  
        Dim ss = SystemSettings.GetCachedSystemSettings(10)
        Dim serverTime = GetServerTime()
        ' CallingInterval is in seconds. With 30 at 10:00:00, the last unload must be before
        ' 09:59:30.
        Dim from = serverTime.AddSeconds(-ss.CallingInterval)
        Dim unloadedTime = GetUnloadedTime()
        Return unloadedTime < from ' Moves back to top of list (due to existing sort order)
    End Function

    Private Function GetUnloadedTime() As Date
        ' LastPatientID is read from the saved row, not this object, so unsaved changes to it are
        ' not seen here.
        Dim sql = $"select top(1) UnLoadedTime from arrivals 
                where UnloadedTime is not null and PatientID = (select LastPatientID from tables where TableID = '{TableID}')
                order by UnloadedTime desc"
        Return ExecuteScalarAsDate(sql)
    End Function

    Public Sub SetAndSavePid()
        PID = Process.GetCurrentProcess.Id
        Save(True)
    End Sub

    Public Function IsSamePid() As Boolean
        If PID <> 0 Then
            ' A stored PID counts only if a live process with that id has "Ixmenex" in its name.
            Dim same = (From p In Process.GetProcesses Where p.Id = PID AndAlso p.ProcessName.Contains("Ixmenex")).Any
            If Not same Then
                ' A PID whose process is gone is cleared and saved at once.
                PID = 0
                Save(True)
                Return False
            End If
        End If
        ' True only when this process recorded itself as the table's PID.
        Return PID = Process.GetCurrentProcess.Id
    End Function

    Public Function GetTableCallingToneFileName() As String
        Dim tct = ObjectCrud(Of TableCallingTone).GetOneById(TableCallingToneID)
        ' Nothing when no tone is set or none is found.
        Return tct?.GetFilename
    End Function

    Private Shared ReadOnly _cache As New Crud.Cache(Of Table)
    Public Shared Function GetCachedTable(id As Guid, Optional maxAgeSec As Integer = 10) As Table
        ' The returned table may be up to maxAgeSec seconds old.
        Return _cache.GetObject(id, maxAgeSec, True).Value
    End Function

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of Table)(dt, TableName)
    End Sub

End Class

End Namespace
