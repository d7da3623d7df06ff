Namespace Models
<TableName("Arrivals")>
Public Class Arrival
    Inherits ObjectCrud(Of Arrival)

    Private Const TableName As String = "Arrivals"
    Public Enum States
        InHotseats
        InArrivalStops
        Calling
        OnTable
        Completed
    End Enum

    Shared ReadOnly _cache As New Cache(Of Arrival)
    Public Property AppointmentTypeID As Guid
    Public Property ArrivalID As Guid
    Public Property ArrivalTime As DateTime
    Public Property CallCount As Integer
    Public Property Called As Boolean
    Public Property CalledTime As DateTime
    Public Property Calling As Boolean
    Public Property CallOrder As DateTime
    Public Property DOB As DateTime
    Public Property FamilyLoginTableID As Guid
    Public Property LoadedTime As DateTime
    Public Property ParentID As Guid
    Public Property PatientID As Guid
    Public Property PatientsAppointmentID As Guid
    Public Property PriorityQueue As Boolean
    Public Property ReasonForDepartureStop As String
    Public Property ReasonForStop As String
    Public Property StopOnDeparture As Boolean
    Public Property Stopped As Boolean
    Public Property TableID As Guid
    Public Property Unloaded As Boolean
    Public Property UnLoadedTime As DateTime

    Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub
    Sub New()
        MyBase.New(TableName)
        ArrivalID = Guid.NewGuid
        ArrivalTime = MyDateAndTime.GetServerTime()
        ' New arrivals are ordered by arrival time until CallOrder is changed, because state lists
        ' sort on CallOrder.
        CallOrder = ArrivalTime
    End Sub


    ''' <summary>
    ''' Set the state for the web
    ''' </summary>
    ''' <param name="state">The State</param>
    Sub SetState(state As States)
        ' All four flags are cleared first, so only the flag for the new state stays set and
        ' GetState reads it back.
        Stopped = False
        Calling = False
        Called = False
        Unloaded = False
        Select Case state
            Case States.InHotseats
                ' Only the waiting states drop the table. Calling and OnTable keep the TableID
                ' already assigned.
                TableID = Nothing
            Case States.InArrivalStops
                TableID = Nothing
                Stopped = True
            Case States.Calling
                Calling = True
                ' Entering Calling resets the count to 1, whatever it was before.
                CallCount = 1
                CalledTime = MyDateAndTime.GetServerTime()
            Case States.OnTable
                Called = True
                LoadedTime = MyDateAndTime.GetServerTime()
            Case States.Completed
                Unloaded = True
                UnLoadedTime = MyDateAndTime.GetServerTime()
        End Select
    End Sub

    ''' <summary>
    ''' Get the state of this item
    ''' </summary>
    Function GetState() As States
        ' Checked in this order, so a record with several flags set reads as the first match. For
        ' example, Stopped plus Calling reads as InArrivalStops.
        If Stopped Then Return States.InArrivalStops
        If Calling Then Return States.Calling
        If Called Then Return States.OnTable
        If Unloaded Then Return States.Completed
        Return States.InHotseats
    End Function

    ''' <summary>
    ''' Get a list of items given a state
    ''' </summary>
    ''' <param name="state">The state</param>
    Shared Function GetListFromState(state As States) As List(Of Arrival)
        Dim searchClause As String = ""
        Select Case state
            Case States.InHotseats
                ' These clauses must match the predicates in FilterList, so that database lists
                ' and in-memory filtering agree.
                searchClause = "Unloaded = 0 AND Stopped = 0 AND Calling = 0 AND Called = 0"
            Case States.InArrivalStops
                searchClause = "Unloaded = 0 AND Stopped = 1"
            Case States.Calling
                searchClause = "Unloaded = 0 AND Calling = 1"
            Case States.OnTable
                searchClause = "Unloaded = 0 AND Called = 1"
            Case States.Completed
                searchClause = "Unloaded = 1"
        End Select

        Return GetList(searchClause, "CallOrder")
    End Function

    Shared Function FilterList(arrivals As List(Of Arrival), state As States) As List(Of Arrival)
        Select Case state
            Case States.InHotseats
                Return arrivals.Where(Function(a) Not a.Unloaded AndAlso Not a.Stopped AndAlso Not a.Calling AndAlso Not a.Called).ToList
            Case States.InArrivalStops
                Return arrivals.Where(Function(a) Not a.Unloaded AndAlso a.Stopped).ToList
            Case States.Calling
                Return arrivals.Where(Function(a) Not a.Unloaded AndAlso a.Calling).ToList
            Case States.OnTable
                Return arrivals.Where(Function(a) Not a.Unloaded AndAlso a.Called).ToList
            Case States.Completed
                Return arrivals.Where(Function(a) a.Unloaded).ToList
        End Select
        ' Reached only for a value outside the enum, and gives an empty list.
        Return New List(Of Arrival)
    End Function

    Shared Function GetCachedArrival(id As Guid, Optional maxAgeSec As Integer = 10) As Arrival
        Return _cache.GetObject(id, maxAgeSec, True).Value
    End Function

    ''' <summary>
    ''' Write the changes from the user back to the database
    ''' </summary>
    Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of Arrival)(dt, TableName)
    End Sub

    ''' <summary>
    ''' Generic method to add a departure stop reason
    ''' </summary>
    ''' <param name="message">The reason for the departure stop</param>
    Sub AddDepartureStopReason(message As String)
        ' A null or blank list becomes "" before appending to it.
        ReasonForDepartureStop = If(String.IsNullOrWhiteSpace(ReasonForDepartureStop), "", ReasonForDepartureStop)
        StringProcessing.AddStringToDelimtedList(message, ReasonForDepartureStop, ";", 200)
        ' The flag follows the list, so it is only set when some reason text remains. The record
        ' is saved at once.
        StopOnDeparture = Not String.IsNullOrWhiteSpace(ReasonForDepartureStop)
        Save()
    End Sub

    ''' <summary>
    ''' Check to see if an arrival is a family member and adjust on parent
    ''' </summary>
    Function IsFamilyMemberInArrivalsWithAdjustOnParent() As Boolean
        ' Counts patients under the same ParentID who have an active arrival, which can include
        ' this arrival's own patient.
        Dim sqlCheck As String = $"SELECT COUNT(*) FROM Patients WHERE ParentID = '{ParentID}' AND AdjustOnParent = 1 AND PatientID IN (SELECT PatientID FROM Arrivals WHERE Unloaded = 0)"
        Dim joinedCount As Integer = DatabaseUtils.ExecuteScalarAsInteger(sqlCheck)
        Return joinedCount > 0
    End Function

    ''' <summary>
    ''' Get the appointment type
    ''' </summary>
    Function AppointmentType() As AppointmentType
        Return Models.AppointmentType.GetCachedAppointmentType(AppointmentTypeID, 10)
    End Function

    Function Patient() As Patient
        Return Models.Patient.GetCachedPatient(PatientID, 10)
    End Function

    ''' <summary>
    ''' Because there can be more than one reasons added, each calling point is therefore responsible for checking whether a reason should be added or removed.
    ''' This method therefore supports creating a reason if it does not already exist
    ''' </summary>
    ''' <param name="patientId">Patient ID</param>
    ''' <param name="message">Reason message to add</param>
    ''' <param name="allowDuplicates">Whether to allow duplicate messages (therefore saving more than one stop)</param>
    Shared Sub CreateDepartureStop(patientId As Guid, message As String, Optional allowDuplicates As Boolean = False)
        Dim foundPatient = ObjectCrud(Of Patient).GetOne($"PatientID = '{patientId}'", Nothing)

        CreateDepartureStop(foundPatient, message, allowDuplicates)
    End Sub

    ''' <summary>
    ''' Because there can be more than one reasons added, each calling point is therefore responsible for checking whether a reason should be added or removed.
    ''' This method therefore supports creating a reason if it does not already exist
    ''' </summary>
    ''' <param name="patient">Patient Object</param>
    ''' <param name="message">Reason message to add</param>
    ''' <param name="allowDuplicates">Whether to allow duplicate messages (therefore saving more than one stop)</param>
    Shared Sub CreateDepartureStop(patient As Patient, message As String, Optional allowDuplicates As Boolean = False)

        ' The message is trimmed to 200 before the duplicate check, so it is compared in the same
        ' form as the stored text.
        Dim messageClean = StringProcessing.MyTrim(message, 200, False, True)
        Dim existingArrival As Arrival

        If Not allowDuplicates Then
            Dim messageToSql = DatabaseUtils.CleanApostrophes(messageClean)

            ' Only because a stop exists with this message text does not mean it is for the SAME patient
            existingArrival = GetOne($"PatientID = '{patient.PatientID}' AND ReasonForDepartureStop = '{messageToSql}' AND StopOnDeparture = 1", Nothing)

            If existingArrival IsNot Nothing Then Return
        End If

        ' If we got here, we need to add it
        Dim newArrival As New Arrival() With {
            .PatientID = patient.PatientID,
            .ParentID = patient.ParentID,
            .DOB = patient.DOB
        }

        ' The stop is carried on a record that is already Completed, so it stays out of the
        ' waiting, calling and table lists.
        newArrival.SetState(States.Completed)
        ' Unloading is set to the arrival time, so this record has zero duration.
        newArrival.UnLoadedTime = newArrival.ArrivalTime
        newArrival.StopOnDeparture = True
        newArrival.ReasonForDepartureStop = messageClean
        newArrival.Save()
    End Sub

    Shared Sub RemoveDepartureStopsByPrefix(patientId As Guid, reasonPrefix As String)

        Dim cleanPrefix = DatabaseUtils.CleanApostrophes(reasonPrefix)
        ' Only because a stop exists with this message text does not mean it is for the SAME patient
        Dim existingArrivals = GetList($"PatientID = '{patientId}' AND StopOnDeparture = 1 AND ReasonForDepartureStop LIKE '{cleanPrefix}%'", Nothing)

        For Each existingArrival In existingArrivals
            existingArrival.StopOnDeparture = False
            ' The entire reason text is cleared, including any other reasons stored with the
            ' matching one.
            existingArrival.ReasonForDepartureStop = ""
            existingArrival.Save()
        Next
    End Sub
End Class
End Namespace
