' Represents one row of the CallingQueue table: an event tied to an arrival, table, patient and
' user, with a processed flag. The event is stored as text and converted to and from the CQEvents
' enum by SetEvent and GetEvent. WriteToQueue is the shared way to add events. For a few table and
' call events it returns an existing unprocessed row of the same kind instead of inserting
' another; otherwise it inserts a row and reads back its identity.
Imports System.Data.SqlClient
Imports DAL.Models
Imports Newtonsoft.Json

Namespace Models
<TableName("CallingQueue")>
Public Class CallingQueueItem
	Inherits ObjectCrud(Of CallingQueueItem)
	''' <summary>
	''' Used by both constructors and by SaveDataTableChanges; it matches the TableName attribute on
	''' the class.
	''' </summary>
	Private Const TableName As String = "CallingQueue"
	Public Property ArrivalID As Guid

	Public Property CallingQueueID As Integer

	''' <summary>
	''' Holds the enum member's name, so the column stores text such as "MoveUp" rather than a
	''' number.
	''' </summary>
	Public Property [Event] As String

	Public Property Note As String

	Public Property PatientID As Guid

	Public Property Processed As Boolean

	Public Property ProcessedTime As DateTime

	Public Property TableID As Guid

	Public Property Timestamp As DateTime

	Public Property UserID As Guid
	''' <summary>
	''' Member names are what gets written into Event, so renaming a member makes GetEvent report
	''' existing rows with the old name as Unknown.
	''' </summary>
	Public Enum CQEvents
		MakeTableAvailable
		MakeTableUnAvailable
		ActivateTable
		InActivateTable
		MoveUp
		MoveDown
		MoveToPriorityQueue
		MoveFromPriorityQueue
		StopArrival
		UnStopArrival
		UnStopDeparture
		ClearTable
		Skip
		MakeFulfilled
		Adjust
		ManualAdjust
		Adjusted
		AdjustCancel
		AddReasonToDepartureStop
		OrderFamily
		AdjustWithFamily
		RemoveDepartureStopReason
		Unknown
		[Call]
	End Enum

	Public Sub SetEvent(evt As CQEvents)
		[Event] = evt.ToString()
	End Sub

	''' <summary>
	''' Parsing ignores case. TryParse also accepts digit strings, so "99" parses to an undefined
	''' value; the IsDefined check turns that into Unknown, just as it does for null or unrecognised
	''' text.
	''' </summary>
	Public Function GetEvent() As CQEvents
		Dim evt As CQEvents
		Dim success = [Enum].TryParse([Event], True, evt)
		If Not success Then Return CQEvents.Unknown
		If Not [Enum].IsDefined(GetType(CQEvents), evt) Then Return CQEvents.Unknown
		Return evt
	End Function

	Public Sub New(ByVal drOrId As Object)
		MyBase.New(drOrId, TableName)
	End Sub

	''' <summary>
	''' Processed starts False so a new item enters the queue unprocessed.
	''' </summary>
	Public Sub New() 'Default constructor
		MyBase.New(TableName)
		Processed = False
	End Sub

	''' <summary>
	''' Json.NET writes the public properties, so Event appears as its text name.
	''' </summary>
	Public Function ToJson() As String
		Return JsonConvert.SerializeObject(Me)
	End Function

	''' <summary>
	''' Optional Guid arguments default to Guid.Empty, and DoctorID is stored as UserID. For the
	''' five events in significantEvents, an unprocessed row with the same Event is returned
	''' unchanged, whatever its patient, table or arrival, so repeated requests collapse into one
	''' pending item. Every other event inserts a new row.
	''' </summary>
	Public Shared Function WriteToQueue(CQEvent As CQEvents, Optional PatientID As Guid = Nothing, Optional ArrivalID As Guid = Nothing, Optional TableID As Guid = Nothing, Optional DoctorID As Guid = Nothing, Optional Note As String = "") As CallingQueueItem
		Dim significantEvents As New List(Of CQEvents) From {CQEvents.MakeTableAvailable, CQEvents.MakeTableUnAvailable, CQEvents.ActivateTable, CQEvents.InActivateTable, CQEvents.Call}
		Dim isSignificant = significantEvents.Any(Function(de) de = CQEvent)
		If isSignificant Then
			Dim existingItem = GetOne($"Event = '{CQEvent}' AND Processed = 0", Nothing)
			If existingItem IsNot Nothing Then Return existingItem
		End If
		Dim item As New CallingQueueItem With {
				.ArrivalID = ArrivalID,
				.TableID = TableID,
				.PatientID = PatientID
				}
		item.SetEvent(CQEvent)
		item.UserID = DoctorID
		' Note goes through TrimString with a limit of 500 before it is stored.
		item.Note = TrimString(Note, 500)
		' The open, insert and read steps form one delegate, so each run of it uses its own
		' connection.
		Retries.SqlRetry(
				Sub()
					Using conn As New SqlConnection(Connection.UserConnectionString)
						' Timestamp comes from the database's GetDate(), not from the item, so the
						' returned object's Timestamp is not filled in.
						Dim com As New SqlCommand With {
								.CommandText = "Insert INTO CallingQueue ([Timestamp],  Event,  ArrivalID,  TableID,  PatientID,  UserID,  Processed,  Note) " &
								                                                "VALUES                  (GetDate(),   @Event, @ArrivalID, @TableID, @PatientID, @UserID, @Processed, @Note) ",
								.Connection = conn,
								.CommandTimeout = 90
								}
						With com.Parameters
							.AddWithValue("@Event", item.Event)
							.AddWithValue("@ArrivalID", item.ArrivalID)
							.AddWithValue("@TableID", item.TableID)
							.AddWithValue("@PatientID", item.PatientID)
							.AddWithValue("@UserID", item.UserID)
							.AddWithValue("@Processed", item.Processed)
							.AddWithValue("@Note", item.Note)
						End With
						' @@IDENTITY is read on the same connection right after the insert because
						' it reports that session's last identity value; CleanNumberInteger turns
						' the result into CallingQueueID.
						Dim com_getID As New SqlCommand("SELECT @@IDENTITY", conn)
						conn.Open()
						com.ExecuteNonQuery()
						item.CallingQueueID = CleanNumberInteger(com_getID.ExecuteScalar)
						conn.Close()
					End Using
				End Sub)
		Return item
	End Function


	''' <summary>
	''' Hands the DataTable to ChangeSet along with this table's name.
	''' </summary>
	Public Shared Sub SaveDataTableChanges(dt As DataTable)
		ChangeSet.SaveDataTableChanges(Of CallingQueueItem)(dt, TableName)
	End Sub
End Class
End Namespace
