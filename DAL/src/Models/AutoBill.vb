' Models a recurring bill whose charges repeat on a fixed schedule from NextDate up to EndDate.
' Frequency holds the name of an AutoBillFrequencies member, and GetFrequency must parse it before
' the installment and date methods can work. GetInstallments and UpdateEndDate convert between an
' end date and a count of charges, GetTotalPayable multiplies that count by Fee, and UpdateDataRow
' copies the properties back to a DataRow.
Namespace Models
<TableName("AutoBills")>
Public Class AutoBill : Inherits ObjectCrud(Of AutoBill)

    ''' <summary>
    ''' SetFrequency stores these values by member name, not by the numbers noted beside each
    ''' member.
    ''' </summary>
    Public Enum AutoBillFrequencies
        Weekly          '   0
        Fortnightly     '   1
        ThreeWeekly     '   2
        FourWeekly      '   3
        Monthly         '   4
        SixWeekly       '   5
        Quarterly       '   6
        EightWeekly     '   7
        TwelveWeekly    '   8
    End Enum

    Private Const TableName As String = "AutoBills"

#Region " Declare Properties "
    Public Property AutoBillID As Integer
    Public Property BankAccountID As Guid
    Public Property EndDate As Date
    Public Property Fee As Decimal
    Public Property Frequency As String
    Public Property NeedsToPayID As Guid
    Public Property NextDate As Date
    Public Property PatientID As Guid
    Public Property PCPID As Guid
    Public Property ProductID As Guid
#End Region

#Region " Constructors "
    Public Sub New(dr As Object)
        MyBase.New(dr, TableName)
    End Sub
    Public Sub New()
        MyBase.New(TableName)
    End Sub

#End Region

#Region " Methods "
    Public Function GetFrequency() As AutoBillFrequencies
        ' Enum.Parse throws if Frequency is Nothing or is not a member name, and the match here is
        ' case-sensitive.
        Return [Enum].Parse(GetType(AutoBillFrequencies), Frequency)
    End Function

    Public Sub SetFrequency(frequency As AutoBillFrequencies)
        Me.Frequency = frequency.ToString
    End Sub

    ''' <summary>
    ''' Counts the charges from NextDate to EndDate, counting both ends. Monthly and quarterly
    ''' schedules count calendar-month boundaries; the others divide whole days by the period
    ''' length.
    ''' </summary>
    Public Function GetInstallments() As Integer

        Dim installments As Integer = 0

        Select Case GetFrequency()
            Case AutoBillFrequencies.Monthly
                ' DateDiff by month counts the month boundaries crossed, so 31 January to 1
                ' February gives 1, which makes two installments.
                installments = DateDiff(DateInterval.Month, NextDate, EndDate) + 1
            Case AutoBillFrequencies.Fortnightly
                ' The division gives a Double that is rounded, not truncated, when it is assigned.
                ' For example, 25 days gives 25/14 + 1 = 2.79, which is stored as 3.
                installments = DateDiff(DateInterval.Day, NextDate, EndDate) / 14 + 1
            Case AutoBillFrequencies.ThreeWeekly
                installments = DateDiff(DateInterval.Day, NextDate, EndDate) / 21 + 1
            Case AutoBillFrequencies.FourWeekly
                installments = DateDiff(DateInterval.Day, NextDate, EndDate) / 28 + 1
            Case AutoBillFrequencies.Quarterly
                installments = DateDiff(DateInterval.Month, NextDate, EndDate) / 3 + 1
            Case AutoBillFrequencies.SixWeekly
                installments = DateDiff(DateInterval.Day, NextDate, EndDate) / 42 + 1
            Case AutoBillFrequencies.Weekly
                installments = DateDiff(DateInterval.Day, NextDate, EndDate) / 7 + 1
            Case AutoBillFrequencies.EightWeekly
                installments = DateDiff(DateInterval.Day, NextDate, EndDate) / 56 + 1
            Case AutoBillFrequencies.TwelveWeekly
                installments = DateDiff(DateInterval.Day, NextDate, EndDate) / 84 + 1
        End Select

        ' The result stays 0 only if the parsed value matches no case, for example a numeric
        ' Frequency string outside the enum.
        Return installments

    End Function

    Public Function GetTotalPayable() As Decimal
        Dim installments = GetInstallments()
        ' For example, a Fee of 25 over 4 installments returns 100.
        Return Fee * installments
    End Function

    Public Sub UpdateEndDate(installments As Integer)
        ' A count of zero or less is treated as one, which leaves EndDate equal to NextDate. A
        ' monthly bill with 3 installments from 15 March ends on 15 May.
        Dim intervals = Math.Max(installments, 1) - 1
        EndDate = GetDateAfterIntervals(NextDate, intervals)
    End Sub

    ''' <summary>
    ''' Steps the schedule forward; any unrecognised frequency falls back to weekly. Month steps
    ''' keep the day of the month but clamp to the month's last day, so 31 January plus one month
    ''' lands on the last day of February.
    ''' </summary>
    Public Function GetDateAfterIntervals(startDate As Date, intervals As Integer) As Date

        Dim frequency = GetFrequency()

        Select Case frequency
            Case AutoBillFrequencies.Fortnightly
                Return DateAdd(DateInterval.Day, intervals * 14, startDate)
            Case AutoBillFrequencies.ThreeWeekly
                Return DateAdd(DateInterval.Day, intervals * 21, startDate)
            Case AutoBillFrequencies.FourWeekly
                Return DateAdd(DateInterval.Day, intervals * 28, startDate)
            Case AutoBillFrequencies.Monthly
                Return DateAdd(DateInterval.Month, intervals, startDate)
            Case AutoBillFrequencies.SixWeekly
                Return DateAdd(DateInterval.Day, intervals * 42, startDate)
            Case AutoBillFrequencies.Quarterly
                Return DateAdd(DateInterval.Month, intervals * 3, startDate)
            Case AutoBillFrequencies.Weekly
                Return DateAdd(DateInterval.Day, intervals * 7, startDate)
            Case AutoBillFrequencies.EightWeekly
                Return DateAdd(DateInterval.Day, intervals * 56, startDate)
            Case AutoBillFrequencies.TwelveWeekly
                Return DateAdd(DateInterval.Day, intervals * 84, startDate)
            Case Else
                Return DateAdd(DateInterval.Day, intervals * 7, startDate)
        End Select

    End Function

    ''' <summary>
    ''' Assigns only the columns whose cleaned current value differs from the property, so an
    ''' unchanged record leaves the row untouched. Dates are cleaned within the range 1753 to 9999.
    ''' </summary>
    Public Sub UpdateDataRow(dr As DataRow)

        If Clean.CleanGuid(dr("BankAccountID")) <> BankAccountID Then dr("BankAccountID") = BankAccountID
        If Clean.CleanDate(dr("EndDate"), #1/1/1753#, #12/31/9999#) <> EndDate Then dr("EndDate") = EndDate
        If Clean.CleanNumber(dr("Fee")) <> Fee Then dr("Fee") = Fee
        If Clean.CleanString(dr("Frequency"), "", False) <> Frequency Then dr("Frequency") = Frequency
        If Clean.CleanGuid(dr("NeedsToPayID")) <> NeedsToPayID Then dr("NeedsToPayID") = NeedsToPayID
        If Clean.CleanDate(dr("NextDate"), #1/1/1753#, #12/31/9999#) <> NextDate Then dr("NextDate") = NextDate
        If Clean.CleanGuid(dr("PatientID")) <> PatientID Then dr("PatientID") = PatientID
        ' A null PCPID column is always written, even when its cleaned value already equals the
        ' property.
        If dr("PCPID") Is DBNull.Value OrElse Clean.CleanGuid(dr("PCPID")) <> PCPID Then dr("PCPID") = PCPID
        If Clean.CleanGuid(dr("ProductID")) <> ProductID Then dr("ProductID") = ProductID

    End Sub

    Sub SetNextDateFromLastDate(lastDate As DateTime)
        Me.NextDate = GetDateAfterIntervals(lastDate, 1)
    End Sub

#End Region

#Region " Shared Methods "
    Public Shared Function GetListActive(patientId As Guid, pcpId As Guid) As List(Of AutoBill)
        ' Returns this patient's bills for the given PCP that have no NeedsToPayID assigned and a
        ' positive Fee.
        Return GetList($"PatientID = '{patientId}' AND PCPID = '{pcpId}' AND (NeedsToPayID IS NULL or NeedsToPayID = '00000000-0000-0000-0000-000000000000') AND Fee > 0", Nothing)
    End Function

#End Region

End Class
End Namespace
