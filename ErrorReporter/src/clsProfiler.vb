' Times a named operation as a series of steps and saves the results to the Profiling and
' ProfilingSteps tables. The constructor reads only the table schemas to build one profile row and
' an empty steps table, then records "Start Profile". AddStep appends rows in order while the
' stopwatch runs. EndProfile records the final step and writes the profile row and all step rows
' in one pass.
Imports DAL
Imports DAL.Models
Imports System.Linq

Public Class clsProfiler
    Private _profileId As Guid
    Private _dtProfilingSteps As DataTable
    Private _dtProfiling As DataTable
    Private _drProfiling As DataRow
    Private _stopwatch As Stopwatch
    Private _connString As String
    Private _ordinal As Integer
    Private _lastElapsedMs As Long

    Public Sub New(connString As String, eventName As String, machine As String, userId As Guid, patientId As Guid)

        _connString = connString

        ' Get 'empty' profile rows
        Using conn As New SqlClient.SqlConnection(connString)
            Dim da As New SqlClient.SqlDataAdapter("Select * from Profiling", conn)

            _dtProfiling = New DataTable
            ' FillSchema loads columns and keys but no rows, giving typed empty tables for the new
            ' rows.
            da.FillSchema(_dtProfiling, SchemaType.Source)

            ' The profile row is created but added to its table only in EndProfile, so it is
            ' inserted once, at save time.
            _drProfiling = _dtProfiling.NewRow

            ' Set fields
            _profileId = Guid.NewGuid
            _drProfiling("ProfilingID") = _profileId
            _drProfiling("Event") = eventName
            _drProfiling("Machine") = machine
            _drProfiling("UserID") = userId
            _drProfiling("PatientID") = patientId
            _drProfiling("StartTime") = DateTime.Now
            _drProfiling("EndTime") = DateTime.Now
            _drProfiling("Duration") = 0

            da = New SqlClient.SqlDataAdapter("Select * from ProfilingSteps", conn)

            _dtProfilingSteps = New DataTable
            da.FillSchema(_dtProfilingSteps, SchemaType.Source)
        End Using

        ' Start stopwatch
        _ordinal = 0
        _stopwatch = New Stopwatch
        ' Added before the stopwatch starts, so "Start Profile" always gets ordinal 1 and a
        ' duration of 0.
        AddStep("Start Profile")
        _stopwatch.Start()
    End Sub

    ''' <summary>
    ''' The duration stored is the time since the previous step, not the time since the start. Steps
    ''' taken at 120 ms and 450 ms get durations of 120 and 330.
    ''' </summary>
    Public Sub AddStep(stepName As String)
        Dim elapsedMs As Long = _stopwatch.ElapsedMilliseconds
        _ordinal += 1

        ' Add to dt
        Dim row As DataRow = _dtProfilingSteps.NewRow
        row("ProfilingStepID") = Guid.NewGuid
        row("ProfilingID") = _profileId
        row("Ordinal") = _ordinal
        row("Step") = stepName
        row("Duration") = elapsedMs - _lastElapsedMs
        _lastElapsedMs = elapsedMs

        _dtProfilingSteps.Rows.Add(row)
    End Sub

    Public Sub EndProfile()
        ' The stopwatch stops first, so "End Profile" measures the gap since the last step and the
        ' total matches the profile's Duration.
        _stopwatch.Stop()
        AddStep("End Profile")

        Try
            ' Save results
            Using conn As New SqlClient.SqlConnection(_connString)
                _drProfiling("EndTime") = DateTime.Now
                _drProfiling("Duration") = _stopwatch.ElapsedMilliseconds
                _dtProfiling.Rows.Add(_drProfiling)
                Using da As New SqlClient.SqlDataAdapter("Select * from Profiling", conn)
                    ' The command builder creates INSERT commands from each SELECT, so every added
                    ' row is written. Any save error is discarded.
                    Dim cb As New SqlClient.SqlCommandBuilder(da)
                    da.Update(_dtProfiling)
                End Using

                Using da As New SqlClient.SqlDataAdapter("Select * from ProfilingSteps", conn)
                    Dim cb As New SqlClient.SqlCommandBuilder(da)
                    da.Update(_dtProfilingSteps)
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

End Class
