' Reads the last run times of daily, weekly and monthly maintenance from the Maintenance table and
' reports which are due.
Imports DAL.DatabaseUtils


Namespace Models
Public Class Maintenance
    Inherits ObjectCrud(Of Maintenance)

    Private Const TableName As String = "Maintenance"
    Public Property ComputerName As String
    Public Property Daily As Date
    Public Property MaintenanceID As Integer
    Public Property Monthly As Date
    Public Property Weekly As Date

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(withData As Boolean)
        MyBase.New(TableName)
        ' Loads the row read by this unfiltered query into this instance through ParseDr.
        Dim dr = GetDataRow("Select * from Maintenance")
        ParseDr(dr, Me)
    End Sub

    Public Function DailyDue() As Boolean
        ' Due once more than a full period has passed; for example, Daily set Monday 09:00 becomes
        ' due after Tuesday 09:00.
        Return Daily.AddDays(1) < Now()
    End Function

    Public Function WeeklyDue() As Boolean
        Return Weekly.AddDays(7) < Now
    End Function

    Public Function MonthlyDue() As Boolean
        Return Monthly.AddMonths(1) < Now
    End Function

    Public Sub ResetDaily()
        ' Only the in-memory value changes here.
        Daily = Now
    End Sub


    Public Sub ResetWeekly()
        Weekly = Now
    End Sub

    Public Sub ResetMonthly()
        Monthly = Now
    End Sub


    Public Function MaintenanceDue() As Boolean
        Return DailyDue() OrElse WeeklyDue() OrElse MonthlyDue()
    End Function

End Class
End Namespace
