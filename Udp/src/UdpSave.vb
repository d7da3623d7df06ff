' Saves or deletes ObjectCrud records and then broadcasts a change notice for each one. A notice
' is an ObjectChangeDetails holding the cleaned id, save type and changed field names. It is
' serialized as JSON into the "Data" parameter and sent through
' SlEventsService.SharedSlEventsService, with the event type derived from the object's class name.
' DataTable saves broadcast their change sets on a background task. On the receiving side,
' ParamsToObjectChangeDetails turns parameters back into details, and OcdQueue passes them one at
' a time to a handler, dropping immediate repeats.
Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports DAL
Imports DAL.Models
Imports Newtonsoft.Json
Imports System.Threading.Tasks
Imports PubnubApi

Public Module UdpSave
    Public Sub DoUdpSave(Of T As {New, ObjectCrud(Of T)})(arg As T)
        ' With no original snapshot the object counts as Added, otherwise as Modified; both this
        ' state and the details are taken before Save runs.
        Dim s = If(arg.Original() Is Nothing, ChangeSet.States.Added, ChangeSet.States.Modified)
        Dim o = GetOcd(arg, s)
        arg.Save(True)
        SendUdp(arg, o)
    End Sub

    Public Sub DoUdpDelete(Of T As {New, ObjectCrud(Of T)})(arg As T)
        Dim o = GetOcd(arg, ChangeSet.States.Deleted)
        arg.Delete()
        SendUdp(arg, o)
    End Sub

    ''' <summary>
    ''' Maps the ChangeSet state onto SaveTypes; any state other than Deleted, Added or Modified
    ''' becomes Unknown.
    ''' </summary>
    Private Function GetOcd(Of T As {New, ObjectCrud(Of T)})(arg As T, s As ChangeSet.States) As ObjectChangeDetails
        Dim fields = arg.GetChangedFields()
        Dim state = Function()
                        Select Case s
                            Case ChangeSet.States.Deleted
                                Return SaveTypes.Delete
                            Case ChangeSet.States.Added
                                Return SaveTypes.Create
                            Case ChangeSet.States.Modified
                                Return SaveTypes.Update
                            Case Else
                                Return SaveTypes.Unknown
                        End Select
                    End Function
        Return New ObjectChangeDetails With {
            .Id = Clean.CleanGuid(arg.GetId()),
            .SaveType = state(),
            .ChangedFields = fields
        }
    End Function

    Public Sub DoUdpSaveDataTable(Of T As {New, ObjectCrud(Of T)})(dt As DataTable, Optional tableName As String = Nothing)
        ' An omitted table name falls back to the DataTable's own name.
        tableName = If(tableName, dt.TableName)
        Dim changeSets = DAL.Models.ChangeSet.SaveDataTableChanges(Of T)(dt, tableName)
        ' Nothing or an empty list means no rows changed, so nothing is broadcast.
        If changeSets Is Nothing Then Return
        If changeSets.Count = 0 Then Return

        ' Broadcasting runs on a background task and is not awaited, so the caller returns once
        ' the changes are saved.
        Task.Run(Sub() BroadcastChangeSetEvents(Of T)(changeSets))
    End Sub

    ''' <summary>
    ''' Rebuilds typed objects from each change set's row data so the same notice path as
    ''' single-object saves can be used.
    ''' </summary>
    Private Sub BroadcastChangeSetEvents(Of T As {New, ObjectCrud(Of T)})(changeSets As List(Of ChangeSet))
        For Each cs In changeSets
            Try
                Dim s = cs.GetState()
                Select Case s
                    Case ChangeSet.States.Deleted
                        Dim deleted = DatabaseUtils.NewOfType(Of T)(cs.Deleted)
                        SendUdpDeleted(deleted)
                    Case ChangeSet.States.Added
                        Dim created = DatabaseUtils.NewOfType(Of T)(cs.Modified)
                        ' For Added rows the original is built from the same data as the object;
                        ' the zero-field skip in SendUdpCreateUpdate applies only to Modified, so
                        ' creations are still sent.
                        created.SetOriginal(DatabaseUtils.NewOfType(Of T)(cs.Modified))
                        SendUdpCreateUpdate(created, s)
                    Case ChangeSet.States.Modified
                        Dim modified = DatabaseUtils.NewOfType(Of T)(cs.Modified)
                        modified.SetOriginal(DatabaseUtils.NewOfType(Of T)(cs.Original))
                        SendUdpCreateUpdate(modified, s)
                End Select
            Catch ex As Exception
                ' Each change set has its own Try, so one failing set is logged and the rest are
                ' still broadcast.
                LogExToFile("DoUdpSaveDataTable - BroadcastChangeSetEvents", ex, Nothing)
            End Try
        Next
    End Sub

    Private Sub SendUdpCreateUpdate(Of T As {New, ObjectCrud(Of T)})(arg As T, s As ChangeSet.States)
        Dim o = GetOcd(arg, s)
        ' Only Modified objects are skipped when no field differences are found; Added objects are
        ' always sent.
        If s = ChangeSet.States.Modified AndAlso o.ChangedFields.Count = 0 Then Return 'wasn't modified, null differences
        SendUdp(arg, o)
    End Sub

    Private Sub SendUdpDeleted(Of T As {New, ObjectCrud(Of T)})(arg As T)
        ' Delete notices carry an empty field list rather than Nothing.
        Dim o = New ObjectChangeDetails With {
            .Id = Clean.CleanGuid(arg.GetId()),
            .SaveType = SaveTypes.Delete,
            .ChangedFields = New List(Of String)
        }
        SendUdp(arg, o)
    End Sub
    Private Sub SendUdp(Of T As {New, ObjectCrud(Of T)})(arg As T, ocd As ObjectChangeDetails)
        ' For example, a Patient object gives "Patients", which parses to SlEventTypes.Patients
        ' (1). A class with no matching member, which is case-sensitive here, returns without
        ' sending.
        Dim typeName = $"{arg.GetType().Name}s"
        Dim event_type As Udp.SlEventTypes
        Dim typeParseOkay = [Enum].TryParse(typeName, event_type)
        If Not typeParseOkay Then Return
        Dim parameters As New Specialized.NameValueCollection From {
            {"Data", JsonConvert.SerializeObject(ocd)}
        }
        SlEventsService.SharedSlEventsService.Send(event_type, arg.GetId(), parameters)
    End Sub

    Public Function ParamsToObjectChangeDetails(params As Specialized.NameValueCollection) As ObjectChangeDetails
        ' Missing parameters or a missing "Data" entry yield Nothing, which OcdQueue.Enqueue
        ' ignores.
        If params Is Nothing Then Return Nothing
        If params("Data") Is Nothing Then Return Nothing
        Return JsonConvert.DeserializeObject(Of ObjectChangeDetails)(params("Data"))
    End Function

    Public Enum SaveTypes
        Create
        Update
        Delete
        Unknown
    End Enum

    Public Class ObjectChangeDetails
        Public Property Id As Guid
        Public Property SaveType As SaveTypes
        Public Property ChangedFields As List(Of String) = New List(Of String)

        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False
            If Me.GetType() IsNot obj.GetType() Then Return False

            Dim casted = DirectCast(obj, ObjectChangeDetails)
            ' Changed fields must match in the same order, so ["A","B"] and ["B","A"] are not
            ' equal.
            Return Me.Id = casted.Id AndAlso Me.SaveType = casted.SaveType AndAlso Me.ChangedFields.SequenceEqual(casted.ChangedFields)
        End Function

        Public Overrides Function ToString() As String
            Return $"{Me.Id} - {Me.SaveType} - [{If(Me.ChangedFields Is Nothing, "", String.Join(", ", Me.ChangedFields))}]"
        End Function
    End Class

    ''' <summary>
    ''' Runs a handler on change notices in arrival order, one at a time.
    ''' </summary>
    Public Class OcdQueue
        Private ReadOnly _queue As Queue(Of ObjectChangeDetails)
        Private ReadOnly _process As Action(Of ObjectChangeDetails)
        ''' <summary>
        ''' Set while the drain loop runs, so an Enqueue made from inside the handler only adds to
        ''' the queue and the running loop picks it up.
        ''' </summary>
        Private _queueProcessing As Boolean
        Private _lastEnqueued As ObjectChangeDetails

        Public Sub New(process As Action(Of ObjectChangeDetails))
            _queue = New Queue(Of ObjectChangeDetails)
            _process = process
        End Sub

        Public Sub Enqueue(args As SlEventArgs)
            If args Is Nothing Then Return
            Dim ocd = ParamsToObjectChangeDetails(args.Parameters)
            Enqueue(ocd)
        End Sub

        Public Sub Enqueue(ocd As ObjectChangeDetails)
            ' A notice is dropped only if it equals the last one enqueued while items are still
            ' pending. Once the queue is drained, an identical notice is processed again.
            Dim repeat As Func(Of Boolean) = Function()
                                                 If _queue.Count = 0 Then Return False
                                                 If _lastEnqueued Is Nothing Then Return False
                                                 Return ocd.Equals(_lastEnqueued)
                                             End Function

            If ocd Is Nothing Then Return
            If repeat() Then Return
            _lastEnqueued = ocd
            _queue.Enqueue(ocd)
            ProcessQueue()
        End Sub

        Private Sub ProcessQueue()
            ' A nested call returns at once; the outer loop keeps dequeuing until the queue is
            ' empty.
            If _queueProcessing Then Return

            _queueProcessing = True
            Try
                While _queue.Count > 0
                    Dim ocd = _queue.Dequeue()
                    _process(ocd)
                End While
            Finally
                ' Cleared even when the action throws, so later notices are still handled.
                _queueProcessing = False
            End Try
        End Sub
    End Class
End Module
