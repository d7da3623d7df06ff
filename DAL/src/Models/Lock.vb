' Implements named cross-process locks as rows in the Locks table, one per lock type and optional
' sub-name. A row counts as held while its Expires is at or after the database's GetDate(), and as
' free once that time has passed; the holder is identified by machine name and process id. GetLock
' makes sure the row exists, claims a free row and then re-reads it to confirm the claim, while
' RefreshLock and ReleaseLock act only on a held row the caller owns.
Namespace Models
<TableName("Locks")>
Public Class Lock
    Inherits ObjectCrud(Of Lock)
    Public Enum LockTypes
        MailChimpIxmenex
        CloudPatientCheck
        AuditLogProcessing
        WebUpdate
        SesUpdate
        LauncherUpdate
        Reconcile
        DbUpdate
        ProgramDataCleanup
        SqlMaintenance
    End Enum


    Const TableName = "Locks"
    Public Property Expires As DateTime
    Public Property LockID As Guid
    Public Property MachineName As String
    Public Property Name As String
    Public Property SubName As String
    Public Property Pid As Integer

    Public Sub New(dr As Object)
        MyBase.New(dr, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        LockID = Guid.NewGuid
        MachineName = ""
        Name = ""
    End Sub

    Public Function IsMine() As Boolean
        ' Both must match, so another process on the same machine is not treated as the owner.
        Return MachineName = Environment.MachineName AndAlso Pid = Process.GetCurrentProcess.Id
    End Function


    Public Shared Function IsLocked(type As LockTypes) As Boolean
        ' With no sub-name the filter ignores SubName, so any held row of this type counts.
        Return GetClosedLock(type, Nothing) IsNot Nothing
    End Function


    Public Sub Clear()
        MachineName = ""
        Pid = 0
        ' A date in the past makes the row free again for GetOpenLock.
        Expires = New Date(2000, 1, 1)
    End Sub

    ''' <summary>
    ''' Gets the lock.  Returns true if the lock is otherwise free or if I already own the lock (I'll get the lock)
    ''' </summary>
    Public Shared Function GetLock(type As LockTypes, duration As TimeSpan, Optional subName As String = Nothing) As Boolean
        ' Guarantees there is a row to claim, since a claim only updates an existing expired row.
        EnsureLockExists(type, subName)
        Dim myLock = GetClosedLock(type, subName)
        If myLock IsNot Nothing Then
            If Not myLock.IsMine Then
                Return False
            End If
            ' it's mine, refresh it.
            Return RefreshLock(type, duration, subName)
        End If

        myLock = GetOpenLock(type, subName)
        If myLock Is Nothing Then
            Return False
        End If

        Try
            With myLock
                .MachineName = Environment.MachineName
                .Pid = Process.GetCurrentProcess.Id
                ' Expiry is the server time plus the duration; for example, 5 minutes taken at
                ' 10:00 holds until 10:05 unless refreshed.
                .Expires = MyDateAndTime.GetServerTime + duration
                .Save(True)

            End With

        Catch ex As Exception
            ' someone else probably got an update in first.
        End Try
        ' Re-reading decides the outcome: if two processes claim the same free row, only the one
        ' whose values end up stored sees itself as owner, and a swallowed save failure shows up
        ' here as False.
        Dim myNewLock = GetClosedLock(type, subName)
        Return myNewLock IsNot Nothing AndAlso myNewLock.IsMine
    End Function

    Public Shared Function HolderMachineName(type As LockTypes, Optional subName As String = Nothing) As String
        Dim myLock = GetClosedLock(type, subName)
        ' Returns Nothing both when the lock is free and when the caller holds it.
        If myLock Is Nothing OrElse myLock.IsMine Then Return Nothing
        Return myLock.MachineName
    End Function


    Public Shared Function RefreshLock(type As LockTypes, duration As TimeSpan, Optional subName As String = Nothing) As Boolean
        Dim myLock = GetClosedLock(type, subName)
        If myLock Is Nothing Then
            Return False
        End If
        With myLock
            If Not .IsMine Then
                Return False
            End If
            .Expires = MyDateAndTime.GetServerTime() + duration
            .Save(True)
        End With
        Return True
    End Function

    Public Shared Sub ReleaseLock(type As LockTypes, Optional subName As String = Nothing, Optional evenIfNotMine As Boolean = False)
        Dim myLock = GetClosedLock(type, subName)
        If myLock Is Nothing Then Exit Sub
        With myLock
            ' evenIfNotMine lets a caller clear a lock held by another machine or process.
            If Not evenIfNotMine AndAlso Not .IsMine Then
                Exit Sub
            End If
            .Clear()
            .Save(True)
        End With
    End Sub

    Private Shared Function GetClosedLock(type As LockTypes, subName As String) As Lock
        Dim l As New List(Of String)
        l.Add($"Name = '{type}'")
        ' Single quotes in the sub-name are doubled for the SQL literal; the type is stored and
        ' matched by its enum name.
        If subName IsNot Nothing Then l.Add($"SubName = '{subName.Replace("'", "''")}'")

        l.Add($"Expires >= GetDate()")
        Dim where = String.Join(" AND ", l)

        Return GetOne(where, Nothing)
    End Function

    Public Shared Function GetOpenLock(type As LockTypes, Optional subName As String = Nothing) As Lock
        Dim l As New List(Of String)
        l.Add($"Name = '{type}'")
        If subName IsNot Nothing Then l.Add($"SubName = '{subName.Replace("'", "''")}'")
        l.Add($"Expires < GetDate()")
        Dim where = String.Join(" AND ", l)

        Return GetOne(where, Nothing)
    End Function

    Private Shared Sub EnsureLockExists(type As LockTypes, subName As String)
        Dim l As New List(Of String)
        l.Add($"Name = '{type}'")
        If subName IsNot Nothing Then l.Add($"SubName = '{subName.Replace("'", "''")}'")
        Dim where = String.Join(" AND ", l)

        Dim myLock = GetOne(where, Nothing)
        If myLock Is Nothing Then
            myLock = New Lock
            With myLock
                .Name = type.ToString
                .SubName = subName
                ' A new row is created already expired, so it starts out free.
                .Expires = New Date(2000, 1, 1)
                .Save(True)
            End With
        End If

    End Sub


End Class
End Namespace
