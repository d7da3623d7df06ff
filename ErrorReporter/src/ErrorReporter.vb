' Sends errors and messages from the application to Sentry, and turns exceptions, data tables,
' rows, SQL commands and object properties into readable text for reports. The constructor sets up
' the global SentrySdk with a BeforeSend hook that drops sentinel messages and repeats, then hands
' product details to ErrorLogUtil. SendError and SendMessage attach extra context, tags and user
' to the scope and pick a severity from a shared list of notification patterns. The throttle
' dictionary and its cleanup timestamp are Shared, so every instance and thread draws on the same
' one-hour suppression state. The formatting helpers are Shared and stateless, and most of them
' return a failure text instead of throwing.
Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports DAL
Imports Sentry
Imports Sentry.Protocol

Public Class ErrorReporter

    ''' <summary>
    ''' Maps "Type|Message" to the time that pair was last let through to Sentry; suppressed repeats
    ''' do not update it.
    ''' </summary>
    Private Shared ReadOnly _recentReports As New ConcurrentDictionary(Of String, DateTime)
    Private Shared ReadOnly _throttleWindow As TimeSpan = TimeSpan.FromHours(1)
    ''' <summary>
    ''' Time of the last sweep of expired throttle entries; a sweep runs at most once every 30
    ''' minutes.
    ''' </summary>
    Private Shared _lastThrottleCleanup As DateTime = DateTime.UtcNow

    Sub New(productName As String, productVersion As String)
        ' Sentry is set up before ErrorLogUtil gets the product details. SentrySdk.Init is global,
        ' so each new instance sets it up again.
        InitSentryTransport()
        ErrorLogUtil.InitSystemInfo(productName, productVersion)
    End Sub

    Private Sub InitSentryTransport()
        SentrySdk.Init(Sub(ss)
                           ss.Dsn = "https://YOUR_PUBLIC_KEY@YOUR_SENTRY_HOST/YOUR_PROJECT_ID"
                           ss.AttachStacktrace = True
                           ss.StackTraceMode = StackTraceMode.Enhanced
                           ss.SendDefaultPii = True
                           ss.Debug = True
                           ss.DiagnosticLevel = SentryLevel.Info
                           ss.DiagnosticLogger = New SentryFileLogger(SentryLevel.Info)
                           ' BeforeSend runs on every outgoing event, including ones raised
                           ' outside this class. Returning Nothing drops the event, and returning
                           ' evt sends it.
                           ss.SetBeforeSend(Function(evt)
                                                Try
                                                    ' Type and value come from the first Sentry
                                                    ' exception only; events with neither fall back to
                                                    ' the "Message" type and the formatted or raw
                                                    ' message text.
                                                    Dim stypename As String = evt.SentryExceptions?.FirstOrDefault?.Type
                                                    Dim svalue As String = evt.SentryExceptions?.FirstOrDefault?.Value
                                                    If stypename Is Nothing AndAlso svalue Is Nothing Then
                                                        stypename = "Message"
                                                        svalue = If(evt.Message?.Formatted, evt.Message?.Message)
                                                    End If
                                                    ErrorLogger.LogToFile("ErrorReporter.Sentry", $"BeforeSend EventId={evt.EventId} Level={evt.Level} Type={stypename} Msg={svalue}", Nothing, False, 3)
                                                    ' Events whose value is exactly one of these two
                                                    ' sentinel texts are dropped without being counted
                                                    ' toward throttling.
                                                    If svalue = "Don't report" OrElse svalue = "Don't log or report" Then
                                                        ErrorLogger.LogToFile("ErrorReporter.Sentry", $"BeforeSend suppressed (sentinel) Type={stypename} Msg={svalue}", Nothing, False, 3)
                                                        Return Nothing
                                                    End If
                                                    If IsThrottledDuplicate(stypename, svalue) Then
                                                        ErrorLogger.LogToFile("ErrorReporter.Sentry", $"BeforeSend suppressed (throttled <= 1/hr) Type={stypename} Msg={svalue}", Nothing, False, 3)
                                                        Return Nothing
                                                    End If
                                                Catch
                                                End Try
                                                Return evt
                                            End Function)
                       End Sub)
    End Sub

    ''' <summary>
    ''' Takes the subject from the calling method's name, found by skipping skipFrames stack frames,
    ''' so a wrapper that adds call layers must raise skipFrames.
    ''' </summary>
    Public Sub SendError(ex As Exception, Optional additionalInfo() As String = Nothing, Optional skipFrames As Integer = 3)
        SendError(ErrorLogger.GetSourceName(skipFrames), ex, additionalInfo)
    End Sub

    Public Sub SendError(subject As String, ex As Exception, ParamArray additionalInfo() As String)
        ' Reports nothing when ErrorLogUtil.IgnoreExceptions matches the exception against the
        ' shutdown text.
        If ErrorLogUtil.IgnoreExceptions(ex, {"SHUTDOWN is in progress"}) Then Return
        Try
            SentrySdk.CaptureException(ex,
                                       Sub(scope)
                                           If additionalInfo IsNot Nothing Then
                                               ' Extra strings become numbered keys in one context;
                                               ' for example {"a","b"} gives Item0=a and Item1=b.
                                               scope.Contexts("AdditionalInfo") =
                                                    additionalInfo.Select(Function(s, i) New KeyValuePair(Of String, String)($"Item{i}", s)).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value)
                                           End If
                                           If ex.Data IsNot Nothing AndAlso ex.Data.Count > 0 Then
                                               Dim exceptionData As New Dictionary(Of String, String)
                                               For Each key As Object In ex.Data.Keys
                                                   ' Keys are turned into strings, so two keys with the
                                                   ' same ToString text collapse into one entry and the
                                                   ' later value wins. Nothing keys are skipped.
                                                   If key IsNot Nothing Then
                                                       exceptionData(key.ToString()) = Convert.ToString(ex.Data(key))
                                                   End If
                                               Next
                                               ' The context is added only when some non-Nothing
                                               ' key was copied.
                                               If exceptionData.Count > 0 Then
                                                   scope.Contexts("ExceptionData") = exceptionData
                                               End If
                                           End If
                                           Dim isNotificationMessage As Boolean = IsNotification(subject, ex.Message)
                                           Dim isNotificationHResult As Boolean = NotificationHResults.Any(Function(nhr) ex.HResult = nhr)
                                           ' An exception is downgraded to Info when its subject
                                           ' or message contains a notification pattern, or when
                                           ' its HResult is in NotificationHResults; otherwise it
                                           ' is an Error.
                                           scope.Level = If(isNotificationMessage OrElse isNotificationHResult, SentryLevel.Info, SentryLevel.Error)
                                           ErrorLogUtil.SetSentryTags(scope)
                                           ErrorLogUtil.SetSentryUser(scope)
                                       End Sub)
        Catch captureEx As Exception
            ' The original exception is written to the file log as well, so it is not lost when
            ' the SDK itself fails. Errors from the file logger are ignored.
            Try
                ErrorLogger.LogToFile("ErrorReporter.Sentry", "SendError failed inside Sentry SDK", captureEx, Nothing, False)
                ErrorLogger.LogToFile("ErrorReporter.Sentry", "Original exception that failed to report", ex, Nothing, False)
            Catch
            End Try
        End Try
    End Sub

    Public Sub SendDataGridViewDataError(subject As String, sender As Object, e As DataGridViewDataErrorEventArgs)
        ' The parsed grid details become the extra strings of the report. Parsing also sets
        ' e.ThrowException to False, so the grid does not rethrow.
        Dim additionalInfo As String() = ParseDataGridViewDataError(sender, e).ToArray()
        SendError(subject, e.Exception, additionalInfo)
    End Sub

    Private Shared ReadOnly NotificationHResults As New List(Of Integer) From {-2146232060}
    ''' <summary>
    ''' Matched case-insensitively as substrings of a subject or message, so a short entry such as
    ''' "notification" matches any text that contains that word.
    ''' </summary>
    Private Shared ReadOnly NotificationMessages As New List(Of String) From {
        "notification",
        "Unable to secure lock for download.",
        "Released V3.2.0",
        "CancellationTokenSource has been disposed",
        "Patient is not linked to Rendavio client",
        "malformed product barcode(s) corrected",
        "Engine - Slow CreateMapAsync"
        }


    ''' <summary>
    ''' Rate-limits per (Type,Value) to at most one event per throttle window.
    ''' </summary>
    Private Shared Function IsThrottledDuplicate(exceptionType As String, exceptionMessage As String) As Boolean
        ' Type and message together form the key, so the same message under a different exception
        ' type is throttled on its own.
        Dim key = $"{exceptionType}|{exceptionMessage}"
        Dim nowUtc = DateTime.UtcNow

        Dim firstSeen As DateTime
        ' The check and the update sit under one lock, so two threads with the same key cannot
        ' both see it as new and both report it.
        SyncLock _recentReports
            ' For example, a pair sent at 10:00 is dropped at 10:40, since 40 minutes is under the
            ' one-hour window. At 11:05 it is sent again and the stored time resets to 11:05.
            If _recentReports.TryGetValue(key, firstSeen) AndAlso nowUtc - firstSeen < _throttleWindow Then
                Return True
            End If

            _recentReports(key) = nowUtc
        End SyncLock

        ' The sweep runs outside the lock; enumerating a ConcurrentDictionary while other threads
        ' write to it does not throw.
        If (nowUtc - _lastThrottleCleanup).TotalMinutes > 30 Then
            _lastThrottleCleanup = nowUtc

            ' Entries older than the window can no longer suppress anything, so removing them only
            ' bounds memory. Enumeration is copied with ToList before removal.
            For Each k In _recentReports.Where(Function(kvp) nowUtc - kvp.Value > _throttleWindow).ToList()
                _recentReports.TryRemove(k.Key, Nothing)
            Next
        End If

        Return False
    End Function

    ''' <summary>Returns the matched notification pattern (for Sentry fingerprint), or Nothing if neither subject nor message matches.</summary>
    Private Shared Function MatchedNotification(subject As String, message As String) As String
        ' Lower-cases both sides for a case-insensitive substring test and returns the first list
        ' entry that matches.
        Dim matchNotif = Function(s As String) NotificationMessages.FirstOrDefault(Function(nm) s.ToLower.Contains(nm.ToLower))
        ' The subject is checked first; the message is tried only when the subject matches
        ' nothing.
        Return If(matchNotif(subject), matchNotif(message))
    End Function

    Private Shared Function IsNotification(subject As String, message As String) As Boolean
        Return MatchedNotification(subject, message) IsNot Nothing
    End Function

    Public Sub SendMessage(message As String, Optional additionalInfo() As String = Nothing, Optional skipFrames As Integer = 3)
        SendMessage(ErrorLogger.GetSourceName(skipFrames), message, additionalInfo)
    End Sub

    Public Sub SendMessage(subject As String, message As String, Optional additionalInfo() As String = Nothing)
        ' Subject and message are joined on two lines into one captured text.
        Dim text = $"{subject}{vbNewLine}{message}"
        Try
            SentrySdk.CaptureMessage(text,
                                     Sub(scope)
                                         If additionalInfo IsNot Nothing Then
                                             scope.Contexts("AdditionalInfo") =
                                                  additionalInfo.Select(Function(s, i) New KeyValuePair(Of String, String)($"Item{i}", s)).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value)
                                         End If
                                         Dim notificationMatch As String = MatchedNotification(subject, message)
                                         ' Messages are Warning unless they match a notification
                                         ' pattern, which makes them Info.
                                         scope.Level = If(notificationMatch IsNot Nothing, SentryLevel.Info, SentryLevel.Warning)
                                         If notificationMatch IsNot Nothing Then
                                             ' Grouping by the matched pattern instead of the full
                                             ' text puts every message that matches the same
                                             ' pattern into one Sentry issue, whatever else its
                                             ' text contains.
                                             scope.SetFingerprint({"notification", notificationMatch})
                                         End If
                                         ErrorLogUtil.SetSentryTags(scope)
                                         ErrorLogUtil.SetSentryUser(scope)
                                     End Sub,
                                     SentryLevel.Info)
        Catch sendEx As Exception
            Try
                ErrorLogger.LogToFile("ErrorReporter.Sentry", $"SendMessage failed inside Sentry SDK (subject={subject})", sendEx, Nothing, False)
            Catch
            End Try
        End Try
    End Sub

    Public Shared Function GetAllExceptionMessages(ex As Exception) As String
        Dim sb As New StringBuilder()
        ' Walks the exception tree depth-first, one line per exception.
        AppendExceptionMessages(sb, ex, True)
        Return sb.ToString()
    End Function

    Private Shared Sub AppendExceptionMessages(sb As StringBuilder, ex As Exception, Optional isTopLevel As Boolean = False)
        ' Only the top message is unprefixed; all nested messages get the same " - " prefix at any
        ' depth. For example, an AggregateException "A" holding "B" and "C" gives "A", " - B", " -
        ' C".
        sb.AppendLine(If(isTopLevel, ex.Message, $" - {ex.Message}"))
        Dim aggrEx = TryCast(ex, AggregateException)

        ' An AggregateException is expanded through InnerExceptions instead of InnerException, so
        ' every inner failure is listed, not only the first.
        If aggrEx IsNot Nothing Then
            For Each i In aggrEx.InnerExceptions
                AppendExceptionMessages(sb, i)
            Next
        ElseIf ex.InnerException IsNot Nothing Then
            AppendExceptionMessages(sb, ex.InnerException)
        End If
    End Sub

    Public Shared Function ParseDataGridViewDataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs) As List(Of String)
        Dim additionalInfo As New List(Of String) From {
            $"ColumnIndex: {e.ColumnIndex}",
            $"RowIndex: {e.RowIndex}"
            }

        With additionalInfo
            ' Contexts other than these four add no context line.
            Select Case e.Context
                Case DataGridViewDataErrorContexts.Commit
                    additionalInfo.Add("Commit error")
                Case DataGridViewDataErrorContexts.CurrentCellChange
                    additionalInfo.Add("Cell change")
                Case DataGridViewDataErrorContexts.Parsing
                    additionalInfo.Add("Parsing error")
                Case DataGridViewDataErrorContexts.LeaveControl
                    additionalInfo.Add("Leave control error")
            End Select
            ' For a ConstraintException the row and cell get error text, so the grid shows an
            ' error marker. This needs sender to be the DataGridView and both indices to point
            ' into it.
            If TypeOf e.Exception Is System.Data.ConstraintException Then
                Dim view = DirectCast(sender, DataGridView)
                view.Rows(e.RowIndex).ErrorText = "an error"
                view.Rows(e.RowIndex).Cells(e.ColumnIndex).ErrorText = "an error"
            End If
            ' Marks the error as handled, so the grid does not throw it after the event.
            e.ThrowException = False
            Return additionalInfo
        End With
    End Function

    Public Shared Function DataTableToString(table As DataTable) As String
        If IsNothing(table) Then
            Return "Nothing"
        Else
            Try
                Dim tableString As New StringBuilder
                tableString.AppendLine($"Table name: {table.TableName}")
                ' Output is a table-name line, a tab-separated header line, then one line per row.
                ' Every value, including the last, is followed by a tab.
                For Each col As DataColumn In table.Columns
                    tableString.Append(col.ColumnName & vbTab)
                Next
                tableString.AppendLine()
                For Each r As DataRow In table.Rows
                    ' Rows that DatabaseUtils.RowIsInValid flags are skipped by jumping to the
                    ' label at the end of the loop body.
                    If DatabaseUtils.RowIsInValid(r) Then
                        GoTo NextRow
                    End If
                    For Each item As Object In r.ItemArray
                        ' DBNull and Nothing get placeholder words, so they can be told apart from
                        ' an empty string.
                        If IsDBNull(item) Then
                            tableString.Append("DBNull" & vbTab)
                        ElseIf IsNothing(item) Then
                            tableString.Append("Nothing" & vbTab)
                        Else
                            tableString.Append(item.ToString() & vbTab)
                        End If
                    Next
                    tableString.AppendLine()
NextRow:
                Next
                Return tableString.ToString
            Catch ex As Exception
                Return "Failed to parse table: " & ex.Message
            End Try
        End If
    End Function

    Public Shared Function DataViewToString(view As DataView) As String
        Try
            If Not IsNothing(view) Then
                Dim result As String = ""
                For Each col As DataColumn In view.Table.Columns
                    result &= col.ColumnName & vbTab
                Next
                result += vbCrLf
                ' Rows are read in the view's order and through its filter, so the output matches
                ' what the view shows, not the whole table.
                For n As Integer = 0 To view.Count - 1
                    Dim row As DataRow = view(n).Row
                    If DatabaseUtils.RowIsInValid(row) Then
                        Continue For
                    End If
                    For Each item In row.ItemArray
                        If IsDBNull(item) Then
                            result += "DBNull" & vbTab
                        ElseIf IsNothing(item) Then
                            result += "Nothing" & vbTab
                        Else
                            result &= item.ToString() & vbTab
                        End If
                    Next
                    result += vbCrLf
                Next
                Return result
            Else
                Return "Nothing"
            End If

        Catch ex As Exception
            Return "Unable to parse dataview: " & ex.Message
        End Try
    End Function

    Public Shared Function DataRowToString(row As DataRow) As String
        Try
            If Not IsNothing(row) Then
                ' Deleted and detached rows return early, because reading the current values of a
                ' deleted row throws.
                If row.RowState = DataRowState.Deleted Then
                    Return "Row is deleted."
                ElseIf row.RowState = DataRowState.Detached Then
                    Return "Row is detached"
                End If
                Dim str As New StringBuilder
                For Each col As DataColumn In row.Table.Columns
                    str.Append(col.ColumnName)
                    str.Append(ControlChars.Tab)
                Next
                str.AppendLine()
                For Each item As Object In row.ItemArray
                    If IsDBNull(item) Then
                        str.Append("DBNull")
                    ElseIf IsNothing(item) Then
                        str.Append("Nothing")
                    Else
                        str.Append(item.ToString())
                    End If
                    str.Append(ControlChars.Tab)
                Next
                str.AppendLine()

                Return str.ToString()
            Else
                Return "Nothing"
            End If

        Catch ex As Exception
            Return "Failed to render datarow as string: " & ex.Message
        End Try
    End Function

    Public Shared Function DataRowViewToString(row As DataRowView) As String
        If IsNothing(row) Then
            Return "Nothing"
        End If
        ' For an invalid row only its RowState name is returned, for example "Deleted".
        If DatabaseUtils.RowIsInValid(row.Row) Then
            Return row.Row.RowState.ToString
        End If
        Dim result As String = ""
        For Each col As DataColumn In row.Row.Table.Columns
            result &= col.ColumnName & vbTab
        Next
        result += vbCrLf
        ' Values are read through the DataRowView indexer, which gives the view's row version.
        ' Unlike the other row helpers, this one has no Try, so errors reach the caller.
        For i As Integer = 0 To row.Row.ItemArray.Length - 1
            If IsDBNull(row(i)) Then
                result += "DBNull" & vbTab
            ElseIf IsNothing(row(i)) Then
                result += "Nothing" & vbTab
            Else
                result = result & row(i).ToString() & vbTab
            End If
        Next
        result += vbCrLf
        Return result
    End Function

    Public Shared Function GetFullStringForDeleteCommand(cmd As SqlClient.SqlCommand) As String
        Dim fullQuery As String = cmd.CommandText
        Dim p As SqlClient.SqlParameter
        ' Parameters are replaced from last to first. When they were added in order, @p10 is
        ' replaced before @p1, which is its prefix, so @p1 cannot damage it.
        For c As Integer = cmd.Parameters.Count - 1 To 0 Step -1
            p = cmd.Parameters(c)
            ' Each value is wrapped in single quotes as text, so the result is for reading in
            ' logs, not for running.
            fullQuery = fullQuery.Replace(p.ParameterName, "'" & p.Value.ToString() & "'")
        Next

        Return fullQuery
    End Function


    Public Shared Function ParamsListToString(list As SqlClient.SqlParameterCollection) As String
        If list Is Nothing Then
            Return "Parameter List is Nothing"
        End If
        Dim result As New StringBuilder
        Dim v As String
        For Each param As SqlClient.SqlParameter In list
            If param.Value Is Nothing Then
                v = "--Nothing--"
            Else
                Try
                    v = param.Value.ToString()
                Catch ex As Exception
                    v = ex.Message
                End Try
            End If
            ' Names are padded to 20 characters so the values line up, for example "@Id" padded,
            ' then "= 5 (Int)".
            result.AppendLine($"{param.ParameterName.PadRight(20)} = {v} ({param.SqlDbType.ToString})")
        Next
        Return result.ToString
    End Function

    Public Shared Function SqlCommandToString(command As SqlClient.SqlCommand) As String
        Try
            Dim result As New StringBuilder
            result.AppendLine($"Command: {command.CommandText}")
            result.AppendLine($"Connection: {command.Connection.ToString()}")
            result.AppendLine(ParamsListToString(command.Parameters))
            Return result.ToString()
        Catch ex As Exception
            Return "Failed to convert SQLCommand"
        End Try

    End Function

    Public Shared Function ObjectPropertiesToString(myObject As Object) As String
        If (myObject Is Nothing) Then
            Return "Nothing"
        End If
        Dim sb As New StringBuilder
        Try
            ' Lists only public properties.
            Dim propInfo As PropertyInfo() = myObject.[GetType]().GetProperties()
            Dim v As Object
            For n As Integer = 0 To propInfo.Length - 1
                Dim p As PropertyInfo = propInfo(n)
                ' Indexed properties would need arguments to read, so they are labeled "<array>"
                ' instead of being read.
                If p.GetIndexParameters().Length = 0 Then
                    v = p.GetValue(myObject, Nothing)
                    If v Is Nothing Then
                        sb.AppendLine($"{p.Name.PadRight(20)}: {"<Nothing>"}")
                    Else
                        sb.AppendLine($"{p.Name.PadRight(20)}: {v.ToString()}")
                    End If
                Else
                    sb.AppendLine($"{p.Name.PadRight(20)}: {"<array>"}")
                End If
                p = Nothing
            Next
            Return sb.ToString()
        Catch ex As Exception
            Return "Failed to get Object Properties: " & ex.Message
        End Try
    End Function


End Class
