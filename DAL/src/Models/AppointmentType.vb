' Represents a row of the AppointmentTypes table and inherits its loading and saving from
' ObjectCrud. An instance is built from an existing record, or created new with a fresh ID and
' default flags. Shared lookups read through a short-lived cache. They prefer a type flagged as an
' adjustment and otherwise fall back to the active type with the most appointments. The type's
' sound file is cached under its ID and ModifiedUtc.
Namespace Models
<TableName("AppointmentTypes")>
Public Class AppointmentType
    Inherits ObjectCrud(Of AppointmentType)

    Const TableName = "AppointmentTypes"

    Property Adjust As Boolean
    Property AllowMAPickup As Boolean
    Property AppointmentName As String
    Property AppointmentTypeID As Guid
    Property ArrivalText As String
    Property ArrivalVoiceText As String
    Property AutoLogin As Boolean
    Property CallSilently As Boolean
    Property CheckoutCanBook As Boolean
    Property CheckpointID As Guid
    Property ExpertID As Guid
    Property FlagDoctor As Boolean
    Property GiveReminder As Boolean
    Property HideFromClient As Boolean
    Property Inactive As Boolean
    Property InvoiceOnArrival As Boolean
    Property InvokeExpert As Boolean
    Property IsAdjustment As Boolean
    Property IsExamination As Boolean
    Property KeepAfterReMAPDefault As Boolean
    Property KeepWithPreferredDC As Boolean
    Property ModifiedUtc As Date
    Property NonProgramAppointment As Boolean
    Property OldSystemId As String
    Property ProductID As Guid
    Property ReservedTimes As Boolean
    Property StopOnArrival As Boolean
    Property StopOnDeparture As Boolean
    Property SystemEntry As Boolean
    Property TableID As Guid
    Property TCATime As Double
    Property TextColour As Integer

    ''' <summary>
    ''' Takes its ID and values from the supplied record; only the parameterless constructor
    ''' generates a new ID.
    ''' </summary>
    Sub New(idDrXml As Object)
        MyBase.New(idDrXml, TableName)
    End Sub

    Sub New()
        MyBase.New(TableName)
        ' A fresh GUID gives each newly created type its own key before it is first saved.
        AppointmentTypeID = Guid.NewGuid()
        TextColour = -12582848
        Adjust = True
        GiveReminder = True
    End Sub


    Public Function GetSoundFilename() As String
        Return FileUtils.GetCacheFilename(ModifiedUtc, FileUtils.KeyRoots.SoundsAppointmentTypes, AppointmentTypeID, ".wav")
    End Function

    Public Sub AddSoundFileToCache(filename As String)
        FileUtils.AddFileToCache(filename, True, FileUtils.KeyRoots.SoundsAppointmentTypes, AppointmentTypeID, ".wav")
    End Sub

    Private Shared ReadOnly _cache As New Cache(Of AppointmentType)
    ''' <summary>
    ''' maxAgeSec, 10 by default, is passed to the shared cache as the allowed age of a cached
    ''' entry.
    ''' </summary>
    Public Shared Function GetCachedAppointmentType(id As Guid, Optional maxAgeSec As Integer = 10) As AppointmentType
        Return _cache.GetObject(id, maxAgeSec, True).Value
    End Function

    Public Shared Function GetAdjustmentType() As AppointmentType
        ' When no row has IsAdjustment set, the most-used type is returned in its place.
        Dim t = GetOne("IsAdjustment = 1", Nothing)
        If t IsNot Nothing Then
            Return t
        Else
            Return GetMostUsed()
        End If
    End Function

    Public Shared Function GetMostUsed() As AppointmentType
        '- Gets the AppointmentType ID
        '- Counts appointments
        '- Order the result by count(*)
        Dim sqlStatement =
            "select top(1) at.AppointmentTypeID from AppointmentTypes at
                        inner join PatientsAppointments pa on pa.AppointmentTypeID = at.AppointmentTypeID
                        where Inactive = 0
                        group by at.AppointmentTypeID
                        order by count(*) desc"
        ' Inactive types are excluded, and the inner join drops types with no appointments. For
        ' example, active types with 5 and 3 appointments yield the one with 5.
        Dim id As Guid = DatabaseUtils.ExecuteScalarAsGuid(sqlStatement)
        Return GetOneById(id)
    End Function
    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ' Writes the table's edited rows back through ChangeSet, using this class's table name.
        ChangeSet.SaveDataTableChanges(Of AppointmentType)(dt, TableName)
    End Sub

End Class
End Namespace
