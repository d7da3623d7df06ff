Imports System.Threading

Public Module Retries

	Private Const Variability As Double = 0.1
	Private Const RetryInterval As Integer = 1000
	Private Const MaxTries As Integer = 5
	Private Const Decay As Double = 1.5
	Private Const MaxElapsedMs As Integer = 45 * 1000
	Private ReadOnly Rnd As Random = New Random()

	Private Function NextRandomDouble() As Double
		SyncLock Rnd
			Return Rnd.NextDouble()
		End SyncLock
	End Function

	Private ReadOnly SqlExIgnorePhrases As New List(Of String) From {
		"deadlocked",
		"network-related",
		"transport-level",
		"Please retry the operation",
		"Connection attempt timed out",
		"The timeout period elapsed prior to obtaining a connection from the pool",
		"The network path was not found",
		"Connection Timeout Expired",
		"Execution Timeout Expired",
		"an error occurred during the pre-login handshake",
		"An existing connection was forcibly closed by the remote host",
		"An unexpected network error occurred",
		"requires an open and available Connection" 'this is a common error in our DAL when we try to use SharedConnWithTrans but there's no transaction in progress. It can be transient because of all the retrying and opening/closing etc.
	}
	''' <summary>
	''' Module fields initialise in textual order, so this must stay below SqlExIgnorePhrases or it
	''' would read Nothing.
	''' </summary>
	Public ReadOnly SqlExIgnorePhrasesExclQueryTimeout As List(Of String) = SqlExIgnorePhrases.Where(Function(p) p <> "Execution Timeout Expired").ToList 'This for the use where completion of long query maybe expected to take some time.

	Public OnRetryableError As Action(Of Exception, Integer)

	Private Sub NotifyRetrying(ex As Exception, tries As Integer)
		Try
			' Handler failures are swallowed so a faulty callback cannot abort the retried
			' operation.
			OnRetryableError?.Invoke(ex, tries)
		Catch
			'Don't let errors in external code cause whatever's going on to fail.
		End Try
	End Sub

	Public Function IsTransientSqlError(ex As Exception) As Boolean
		If ex Is Nothing Then Return False

		'Look for familiar strings in the general exception type
		If SqlExIgnorePhrases.Any(Function(p) ex.Message.Contains(p)) Then Return True
		'At the end of the day, though, see if everything is a transient error. Beats having potentially nested child AggregateExceptions (from Task.WaitAll(...) etc)
		Dim aggEx = TryCast(ex, AggregateException)
		If aggEx IsNot Nothing Then
			' Every flattened inner exception must be transient, so one real error among deadlocks
			' stops a retry. An aggregate with no inner exceptions counts as transient, because
			' All is True on an empty set.
			Return aggEx.Flatten.InnerExceptions.All(AddressOf IsTransientSqlError)
		End If
		' This recurses down the InnerException chain. The Nothing check above ends it.
		Return IsTransientSqlError(ex.InnerException)
	End Function

	''' <summary>This is more general - it includes also some application level exceptions like timeouts. Don't use it for SQL-only retries</summary>
	Public Function IsTransientOrEnvironmental(ex As Exception) As Boolean
		If ex Is Nothing Then Return False
		If TypeOf ex Is TimeoutException Then Return True
		If SqlExIgnorePhrases.Any(Function(p) ex.Message.Contains(p)) Then Return True

		'At the end of the day, though, see if everything is a transient error. Beats having potentially nested child AggregateExceptions (from Task.WaitAll(...) etc)
		Dim aggEx = TryCast(ex, AggregateException)
		If aggEx IsNot Nothing Then
			Return aggEx.Flatten.InnerExceptions.All(AddressOf IsTransientOrEnvironmental)
		End If
		Return IsTransientOrEnvironmental(ex.InnerException)
	End Function

	'Retrying SQL-related ops
	Public Sub SqlRetry(a As System.Action)
		Retry(a, SqlExIgnorePhrases)
	End Sub

	''' <summary>Use this variant if you expect timeout to happen due to completion of query taking longer than usual</summary>
	Public Sub SqlRetryNoQueryTimeout(ByVal a As System.Action)
		Retry(a, SqlExIgnorePhrasesExclQueryTimeout)
	End Sub

	'Anonymous methods are technically also Delegates - therefore we can use them to cast Delegate early bound to Action
	Public Sub SqlRetry(ByVal d As [Delegate])
		' This throws InvalidCastException unless the delegate really is an Action.
		Retry(DirectCast(d, System.Action), SqlExIgnorePhrases)
	End Sub

	'Retrying SQL-related funcs with explicit return type
	Public Function SqlRetry(Of T)(ByVal f As System.Func(Of T)) As T
		Return Retry(Of T)(f, SqlExIgnorePhrases)
	End Function

	'Anonymous methods are also Delegates - therefore we can use them to cast Delegate early bound to a Func(Of T)
	Public Function SqlRetry(Of T)(ByVal d As [Delegate]) As T
		' The delegate must be a Func(Of T), or the cast throws.
		Return Retry(Of T)(CType(d, Func(Of T)), SqlExIgnorePhrases)
	End Function

	'Retrying actions
	Public Sub Retry(ByVal a As System.Action, ByVal ignorePhrase As String, ByVal ParamArray morePhrases As String())
		Dim phrases As New List(Of String) From {ignorePhrase}
		phrases.AddRange(morePhrases)
		Retry(a, phrases)
	End Sub


	'''<summary>
	'''Retry for whatever reason, regardless of exception message (BE CAREFUL, YOU MIGHT NEED TO THINK WHETHER IT'S SAFE.
	'''E.g. update statements may be updating more than the intended record if the ops is not idempotent, eg increment or values populated
	'''from a counter, fillid, etc.)
	'''</summary>
	Public Sub RetryAll(ByVal a As System.Action)
		Retry(a, DirectCast(Nothing, List(Of String)))
	End Sub


	'''<summary>
	'''Retry for whatever reason, regardless of exception message (BE CAREFUL, YOU MIGHT NEED TO THINK WHETHER IT'S SAFE.
	'''E.g. update statements may be updating more than the intended record if the ops is not idempotent, eg increment or values populated
	'''from a counter, fillid, etc.)
	'''</summary>
	Public Function RetryAll(Of T)(ByVal f As System.Func(Of T)) As T
		Return Retry(f, DirectCast(Nothing, List(Of String)))
	End Function

	'Retrying funcs with explicit return type
	Public Sub Retry(ByVal a As System.Action, ByVal ignorePhrases As List(Of String))
		' This wraps the Action as a Func returning Nothing so one retry loop serves both.
		Dim wrapper = Function()
						  a.Invoke()
						  Return Nothing
					  End Function
		Retry(Of Object)(wrapper, ignorePhrases)
	End Sub

	Public Function Retry(Of T)(ByVal f As System.Func(Of T), ByVal ignorePhrases As List(Of String)) As T

		Dim tries As Integer = 0
		Dim done As Boolean = False
		Dim lastEx As Exception = New InvalidOperationException("Never Executed")
		Dim lastRes As T = Nothing
		Dim sw = Stopwatch.StartNew

		Dim lastWorkingTime = 0L
		While tries < MaxTries And Not done
			tries += 1
			Dim now = sw.ElapsedMilliseconds

			Try
				lastRes = f()
				done = True

			Catch ex As Exception
				lastEx = ex
				lastWorkingTime = sw.ElapsedMilliseconds - now

				' Only the top-level Message is searched, with a case-sensitive Contains. Inner
				' exceptions are not examined here, unlike in IsTransientSqlError. A Nothing list
				' means every exception is retried.
				Dim shouldIgnore As Boolean = ignorePhrases Is Nothing OrElse ignorePhrases.Any(Function(ip) lastEx.Message.Contains(ip))
				' A non-matching error is rethrown at once, with its stack kept. No notification
				' and no delay happen first.
				If Not shouldIgnore Then Throw

				' This fires only when another attempt may follow, although the 45 s limit can
				' still end the loop afterwards.
				If tries < MaxTries Then NotifyRetrying(lastEx, tries)
				Dim minRandomness As Double = (1 - Variability * (1 + NextRandomDouble() * 2))
				Dim decayFactor As Double = Math.Pow(Decay, (tries - 1))
				' The delay is 1000 ms times a factor between 0.7 and 0.9 times 1.5^(tries-1).
				' That gives roughly 700–900 ms after the first failure, 1050–1350 ms after the
				' second and 2363–3038 ms after the fourth.
				Dim delay As Integer = Convert.ToInt32(RetryInterval * minRandomness * decayFactor)
				Thread.Sleep(delay)
			End Try
			' This also stops when another attempt as long as the last failed one would pass 45 s.
			' For example, at 40 s elapsed with a 6 s failing call, no further try is made.
			If done OrElse (sw.ElapsedMilliseconds + lastWorkingTime) >= MaxElapsedMs Then Exit While
		End While

		If Not done Then Throw lastEx
		Return lastRes
	End Function

	'This is in Retries for convenience. Note that delegate can be passed directly into Retry/SqlRetry etc as well.
	Public Function Debounce(ByVal func As System.Action, Optional milliseconds As Integer = 300) As System.Action

		Dim cancelToken As CancellationTokenSource = Nothing
		Return Sub()
				   Dim newToken As New CancellationTokenSource()
				   ' Exchange swaps the pending source atomically, so concurrent calls each cancel
				   ' exactly the one before them. Only the last call within the window runs func.
				   Dim prevToken = Interlocked.Exchange(cancelToken, newToken)
				   prevToken?.Cancel()

				   ' A cancelled delay does not run to completion, so its continuation is skipped.
				   ' func runs on a pool thread, and its exceptions are logged, not thrown to the
				   ' caller.
				   Task.Delay(milliseconds, newToken.Token).ContinueWith(Sub(task)
																			 Try
																				 func.Invoke
																			 Catch ex As Exception
																				 Logging.LogException(ex, "Debounce")
																			 End Try
																		 End Sub, TaskContinuationOptions.OnlyOnRanToCompletion)
			   End Sub
	End Function

	''' <summary>A wrapper method that tolerates transient SQL issues (eg network-related, deadlock, etc). 
	''' </summary>
	Public Sub RunAllWithSqlReties(ParamArray ops As System.Action())
		Dim opList = ops.ToList
		RunAll(opList.Select(Function(op) New System.Action(Sub() SqlRetry(op))).ToArray)
	End Sub

	''' <summary>Convenient way to create a named operation without having to specify type ("As KeyValuePair" is tortuous)</summary>
	Public Function NamedOp(name As String, a As System.Action) As KeyValuePair(Of String, System.Action)
		Dim kv As New KeyValuePair(Of String, System.Action)(name, a)
		Return kv
	End Function

	''' <summary>A wrapper method that tolerates transient SQL issues (eg network-related, deadlock, etc). 
	''' </summary>
	Public Sub RunAllNamedWithSqlRetries(ParamArray ops As KeyValuePair(Of String, System.Action)())

		' This uses the variant without "Execution Timeout Expired", so a slow query fails instead
		' of being rerun. RunAllWithSqlReties does retry it.
		Dim opList As List(Of KeyValuePair(Of String, System.Action)) = ops.Select(Function(kv) New KeyValuePair(Of String, System.Action)(kv.Key, Sub() SqlRetryNoQueryTimeout(kv.Value))).ToList
		RunAllNamed(opList) 'does not retry here because it doesn't know rightly which exceptions to ignore
	End Sub

	Public Sub RunAll(ParamArray ops As System.Action())
		If ops Is Nothing OrElse ops.Length = 0 Then Exit Sub
		' Unnamed operations are labelled by position, e.g. Task[0], Task[1], in error messages.
		Dim opList As List(Of KeyValuePair(Of String, System.Action)) = ops.Select(Function(op, i) New KeyValuePair(Of String, System.Action)(String.Format("Task[{0}]", i), op)).ToList
		RunAllNamed(opList)
	End Sub

	Public Sub RunAllNamed(ParamArray ops As KeyValuePair(Of String, System.Action)())
		RunAllNamed(ops.ToList)
	End Sub

	''' <summary>Run these tasks in parallel and wait until all of them complete, and collate any exceptions that happened.
	''' Helper to wait for a bunch of threads to finish (use Sql variants if tolerating transient sql problems is advised)</summary>
	Public Sub RunAllNamed(ops As IList(Of KeyValuePair(Of String, System.Action)))
		If ops Is Nothing OrElse ops.Count = 0 Then Exit Sub

		Dim names As String() = ops.Select(Function(kv) kv.Key).ToArray
		Dim tasks As Task() = ops.Select(Function(kv) Task.Run(kv.Value)).ToArray
		Dim finished As Boolean

		Try
			' WaitAll returns False on timeout without throwing. It throws an AggregateException
			' only once every task has completed and at least one faulted.
			finished = Task.WaitAll(tasks, 60000)
		Catch aex As AggregateException
			'Set local 'finished' to whether all tasks completed.
			finished = tasks.All(Function(t) t.IsCompleted)
		End Try

		'Check if any of the tasks faulted.
		Dim errors As New List(Of Exception)
		For n As Integer = 0 To tasks.Length - 1
			If tasks(n).IsFaulted AndAlso tasks(n).Exception IsNot Nothing Then
				For Each ex In tasks(n).Exception.Flatten().InnerExceptions
					' The Task.WaitAll names list is index-aligned with tasks. Each inner error is
					' wrapped with its operation name and keeps the original as InnerException.
					errors.Add(New Exception(String.Format("[{0}] {1}", names(n), ex.Message), ex))
				Next
			End If
		Next

		'If time out, figure out which were still running.
		'NB. If below line is executed after an AggregateException, then we did timeout too - because if all had completed by then, 'finished' would be True
		If Not finished Then
			Dim notDone As New List(Of String)
			For n As Integer = 0 To tasks.Length - 1
				If Not tasks(n).IsCompleted Then notDone.Add(names(n))
			Next
			Dim msg As String = String.Format("RunAll timed out after {0} ms - {1} task(s) still running: {2}.", 60000, notDone.Count, String.Join(", ", notDone))
			errors.Add(New TimeoutException(msg))

			'Observe exceptions of hanging tasks so they don't end up unobserved
			For Each t As Task In tasks.Where(Function(x) Not x.IsCompleted)
				Dim captured = t
				' Timed-out tasks are not cancelled and keep running. These continuations fire
				' only on fault, so c.Exception is never Nothing. Handling it stops a later fault
				' from surfacing as an unobserved task exception.
				captured.ContinueWith(Sub(c) c.Exception.Handle(Function(ex) True), TaskContinuationOptions.NotOnRanToCompletion Or TaskContinuationOptions.NotOnCanceled Or TaskContinuationOptions.ExecuteSynchronously)
			Next
		End If

		'If any exceptions, throw em all in an AggregateException.
		'Otherwise, all tasks completed fine.
		If errors.Any Then
			Dim ctx As String = GetCallerContext()
			Dim combined As String = String.Join(" | ", errors.Select(Function(ex) ex.Message))
			If combined = "" Then combined = "one or more operations failed or timed out"
			Throw New AggregateException($"RunAll failed (context: {ctx}) - {combined}", errors)
		End If
	End Sub

	Private ReadOnly InfraMethodNames As String() = New String() {
		"RunAll", "RunAllNamed", "RunAllWithSqlReties", "GetCallerContext", "AddAllToDataSet"
	}

	Private Function GetCallerContext() As String
		Dim st As New StackTrace(True)
		Dim frames = st.GetFrames()

		If frames Is Nothing Then Return "Unknown caller"

		' This starts at 1 to skip this method's own frame. Infrastructure methods are matched by
		' name only, so a caller's method with one of these names is skipped too.
		For i As Integer = 1 To frames.Length - 1
			Dim m = frames(i).GetMethod()
			If m Is Nothing Then Continue For

			Dim declType = m.DeclaringType?.FullName
			Dim methodName = m.Name

			If String.IsNullOrEmpty(declType) OrElse declType.StartsWith("System.") Then Continue For
			If InfraMethodNames.Contains(methodName) Then Continue For

			Dim fileName = frames(i).GetFileName()
			Dim lineNum = frames(i).GetFileLineNumber()

			' File and line are known only when debug symbols are available. Otherwise just type
			' and method are reported.
			Dim loc = If(String.IsNullOrEmpty(fileName),
						 "",
						 $" ({System.IO.Path.GetFileName(fileName)}:{lineNum})")
			Return $"{declType}.{methodName}{loc}"
		Next

		Return "Unknown caller"
	End Function

	Public Class FillDataSetParallel
		Private Class DataTableDescriptor
			Public Property TableName As String
			Public Property Sql As String
			Public Property GetFullSchema As Boolean
			Public Property IsReadOnly As Boolean
			Public Property CommandTimeout As Integer
			Public Property RetryOnQueryTimeout As Boolean = True
		End Class

		Private ReadOnly _dtDescriptors As New List(Of DataTableDescriptor)

		Public Sub AddSimple(tableName As String, Optional ByVal where As String = Nothing, Optional ByVal orderBy As String = Nothing, Optional getFullSchema As Boolean = False, Optional isReadOnly As Boolean = False)
			Dim parts As New List(Of String)
			With parts
				.Add($"SELECT * FROM {tableName}")
				' A Nothing where or orderBy omits that clause entirely.
				If where IsNot Nothing Then .Add($"WHERE {where}")
				If orderBy IsNot Nothing Then .Add($"ORDER BY {orderBy}")
			End With
			Add(tableName, String.Join(" ", parts), getFullSchema, isReadOnly)
		End Sub

		''' <summary>
		''' An omitted commandTimeout arrives as 0, because Nothing for Integer is 0.
		''' </summary>
		Public Sub Add(tableName As String, sql As String, Optional getFullSchema As Boolean = False, Optional isReadOnly As Boolean = False, Optional commandTimeout As Integer = Nothing, Optional retryOnQueryTimeout As Boolean = True)
			Dim dtd As New DataTableDescriptor With {.TableName = tableName, .Sql = sql, .GetFullSchema = getFullSchema, .IsReadOnly = isReadOnly, .CommandTimeout = commandTimeout, .RetryOnQueryTimeout = retryOnQueryTimeout}
			_dtDescriptors.Add(dtd)
		End Sub

		Public Sub ClearAll()
			_dtDescriptors.Clear()
		End Sub

		Public Sub AddAllToDataSet(ds As DataSet)
			Dim dts As New Concurrent.ConcurrentBag(Of DataTable)
			Dim acts = _dtDescriptors.Select(Function(dtd)
												 Dim fillTable = Sub()
																	 Dim dt As New DataTableWithAdapter(dtd.Sql, dtd.TableName, Nothing, dtd.GetFullSchema, False, dtd.CommandTimeout, dtd.RetryOnQueryTimeout)
																	 dt.Fill()
																	 dts.Add(dt)
																 End Sub
												 Dim kv As New KeyValuePair(Of String, System.Action)(dtd.TableName, fillTable)
												 Return kv
											 End Function).ToList
			' If any table fails or times out, RunAllNamed throws before the merge and ds stays
			' untouched.
			RunAllNamed(acts)

			MergeDtsIntoDs(dts, ds)
		End Sub

		Private Shared Sub MergeDtsIntoDs(dts As Concurrent.ConcurrentBag(Of DataTable), ds As DataSet)
			' The bag gives no order, so tables land in ds in any order. If two descriptors share
			' a name, which one survives is not fixed.
			For Each dt In dts
				If ds.Tables.Contains(dt.TableName) Then ds.Tables.Remove(dt.TableName) 'If the ds already has a table with the same name, remove the one from the dataset itself
				ds.Tables.Add(dt)
			Next
		End Sub

		''' <summary>This uses concurrency by default. Don't use this method if connection for this is expensive. 
		''' Or if connection cannot support this kind of concurrency.  (eg MySql does NOT go well with concurrent 'Fill's 
		''' on adapters sharing a single connection)</summary>
		Public Async Function AddAllToDataSetAsync(ds As DataSet) As Task
			Dim dts As New Concurrent.ConcurrentBag(Of DataTable)
			Dim tasks As Task() = _dtDescriptors.Select(Async Function(dtd)
															Dim dt As New DataTableWithAdapter(dtd.Sql, dtd.TableName, Nothing, dtd.GetFullSchema, False, dtd.CommandTimeout, dtd.RetryOnQueryTimeout)
															Await dt.FillAsync()
															dts.Add(dt)
														End Function).ToArray
			' There is no time limit here. Awaiting WhenAll rethrows only the first fault, and the
			' merge is skipped.
			Await Task.WhenAll(tasks)
			MergeDtsIntoDs(dts, ds)
		End Function

	End Class

	Public Async Function SqlRetryAsync(Of T)(f As Func(Of Task(Of T))) As Task(Of T)
		Return Await RetryAsync(f, SqlExIgnorePhrases)
	End Function

	Public Async Function RetryAsync(Of T)(f As Func(Of Task(Of T)), ignorePhrases As List(Of String)) As Task(Of T)
		Dim tries As Integer = 0
		Dim done As Boolean = False
		Dim lastEx As Exception = New InvalidOperationException("Never Executed")
		Dim lastRes As T = Nothing
		Dim sw = Stopwatch.StartNew

		Dim lastWorkingTime = 0L
		While tries < MaxTries And Not done
			Dim shouldDelay As Boolean = False
			Dim ms As Integer = 0
			tries += 1
			Dim now = sw.ElapsedMilliseconds
			Try
				lastRes = Await f.Invoke.ConfigureAwait(False)
				done = True
			Catch ex As Exception
				lastEx = ex
				lastWorkingTime = sw.ElapsedMilliseconds - now

				Dim shouldIgnore As Boolean = ignorePhrases Is Nothing OrElse ignorePhrases.Any(Function(ip) lastEx.Message.Contains(ip))
				If Not shouldIgnore Then Throw
				If tries < MaxTries Then NotifyRetrying(lastEx, tries)
				Dim minRandomness As Double = (1 - Variability * (1 + NextRandomDouble() * 2))
				Dim decayFactor As Double = Math.Pow(Decay, (tries - 1))
				ms = Convert.ToInt32(RetryInterval * minRandomness * decayFactor)
				shouldDelay = True
			End Try
			If shouldDelay Then
				' The wait sits outside the Catch because Visual Basic does not allow Await inside
				' a Catch block.
				Await Task.Delay(ms).ConfigureAwait(False)
			End If
			If done OrElse (sw.ElapsedMilliseconds + lastWorkingTime) >= MaxElapsedMs Then Exit While
		End While

		If Not done Then Throw lastEx
		Return lastRes
	End Function

End Module
