' Gathers date and time helpers for a practice. They word due dates, ages and time spans, step
' dates by named frequencies, give fixed reference dates such as last month or last financial
' year, supply display format strings and look up time zones by country and state.
' HumanizeTimespan picks the two largest units, hands them to FormatHumanizeTimespan, and lets
' InOrAgo add direction wording. GetServerTime keeps a module-level offset from the database
' clock, refreshed at most hourly and retried no sooner than a minute after a failure. GetNextDate
' and ListOfFrequencies share the same frequency names.
Imports System.Runtime.CompilerServices
Imports System.Text

Public Module MyDateAndTime
    Public Enum SpecialDates
        LongTimeAgo
        StartOfLastMonth
        EndOfLastMonth
        StartOfLastFinancialYear
        EndOfLastFinancialYear
    End Enum

    Enum MyDateTimeFormats
        ShortDayDateTime
        ShortDate
        ShortDateTime
        Sortable
        ShortTime
    End Enum


    ''' <summary>
    ''' Counts whole calendar days between today and the due date and splits them into weeks and
    ''' leftover days. A future date gets a 'due in' prefix and a past one a 'Post Term' suffix.
    ''' Example: 10 days ahead gives 'due in 1 week 3 days', and 15 days past gives '2 weeks 1 day
    ''' Post Term'.
    ''' </summary>
    Public Function BabyDueIn(babyDueDate As Date) As String
        Dim strB As New StringBuilder
        Dim Days = Math.Abs(DateDiff(DateInterval.Day, DateAndTime.Today, babyDueDate))
        If Days = 0 Then Return "DUE TODAY!"
        ' Direction is found separately because Days is already an absolute value.
        Dim PastDue As Boolean = (babyDueDate.Date - Today).Ticks < 0
        If Not PastDue Then strB.Append("due in ")
        Dim wk As Integer = CInt(Math.Floor(Days / 7))
        ' An Integer used as a condition is True only when nonzero, so zero weeks adds nothing and
        ' the text goes straight to days.
        If wk Then strB.Append(wk.ToString)
        If wk = 1 Then strB.Append(" week ")
        If wk > 1 Then strB.Append(" weeks ")

        Dim dy = Days - 7 * wk
        If dy Then strB.Append(dy.ToString)
        If dy = 1 Then strB.Append(" day ")
        If dy > 1 Then strB.Append(" days ")
        If PastDue Then strB.Append("Post Term")
        Return strB.ToString.Trim
    End Function

    ''' <summary>
    ''' The 1899 default stands for no date given and is replaced by Now, keeping the time of day.
    ''' The result is always strictly after from, so asking for the same weekday jumps a full week.
    ''' Example: from a Wednesday (3), asking for Monday (1) gives 1+7-3 = 5 days ahead.
    ''' </summary>
    Public Function NextDayOfWeek(desiredDayOfWeek As DayOfWeek, Optional from As DateTime = #1/1/1899#) As DateTime
        If from = #1/1/1899# Then from = Now
        Dim fromDayOfWeek As Integer = from.DayOfWeek
        Dim toDayOfWeek As Integer = desiredDayOfWeek
        If toDayOfWeek <= fromDayOfWeek Then toDayOfWeek += 7
        Return from.AddDays(toDayOfWeek - fromDayOfWeek)
    End Function

    ''' <summary>
    ''' Counts both ends inclusively and ignores time of day, so the same date gives 1 and
    ''' consecutive dates give 2. A toDate one day before fromDate gives 0, and earlier dates give
    ''' negative counts.
    ''' </summary>
    Public Function GetDaysDuration(fromDate As DateTime, toDate As DateTime) As Integer
        Dim daysDuration As Integer = (toDate.Date - fromDate.Date).Days + 1
        Return daysDuration
    End Function

    Public Enum HumanizeTsOptions
        InAgo = 0
        EarlyLate = 1
        None = 2
    End Enum

    ''' <summary>
    ''' Chooses units from the absolute duration but passes the signed ts to InOrAgo, so direction
    ''' is kept. Each band reports a main unit and the next smaller one, with a year taken as
    ''' 365.242 days. Example: 10 days gives 1 week and 3 days. With the default option, a positive
    ''' span reads 'in 1 week, 3 days' and a negative one '1 week, 3 days ago'.
    ''' </summary>
    Public Function HumanizeTimespan(ts As TimeSpan, Optional htOption As HumanizeTsOptions = HumanizeTsOptions.InAgo) As String
        ' The closure captures ts and htOption, so each band only supplies its values and unit
        ' names.
        Dim formatHumanizeTs = Function(value1 As Integer, unit1 As String, value2 As Integer, unit2 As String) As String
                                   Dim s1 = FormatHumanizeTimespan(value1, unit1, value2, unit2)
                                   Return InOrAgo(ts, s1, htOption)
                               End Function

        Dim v1, v2 As Integer
        Dim timeSpan = ts.Duration
        If timeSpan.TotalDays >= 365.242 Then
            v1 = Math.Floor(timeSpan.TotalDays / 365.242)
            ' Weeks left over after whole years; remaining days below a week are dropped.
            v2 = Math.Floor((timeSpan.TotalDays - v1 * 365.242) / 7)
            Return formatHumanizeTs(v1, "year", v2, "week")
        ElseIf timeSpan.TotalDays >= 7 Then
            v1 = Math.Floor(timeSpan.TotalDays / 7)
            v2 = timeSpan.Days Mod 7
            Return formatHumanizeTs(v1, "week", v2, "day")
        ElseIf timeSpan.TotalHours >= 24 Then
            v1 = timeSpan.Days
            v2 = timeSpan.Hours Mod 24
            Return formatHumanizeTs(v1, "day", v2, "hour")
        ElseIf timeSpan.TotalMinutes >= 60 Then
            v1 = Math.Floor(timeSpan.TotalHours)
            v2 = timeSpan.Minutes Mod 60
            Return formatHumanizeTs(v1, "hour", v2, "minute")
        Else
            ' Under an hour only minutes are reported, with no second unit.
            Return InOrAgo(ts, PluralizeAsRequired(timeSpan.TotalMinutes, "minute"), htOption)
        End If
    End Function

    Private Function FormatHumanizeTimespan(value1 As Integer, unit1 As String, value2 As Integer, unit2 As String) As String
        Dim s1 = PluralizeAsRequired(value1, unit1)
        ' The second unit is added only when its value is nonzero, so exactly 2 weeks reads as '2
        ' weeks' alone.
        If value2 Then s1 = String.Format("{0}, {1}", s1, PluralizeAsRequired(value2, unit2))
        Return s1
    End Function

    ''' <summary>
    ''' A negative span counts as past or late, and a zero or positive one as future or early; any
    ''' other option returns the text unchanged.
    ''' </summary>
    Private Function InOrAgo(ts As TimeSpan, s As String, htOption As HumanizeTsOptions) As String
        Select Case htOption
            Case HumanizeTsOptions.EarlyLate
                If ts.Ticks < 0 Then
                    Return String.Format("{0} late", s)
                Else
                    Return String.Format("{0} early", s)
                End If
            Case HumanizeTsOptions.InAgo
                If ts.Ticks < 0 Then
                    Return String.Format("{0} ago", s)
                Else
                    Return String.Format("in {0}", s)
                End If
            Case Else
                Return s
        End Select
    End Function

    ''' <summary>
    ''' Gives age as years and months. A day count is appended when the last birthday was under 21
    ''' days ago or the next is under 21 days away, and the birthday itself shows 'TODAY'. Any
    ''' exception yields an empty string.
    ''' </summary>
    Public Function GetPrettyAge(dobObj As Object) As String
        'assume if month and date the same then HB is same as the Dob
        Try
            Dim dob = DAL.CleanDate(dobObj, #1/1/1753#, #12/31/9999#).Date
            Dim nearBirthday = GetNearBirthday(dob)
            Dim today = DateAndTime.Now.Date
            ' On the birthday itself nearBirthday equals today, so the last birthday is taken as a
            ' year earlier and daysToNext comes out as zero.
            Dim birthdayLast = If(nearBirthday < today, nearBirthday, nearBirthday.AddYears(-1))
            Dim sinceBirthdayLast = (today - birthdayLast).TotalDays
            Dim daysToNext = (birthdayLast.AddYears(1) - today).TotalDays
            ' True when this year's birthday is still ahead: the last one fell in an earlier year
            ' and the next is not today. That year is then subtracted from the plain year
            ' difference. Example: born 10 June of year Y, on 1 March of year Y+24 the age is 24-1
            ' = 23.
            Dim isBirthday = (birthdayLast.Year <> today.Year) AndAlso (daysToNext)
            Dim years = today.Year - dob.Year - (If(isBirthday, 1, 0))
            ' Counts months since the last monthly anniversary, borrowing one when today's day is
            ' before the birth day and wrapping values below zero by 12. Example: born on the 20th
            ' of March, on 5 January this gives 1-3-1 = -3, then 9.
            Dim months = today.Month - dob.Month - (If(today.Day >= dob.Day, 0, 1))
            If months < 0 Then months += 12
            Dim sb As New StringBuilder
            If daysToNext = 0 Then Return String.Format("{0}y TODAY", years)
            sb.AppendFormat("{0}y {1}m", years, months)
            If (sinceBirthdayLast < 21) Then sb.AppendFormat(" ({0} days)", sinceBirthdayLast)
            If (daysToNext < 21) Then sb.AppendFormat(" ({0} days)", daysToNext)
            Return sb.ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Gives this calendar year's date for the birth month and day. For a 29 February birth in a
    ''' non-leap year the DateTime constructor throws, and the date is retried as 28 February; any
    ''' other failure is rethrown.
    ''' </summary>
    Private Function GetNearBirthday(dob As Date) As DateTime
        Try
            Return New DateTime(DateAndTime.Now.Year, dob.Month, dob.Day)
        Catch ex As Exception
            If dob.Month = 2 AndAlso dob.Day = 29 Then
                dob = New DateTime(dob.Year, 2, 28)
                Return GetNearBirthday(dob)
            Else
                Throw
            End If
        End Try
    End Function

    ''' <summary>
    ''' Steps back 0 to 6 days to the most recent start day and drops the time. Adding 7 before Mod
    ''' keeps the difference non-negative. Example: a Sunday (0) with a Monday (1) start gives (7-1)
    ''' Mod 7 = 6 days back.
    ''' </summary>
    <Extension()>
    Public Function StartOfWeek(dt As DateTime, Optional start As DayOfWeek = DayOfWeek.Monday) As DateTime
        Dim diff As Integer = (7 + (dt.DayOfWeek - start)) Mod 7
        Return dt.AddDays(-1 * diff).Date
    End Function

    ''' <summary>
    ''' Module-level cache shared by every caller of GetServerTime. The offset stays zero until the
    ''' first successful read, so until then server time equals local time.
    ''' </summary>
    Private _serverTimeRetrievalDate As DateTime
    Private _serverTimeOffset As TimeSpan
    ''' <summary>
    ''' One hour in milliseconds: how long a fetched offset is reused.
    ''' </summary>
    Private Const MaxAgeMs As Int32 = 3600000
    Private _serverTimeLastFailure As DateTime
    ''' <summary>
    ''' One minute: how long after a failed read the database is not asked again.
    ''' </summary>
    Private Const FailureBackoffMs As Int32 = 60000
    ''' <summary>
    ''' Returns local time shifted by the cached offset while the offset is under an hour old or a
    ''' failure happened within the last minute. Otherwise it reads the database clock, stores the
    ''' new offset and returns the value read. On an exception or an empty result it records the
    ''' failure time and falls back to the old offset.
    ''' </summary>
    Public Function GetServerTime() As DateTime
        Dim serverTime = Now + _serverTimeOffset
        If _serverTimeRetrievalDate > Now.AddMilliseconds(-MaxAgeMs) Then
            Return serverTime
        End If
        If _serverTimeLastFailure > Now.AddMilliseconds(-FailureBackoffMs) Then
            Return serverTime
        End If
        Dim sql = "SELECT GETDATE()"
        Try
            serverTime = ExecuteScalarAsDate(sql)
        Catch ex As Exception
            _serverTimeLastFailure = Now
            Return Now + _serverTimeOffset
        End Try
        ' A default Date from the scalar read counts as a failure, so the offset is left as it
        ' was.
        If serverTime = Nothing Then
            _serverTimeLastFailure = Now
            Return Now + _serverTimeOffset
        End If
        _serverTimeRetrievalDate = Now
        _serverTimeOffset = serverTime - _serverTimeRetrievalDate
        Return serverTime
    End Function

    ''' <summary>
    ''' Computes each date from the local clock on every call. The financial year runs from 1 July
    ''' to 30 June, and 'last' means the most recent year already finished. In a month up to June of
    ''' year Y that is 1 July of Y-2 to 30 June of Y-1; from July on it is 1 July of Y-1 to 30 June
    ''' of Y.
    ''' </summary>
    Public Function GetSpecialDate(specialDate As SpecialDates) As Date
        Select Case specialDate
            Case SpecialDates.LongTimeAgo
                Return New Date(2000, 1, 1)
            Case SpecialDates.StartOfLastMonth
                ' The start of last month is derived from its end: the day after is the first of
                ' this month, and one month back is the first of last month.
                Dim sp = GetSpecialDate(SpecialDates.EndOfLastMonth)
                sp = sp.AddDays(1)
                Return sp.AddMonths(-1)
            Case SpecialDates.EndOfLastMonth
                Dim sp = Today
                ' Subtracting the day number always lands on the last day of the previous month,
                ' whatever its length.
                Return sp.AddDays(-1 * Today.Day)
            Case SpecialDates.StartOfLastFinancialYear
                Dim sp = Now
                If sp.Month > 6 Then
                    sp = Now
                    Return New Date(sp.Year - 1, 7, 1)
                Else
                    sp = Now
                    Return New Date(sp.Year - 2, 7, 1)
                End If
            Case SpecialDates.EndOfLastFinancialYear
                Dim sp = Now
                If sp.Month > 6 Then
                    sp = Now
                    Return New Date(sp.Year, 6, 30)
                Else
                    sp = Now
                    Return New Date(sp.Year - 1, 6, 30)
                End If
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Advances a date by one period of the named frequency. Names must match exactly, case
    ''' included, and any other value, including blank, throws with the value (or 'blank') in the
    ''' message. Month and year steps use AddMonths and AddYears, which clamp to the month's last
    ''' day, so 31 January plus one month gives the end of February.
    ''' </summary>
    Public Function GetNextDate(d1 As Date, frequency As String) As Date
        Select Case frequency
            Case "Weekly"
                Return d1.AddDays(7)
            Case "Two Weekly"
                Return d1.AddDays(14)
            Case "Monthly"
                Return d1.AddMonths(1)
            Case "Quarterly"
                Return d1.AddMonths(3)
            Case "3 Weekly"
                Return d1.AddDays(21)
            Case "4 Weekly"
                Return d1.AddDays(28)
            Case "6 Weekly"
                Return d1.AddDays(42)
            Case "8 Weekly"
                Return d1.AddDays(56)
            Case "12 Weekly"
                Return d1.AddDays(84)
            Case "24 Weekly"
                Return d1.AddDays(168)
            Case "52 Weekly"
                Return d1.AddDays(364)
            Case "Annually"
                Return d1.AddYears(1)
            Case Else
                Throw New Exception(String.Format("Invalid frequency: '{0}'", If(String.IsNullOrWhiteSpace(frequency), "blank", frequency)))
        End Select
    End Function

    ''' <summary>
    ''' Offers the same twelve names GetNextDate accepts, in order of increasing interval, so any
    ''' value picked from this list steps without throwing.
    ''' </summary>
    Public Function ListOfFrequencies() As List(Of String)
        Dim l As New List(Of String) From {
            "Weekly",
            "Two Weekly",
            "3 Weekly",
            "4 Weekly",
            "Monthly",
            "6 Weekly",
            "8 Weekly",
            "12 Weekly",
            "Quarterly",
            "24 Weekly",
            "52 Weekly",
            "Annually"
        }
        Return l
    End Function

    ''' <summary>
    ''' Converts to UTC first and then truncates, so the result is midnight of the UTC calendar day,
    ''' which can differ from the local day. ToUniversalTime treats an Unspecified kind as local
    ''' time.
    ''' </summary>
    Public Function ToUtcStartOfDay(d As Date) As Date
        Dim utcDate As Date = d.ToUniversalTime
        Dim startOfDayUtc = utcDate.Date
        Return startOfDayUtc
    End Function

    ''' <summary>
    ''' Only the short-day form is a custom pattern. The others are standard single-letter
    ''' specifiers whose output follows the current culture, and unknown values fall back to 'g'.
    ''' </summary>
    Function GetDateTimeFormat(format As MyDateTimeFormats) As String
        Select Case format
            Case MyDateTimeFormats.ShortDayDateTime
                Return "ddd d/MM/yyyy h:mm tt"
            Case MyDateTimeFormats.ShortDate
                Return "d"
            Case MyDateTimeFormats.ShortDateTime
                Return "g"
            Case MyDateTimeFormats.Sortable
                Return "s"
            Case MyDateTimeFormats.ShortTime
                Return "t"
            Case Else
                Return "g"
        End Select
    End Function

    ''' <summary>
    ''' Trims, uppercases and removes spaces from both inputs, so 'New South Wales' matches
    ''' 'NEWSOUTHWALES'. A blank country is treated as Australia. Returns Nothing for an unknown
    ''' country or state, or when the zone id is not found on the system.
    ''' </summary>
    Function ExpectedPracticeTimeZone(country As String, state As String) As TimeZoneInfo
        Dim countryS = (If(country, "")).Trim.ToUpperInvariant.Replace(" ", "")
        Dim stateS = (If(state, "")).Trim.ToUpperInvariant.Replace(" ", "")
        Dim timeZoneName As String = Nothing
        If countryS = "NEWZEALAND" OrElse countryS = "NZ" Then
            timeZoneName = "New Zealand Standard Time"
        ElseIf countryS = "" OrElse countryS = "AUSTRALIA" OrElse countryS = "AU" Then
            Select Case stateS
                Case "QLD", "QUEENSLAND"
                    timeZoneName = "E. Australia Standard Time"
                Case "NSW", "NEWSOUTHWALES", "VIC", "VICTORIA", "ACT", "AUSTRALIANCAPITALTERRITORY"
                    timeZoneName = "AUS Eastern Standard Time"
                Case "TAS", "TASMANIA"
                    timeZoneName = "Tasmania Standard Time"
                Case "SA", "SOUTHAUSTRALIA"
                    timeZoneName = "Cen. Australia Standard Time"
                Case "NT", "NORTHERNTERRITORY"
                    timeZoneName = "AUS Central Standard Time"
                Case "WA", "WESTERNAUSTRALIA"
                    timeZoneName = "W. Australia Standard Time"
            End Select
        End If
        If timeZoneName Is Nothing Then Return Nothing
        Try
            Dim timeZone = TimeZoneInfo.FindSystemTimeZoneById(timeZoneName)
            Return timeZone
        Catch e As TimeZoneNotFoundException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Zones with equal ids match at once. Otherwise their UTC offsets are compared on 25 dates, 15
    ''' days apart starting today, which spans about a year so daylight-saving periods are sampled.
    ''' </summary>
    Function TimeZonesBehaveAlike(a As TimeZoneInfo, b As TimeZoneInfo) As Boolean
        If a.Id = b.Id Then Return True
        Dim today = DateTime.UtcNow.Date
        For i As Integer = 0 To 24
            Dim testDate = today.AddDays(i * 15)
            If a.GetUtcOffset(testDate) <> b.GetUtcOffset(testDate) Then Return False
        Next
        Return True
    End Function
End Module
