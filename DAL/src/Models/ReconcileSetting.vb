' Holds the schedule for generating reconciliations, stored in a ReconcileSettings row, together
' with account names and integration settings. The batch interval is kept as text and goes through
' SetInterval and GetInterval. Only the clock part of TimeOfDay is used. GetNextDate works out the
' next run from the last generated date, and IsDue adds DelayDays to that date and compares the
' result with the current local time.
Namespace Models
<TableName("ReconcileSettings")>
Public Class ReconcileSetting
	Inherits ObjectCRUD(Of ReconcileSetting)

    Private Const TableName As String = "ReconcileSettings"

	Enum Intervals
		None
		All
		Daily
		Weekly
	End Enum

	Public Sub New(dr As Object)
		MyBase.New(dr, TableName)
	End Sub

	Public Sub New()
		MyBase.New(TableName)
		Me.ReconcileSettingID = Guid.NewGuid()
        ' New settings default to a daily batch at midnight with no delay.
        Me.SetInterval(Intervals.Daily)
        ' In this class TimeZone is read only by GetSummary, and GetNextDate and IsDue work in
        ' local time.
        Me.TimeZone = System.TimeZoneInfo.Local.Id
        ' The date part is a placeholder, because GetTimeOfDay keeps only the time of day.
        Me.TimeOfDay = New DateTime(2000, 1, 1)
        Me.DelayDays = 0
	Me.UseXero = True
	End Sub

	Public Sub SetInterval(int As Intervals)
		Me.Interval = int.ToString()
	End Sub

	Public Function GetInterval() As Intervals
		If String.IsNullOrEmpty(Me.Interval) Then Return Intervals.None
		Dim result As Intervals
		' Text that does not parse leaves result at None (0), the same as empty text.
		System.Enum.TryParse(Of Intervals)(Me.Interval, result)
		Return result
	End Function

	Public Function GetSummary() As String
		Return String.Format("Batch: {0}, Timezone: {1}, Delay: {2} days, Use Xero: {3}", Interval, TimeZone, DelayDays, UseXero)
	End Function

	Public Function GetTimeOfDay() As System.TimeSpan
		' For example, a TimeOfDay of 2000-01-01 14:30 gives a span of 14:30.
		Return Me.TimeOfDay - Me.TimeOfDay.Date
	End Function

	Public Function GetNextDate(fromDate As DateTime, toDate As DateTime) As System.DateTime
		Select Case GetInterval()
			Case Intervals.Daily
				' Counts from midnight of fromDate, so a last run on day D at 16:00 with a 02:00
				' time of day gives day D+1 at 02:00.
				Return fromDate.Date.AddDays(1) + GetTimeOfDay()
			Case Intervals.Weekly
				Return fromDate.Date.AddDays(7) + GetTimeOfDay()
		End Select

		' For None and All there is no next slot, so toDate is returned, which in IsDue means Now.
		Return toDate
	End Function

    Public Function IsDue() As Boolean
        ' For Daily with a two-day delay, a run generated on day D falls due on day D+3 at the
        ' time of day. For None and All this reduces to Now plus DelayDays, so it is due only when
        ' DelayDays is zero or less.
        Return GetNextDate(Me.LastGeneratedDate, Now).AddDays(Me.DelayDays) <= Now
    End Function

    Public Property ReconcileSettingID As Guid
	Public Property Interval As String
	Public Property TimeZone As String
	Public Property TimeOfDay As Date
	Public Property DelayDays As Integer
	Public Property LastGeneratedDate As Date
	Public Property TempAccountName As String
	Public Property TempAccountNameXeroId As Guid
	Public Property DestAccountName As String
	Public Property DestAccountNameXeroId As Guid
	Public Property ZtEnabled As Boolean
	Public Property ZtEmail As String
	Public Property UseXero As Boolean
    Public Property XeroClientId As String
    Public Property XeroClientSecret As String
    Public Property SalesCode As String
    Public Property BankFeesCode As String
    Public Property PracticeContactName As String
    Public Property StripeContactName As String
End Class
End Namespace
