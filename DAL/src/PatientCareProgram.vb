' Loads, saves and queries a patient's enrolment in a care program, stored in the
' PatientsCarePrograms table through the ObjectCrud base. Instance functions work out the status,
' whether a date is covered and a display description from the stored dates and flags. They also
' fetch related records: the care program from a cache, the payment class name and the bank
' account. Shared queries build SQL WHERE clauses by string interpolation and pass them to GetList
' or GetOne. When no program record applies, the patient's off-program record from
' Patient.OffProgramPcp is returned instead.
Imports DAL.Models

<TableName("PatientsCarePrograms")>
Public Class PatientCareProgram
	Inherits ObjectCrud(Of PatientCareProgram)

	'Calculated Properties
	Public Enum Statuses
		Complete = 0
		Pending = 1
		Active = 2
		Cancelled = 3
		OffProgram = 4
	End Enum

	''' <summary>
	''' Instead of Nothing, an unsaved placeholder named "Off Program" is returned when the cache
	''' has no match, so callers can read Name directly.
	''' </summary>
	Public Function CareProgram() As Models.CareProgram
		Dim cp = Models.CareProgram.GetCachedCareProgram(CareProgramID, 10)
		If cp Is Nothing Then cp = New Models.CareProgram With {
				.Name = "Off Program"
			}
		Return cp
	End Function

	''' <summary>
	''' The checks run in order and the first match wins. A cancelled program that has already ended
	''' reports Cancelled, not Complete. A program whose EndDate is today is still Active, because
	''' Complete needs EndDate strictly before today.
	''' </summary>
	Public Function Status() As Statuses
		If PatientsCareProgramID = Nothing Then Return Statuses.OffProgram
		If Cancelled Then Return Statuses.Cancelled
		If EndDate.Date < Today Then Return Statuses.Complete
		' A program that starts today is Active, so Pending needs StartDate strictly after
		' today.
		If StartDate.Date > Today Then Return Statuses.Pending
		Return Statuses.Active
	End Function

	''' <summary>
	''' Both bounds are inclusive, but d keeps any time of day. A d at 14:00 on the end date is
	''' later than EndDate.Date at midnight, so the result is False.
	''' </summary>
	Public Function ContainsDate(d As Date) As Boolean
		Return d >= StartDate.Date And d <= EndDate.Date
	End Function

	''' <summary>
	''' After the base class loads the row, the time parts are stripped so later date comparisons
	''' work on whole days.
	''' </summary>
	Public Sub New(drOrId As Object)
		MyBase.New(drOrId, TableName)
		StartDate = StartDate.Date
		EndDate = EndDate.Date
	End Sub

	''' <summary>
	''' A new record gets a fresh Guid, so Status and GetDescription never treat it as off program;
	''' only a record with an empty ID counts as off program.
	''' </summary>
	Public Sub New()
		MyBase.New(TableName)
		PatientsCareProgramID = Guid.NewGuid
	End Sub

	''' <summary>
	''' This must match the TableName attribute, because both constructors and every shared query
	''' use this constant as the table name.
	''' </summary>
	Private Const TableName As String = "PatientsCarePrograms"
	Public Property AgreedFeeLimit As Boolean
	Public Property Cancelled As Boolean
	Public Property CareProgramID As Guid
	Public Property CreditCardCVN As String
	Public Property CreditCardExpiryMonth As String
	Public Property CreditCardExpiryYear As Integer
	Public Property CreditCardName As String
	Public Property CreditCardNumber As String
	Public Property CreditCardType As Guid
	Public Property CreditLowWarning As Boolean
	Public Property DayID1 As Guid
	Public Property DayID2 As Guid
	Public Property DayID3 As Guid
	Public Property DayID4 As Guid
	Public Property DayID5 As Guid
	Public Property EndDate As Date
	Public Property FivePerWeek1 As Boolean
	Public Property FivePerWeek2 As Boolean
	Public Property FivePerWeek3 As Boolean
	Public Property FivePerWeek4 As Boolean
	Public Property FivePerWeek5 As Boolean
	Public Property FourPerWeek1 As Boolean
	Public Property FourPerWeek2 As Boolean
	Public Property FourPerWeek3 As Boolean
	Public Property FourPerWeek4 As Boolean
	Public Property FourPerWeek5 As Boolean
	Public Property IntelligentCompression As Boolean
	Public Property Mapped As Boolean
	Public Property MembershipFee As Decimal
	Public Property MembershipFrequency As String
	Public Property MembershipNextPayDate As Date
	Public Property OnePerEightWeeks1 As Boolean
	Public Property OnePerEightWeeks2 As Boolean
	Public Property OnePerEightWeeks3 As Boolean
	Public Property OnePerEightWeeks4 As Boolean
	Public Property OnePerEightWeeks5 As Boolean
	Public Property OnePerFourWeeks1 As Boolean
	Public Property OnePerFourWeeks2 As Boolean
	Public Property OnePerFourWeeks3 As Boolean
	Public Property OnePerFourWeeks4 As Boolean
	Public Property OnePerFourWeeks5 As Boolean
	Public Property OnePerSixWeeks1 As Boolean
	Public Property OnePerSixWeeks2 As Boolean
	Public Property OnePerSixWeeks3 As Boolean
	Public Property OnePerSixWeeks4 As Boolean
	Public Property OnePerSixWeeks5 As Boolean
	Public Property OnePerThreeWeeks1 As Boolean
	Public Property OnePerThreeWeeks2 As Boolean
	Public Property OnePerThreeWeeks3 As Boolean
	Public Property OnePerThreeWeeks4 As Boolean
	Public Property OnePerThreeWeeks5 As Boolean
	Public Property OnePerTwelveWeeks1 As Boolean
	Public Property OnePerTwelveWeeks2 As Boolean
	Public Property OnePerTwelveWeeks3 As Boolean
	Public Property OnePerTwelveWeeks4 As Boolean
	Public Property OnePerTwelveWeeks5 As Boolean
	Public Property OnePerTwoWeeks1 As Boolean
	Public Property OnePerTwoWeeks2 As Boolean
	Public Property OnePerTwoWeeks3 As Boolean
	Public Property OnePerTwoWeeks4 As Boolean
	Public Property OnePerTwoWeeks5 As Boolean
	Public Property OnePerWeek1 As Boolean
	Public Property OnePerWeek2 As Boolean
	Public Property OnePerWeek3 As Boolean
	Public Property OnePerWeek4 As Boolean
	Public Property OnePerWeek5 As Boolean
	Public Property OneTimePay As Boolean
	Public Property PatientID As Guid
	Public Property PatientsCareProgramID As Guid
	Public Property PaymentClassID As Guid
	Public Property PaymentType As String
	Public Property PercentDiscount As Double
	Public Property Prioritise As Boolean
	Public Property ProgramTotalFee As Decimal
	Public Property ProviderAccount As String
	Public Property ProviderBalance As Decimal
	Public Property ProviderCaseNotes As String
	Public Property ProviderDiscount As Decimal
	Public Property ProviderEndDate As Date
	Public Property ProviderID As Integer
	Public Property ProviderMaxBalance As Decimal
	Public Property ProviderMaxVisits As Integer
	Public Property ProviderStartDate As Date
	Public Property ProviderVisits As Integer
	Public Property Retail As Boolean
	Public Property SameDayOk As Boolean
	Public Property SameDayMinApart As Integer
	Public Property ScheduledPay As Boolean
	Public Property SchedulePayDeposit As Decimal
	Public Property SchedulePayFrequency As String
	Public Property SchedulePayinstallments As Decimal
	Public Property SchedulePayNoOfInstallments As Byte
	Public Property SchedulePayStartDate As Date
	Public Property Scholarship As Boolean
	Public Property StartDate As Date
	Public Property StopOnArrivalIfMoneyOwed As Boolean
	Public Property ThreePerWeek1 As Boolean
	Public Property ThreePerWeek2 As Boolean
	Public Property ThreePerWeek3 As Boolean
	Public Property ThreePerWeek4 As Boolean
	Public Property ThreePerWeek5 As Boolean
	Public Property Time1 As String
	Public Property Time2 As String
	Public Property Time3 As String
	Public Property Time4 As String
	Public Property Time5 As String
	Public Property TwoPerWeek1 As Boolean
	Public Property TwoPerWeek2 As Boolean
	Public Property TwoPerWeek3 As Boolean
	Public Property TwoPerWeek4 As Boolean
	Public Property TwoPerWeek5 As Boolean
	Public Property WarnNumberAdjustment As Integer
	Public Property ZTPaymentAccount As Guid

	''' <summary>
	''' Each call runs its own scalar query against PaymentClass; the result is not kept on the
	''' object.
	''' </summary>
	Public Function PaymentClass() As String
		Return DatabaseUtils.ExecuteScalarAsString($"SELECT Name FROM PaymentClass WHERE PaymentClassID = '{PaymentClassID}'", 0)
	End Function

	''' <summary>
	''' ZTPaymentAccount is the key used for the lookup; an empty Guid is passed through as is.
	''' </summary>
	Public Function GetBankAccount() As BankAccount
		Return BankAccount.GetOneById(ZTPaymentAccount)
	End Function

	''' <summary>
	''' Off program returns early, before the CareProgram lookup. Otherwise StartDate is shown with
	''' the "d" format, the short date pattern of the current culture.
	''' </summary>
	Public Function GetDescription() As String
		If PatientsCareProgramID = Nothing Then Return "'Off-Program'"
		Dim cp = CareProgram()
		Return $"'{cp.Name}' starting {StartDate:d}"
	End Function

	''' <summary>
	''' An empty pcpId gives the patient's off-program record. Otherwise patientId is ignored and
	''' the lookup is by program ID alone.
	''' </summary>
	Public Shared Function GetOneByIds(pcpId As Guid, patientId As Guid) As PatientCareProgram
		If pcpId = Nothing Then Return GetOffProgramPcp(patientId)
		Return Lists(Of PatientCareProgram).GetOne(TableName, $"PatientsCareProgramID = '{pcpId}'", Nothing)
	End Function

	Public Shared Function GetCurrent(patientId As Guid) As PatientCareProgram
		' The bounds are strict and use the database server's clock. A program whose EndDate is
		' stored at midnight today is left out once GETDATE() passes midnight, even though Status
		' reports it Active.
		Dim pcp = GetOne($"Cancelled = 0 AND StartDate < GETDATE() and EndDate > GETDATE() and PatientID = '{patientId}'", Nothing)
		If pcp IsNot Nothing Then Return pcp
		Return GetOffProgramPcp(patientId)
	End Function

	''' <summary>
	''' The patient record is loaded first, and the off-program record comes from that patient.
	''' </summary>
	Private Shared Function GetOffProgramPcp(patientId As Guid) As PatientCareProgram
		Dim patientRecord = Patient.GetOneById(patientId)
		Return patientRecord.OffProgramPcp()
	End Function

	Public Shared Sub SaveDataTableChanges(dt As DataTable)
		ChangeSet.SaveDataTableChanges(Of PatientCareProgram)(dt, TableName)
	End Sub

	' Get all PCPs that are affected by holiday/unavailability ranges for a doctor
	Public Shared Function GetPcpsAffectedByHolidays(doctorId As Guid, ranges As List(Of Tuple(Of Date, Date))) As List(Of PatientCareProgram)
		' A null or empty range list returns an empty list without querying the database.
		If ranges Is Nothing OrElse ranges.Count = 0 Then Return New List(Of PatientCareProgram)

		' Build a WHERE clause that checks if any appointments fall within the holiday ranges
		' Note: We check appointments, not just PCP date ranges, because a PCP might span the holiday
		' but if the doctor is available on some days during the holiday, those appointments can still be made
		Dim minDate = ranges.Min(Function(r) r.Item1).Date
		' Each range becomes a half-open interval up to the day after its end, so appointments at
		' any time on the last day match. For a range from Monday to Wednesday, the test is
		' pa.Date >= Monday and pa.Date < Thursday. The yyyy-MM-dd format drops any time on the
		' range bounds.
		Dim dateConditions = String.Join(" OR ", ranges.Select(Function(r) $"(pa.[Date] >= '{r.Item1:yyyy-MM-dd}' AND pa.[Date] < '{r.Item2.AddDays(1):yyyy-MM-dd}')"))
		' The EndDate filter against the earliest range start removes programs that ended before
		' any range could apply. The EXISTS clause ties an appointment to a program by the same
		' patient and by the date falling inside the program span. Only pending appointments with
		' this doctor count.
		Dim whereClause = $"Cancelled = 0 AND EndDate >= '{minDate:yyyy-MM-dd}' AND EXISTS (" &
			"SELECT 1 FROM PatientsAppointments pa " &
			"WHERE pa.PatientID = PatientsCarePrograms.PatientID " &
			$"AND pa.[Date] >= PatientsCarePrograms.StartDate AND pa.[Date] <= PatientsCarePrograms.EndDate " &
			$"AND pa.DoctorID = '{doctorId}' " &
			"AND pa.Status = 'Pending' " &
			$"AND ({dateConditions}))"

		Return GetList(whereClause, Nothing)
	End Function

	' Get all active PCPs that have pending appointments with a specific doctor
	Public Shared Function GetActivePcpsForDoctor(doctorId As Guid) As List(Of PatientCareProgram)
		' Today is captured once, so the EndDate filter and the appointment filter use the same
		' day even if the call runs across midnight.
		Dim today = Date.Today
		Dim whereClause = $"Cancelled = 0 AND EndDate >= '{today:yyyy-MM-dd}' AND EXISTS (" &
			"SELECT 1 FROM PatientsAppointments pa " &
			"WHERE pa.PatientID = PatientsCarePrograms.PatientID " &
			$"AND pa.[Date] >= PatientsCarePrograms.StartDate AND pa.[Date] <= PatientsCarePrograms.EndDate " &
			$"AND pa.DoctorID = '{doctorId}' " &
			"AND pa.Status = 'Pending' " &
			$"AND pa.[Date] >= '{today:yyyy-MM-dd}')"

		Return GetList(whereClause, Nothing)
	End Function

	' Get all PCPs that need to be cancelled for a patient
	' These are PCPs that are: not cancelled AND have not ended AND (haven't started OR have future pending appointments)
	Public Shared Function GetPcpsNeedingCancel(patientId As Guid) As List(Of PatientCareProgram)
		Dim today = Date.Today
		' A program that has not started matches even with no appointments. A started program
		' matches only if a pending appointment from today onward falls inside its span. The span
		' ends at the start of the day after EndDate, so an appointment at any time on the end
		' date still counts. EndDate >= today keeps programs that end today.
		Dim whereClause As String = $"PatientID = '{patientId}' AND Cancelled = 0 AND EndDate >= '{today:yyyy-MM-dd}' AND (" &
			$"StartDate > '{today:yyyy-MM-dd}' OR EXISTS (" &
			"SELECT 1 FROM PatientsAppointments pa " &
			"WHERE pa.PatientID = PatientsCarePrograms.PatientID " &
			"AND pa.[Date] >= CAST(PatientsCarePrograms.StartDate AS date) AND pa.[Date] < DATEADD(day, 1, CAST(PatientsCarePrograms.EndDate AS date)) " &
			$"AND pa.[Date] >= '{today:yyyy-MM-dd}' " &
			"AND pa.Status = 'Pending'))"
		Return GetList(whereClause, Nothing)
	End Function

End Class
