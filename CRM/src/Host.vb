Imports DAL
Imports DAL.Models

''' <summary>
''' Runs the contact sync of every CRM set up in Crms: Start builds a Manager for each row and runs its MainEvent
''' on a timer. With no CRM set up nothing runs, and a failing start is logged rather than thrown.
''' </summary>
Public Class Host
    Private Shared ReadOnly SyncInterval As TimeSpan = TimeSpan.FromMinutes(5)

    Private ReadOnly _managers As New List(Of Manager)
    Private _timer As Timers.Timer

    ''' <summary>
    ''' Creates the tables Crms and CrmPatients, and their columns, where they are missing.
    ''' </summary>
    Public Shared Sub InitDb()
        DatabaseUtils.CreateTable("Crms")
        DatabaseUtils.AddColumn("Crms", "CrmType", "NVARCHAR(50)", allowNull:=True)
        DatabaseUtils.AddColumn("Crms", "Credentials", "NVARCHAR(MAX)", allowNull:=True)
        DatabaseUtils.AddColumn("Crms", "DefaultListId", "NVARCHAR(255)", allowNull:=True)
        DatabaseUtils.AddColumn("Crms", "LastSyncDate", "DATETIME", allowNull:=True)
        DatabaseUtils.AddColumn("Crms", "MaxDaysLookBack", "INT", allowNull:=True)
        DatabaseUtils.CreateTable("CrmPatients")
        DatabaseUtils.AddColumn("CrmPatients", "CrmId", "UNIQUEIDENTIFIER", allowNull:=True)
        DatabaseUtils.AddColumn("CrmPatients", "DateAdded", "DATETIME", allowNull:=True)
        DatabaseUtils.AddColumn("CrmPatients", "ContactId", "NVARCHAR(255)", allowNull:=True)
        DatabaseUtils.AddColumn("CrmPatients", "PatientId", "UNIQUEIDENTIFIER", allowNull:=True)
        DatabaseUtils.AddColumn("CrmPatients", "Changed", "BIT", defaultValue:="0")
        DatabaseUtils.AddColumn("CrmPatients", "DateChanged", "DATETIME", allowNull:=True)
    End Sub

    Public Sub Start()
        Try
            For Each account In ObjectCrud(Of CrmInterfaces.Crm).GetList()
                Dim manager As New Manager(account.CrmID)
                ' A CRM that cannot be reached now is left out; the Manager has already logged why.
                If manager.InitializationException Is Nothing Then _managers.Add(manager)
            Next
            If _managers.Count = 0 Then Return

            _timer = New Timers.Timer(SyncInterval.TotalMilliseconds) With {.AutoReset = True}
            AddHandler _timer.Elapsed, Sub() _managers.ForEach(Sub(m) m.MainEvent())
            _timer.Start()
        Catch ex As Exception
            Logging.ReportOrLog(ex)
        End Try
    End Sub

    Public Sub [Stop]()
        _timer?.Stop()
        _managers.ForEach(Sub(m) m.StopSrvc())
    End Sub
End Class
