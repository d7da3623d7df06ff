' Holds one status entry for an email or SMS item in EmailSmsItemStates, storing the status as
' text mapped to the Statuses enum. A shared cache serves lookups by ID. ColorFromStatus maps
' statuses to display colours by group: pending, failed, successful and other.
Imports System.Drawing

Namespace Models
<TableName("EmailSmsItemStates")>
Public Class EmailSmsItemState
	Inherits ObjectCrud(Of EmailSmsItemState)
	''' <summary>
	''' Shared by all instances; GetCachedEmailSmsItemState reads through it.
	''' </summary>
	Private Shared ReadOnly Cache As New Cache(Of EmailSmsItemState)
	Private Const TableName As String = "EmailSmsItemStates"
	Public Property Details As String

	Public Property EmailSmsItemID As Guid

	Public Property EmailSmsItemStateID As Guid

	Public Property Status As String

	Public Property StatusDate As Date

	Public Property UserID As Guid
	Public Sub New(drOrId As Object)
		MyBase.New(drOrId, TableName)
	End Sub

	''' <summary>
	''' New entries get a fresh ID and a StatusDate from GetServerTime.
	''' </summary>
	Public Sub New()
		MyBase.New(TableName)
		EmailSmsItemStateID = Guid.NewGuid
		StatusDate = MyDateAndTime.GetServerTime()
	End Sub

	Public Sub SetStatus(s As Statuses)
		Status = s.ToString
	End Sub

	''' <summary>
	''' Parsing here is case-sensitive. If Status is null or unrecognised, TryParse leaves q at its
	''' default, Created, so bad text reads as Created instead of failing.
	''' </summary>
	Public Function GetStatus() As Statuses
		Dim q As Statuses
		[Enum].TryParse(Of Statuses)(Status, q)
		Return q
	End Function

	Public Enum Statuses
		Created
		Queued
		Sent
		Delivered
		Opened
		Clicked
		[Error]
		Rejected
		Bounced
		Complaint
		Other
	End Enum

	''' <summary>
	''' maxAgeSec defaults to 10 seconds and is passed to the cache along with the ID.
	''' </summary>
	Public Shared Function GetCachedEmailSmsItemState(id As Guid, Optional maxAgeSec As Integer = 10) As EmailSmsItemState
		Return Cache.GetObject(id, maxAgeSec, True).Value
	End Function

	Public Shared Sub SaveDataTableChanges(dt As DataTable)
		ChangeSet.SaveDataTableChanges(Of EmailSmsItemState)(dt, TableName)
	End Sub

	''' <summary>
	''' Returns Nothing for text that does not parse, so callers can tell an unknown status from a
	''' coloured one.
	''' </summary>
	Public Shared Function ColorFromStatus(s As String) As Color?
		Dim s2 As Statuses
		If Not [Enum].TryParse(Of Statuses)(s, s2) Then Return Nothing
		Return ColorFromStatus(s2)
	End Function

	''' <summary>
	''' Other falls to Case Else and gets LightSkyBlue, as would any value outside the listed
	''' groups.
	''' </summary>
	Public Shared Function ColorFromStatus(status As Statuses) As Color
		Select Case status
			Case Statuses.Sent, Statuses.Queued, Statuses.Created
				Return Color.Gold
			Case Statuses.Error, Statuses.Rejected, Statuses.Complaint, Statuses.Bounced
				Return Color.Red
			Case Statuses.Delivered, Statuses.Clicked, Statuses.Opened
				Return Color.LightGreen
			Case Else
				Return Color.LightSkyBlue
		End Select
	End Function
End Class
End Namespace
