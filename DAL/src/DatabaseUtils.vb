' Shared data-access helpers built on SqlClient and ADO.NET DataTables. Each execute and load
' method wraps its work in a delegate that opens its own connection, or uses a connection the
' caller passes in, and hands that delegate to Retries.SqlRetry or SqlRetryAsync. The typed scalar
' helpers pass the raw result through the matching Clean conversion. The table helpers load,
' compare and copy DataTables in place, so tables already bound elsewhere keep their identity.
' Schema helpers build DDL text and run it through ExecuteNonQuery. Module-level state is shared
' by every caller for the life of the process: the scalar cache, two column-name caches, the lazy
' version check and the configured flag.
Imports DAL.Models
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Text
Imports System.Text.RegularExpressions

Public Module DatabaseUtils
    ''' <summary>
    ''' Upper bound on the summed parameter count of the commands that ChunkCommandsByParamLimit
    ''' groups together. A single command with more parameters than this still forms a chunk of its
    ''' own.
    ''' </summary>
    Private Const MaxParamsPerBatch As Integer = 1800
    ''' <summary>
    ''' Nothing means not yet checked. RendavioSyncConfigured fills it once and keeps it for the
    ''' process.
    ''' </summary>
    Private _rendavioSyncConfigured As Boolean?
    ''' <summary>
    ''' Scalar result cache keyed by the exact SQL text. ExecuteScalar and ExecuteScalarAsync read
    ''' it before touching the database, and they write to it only when cacheSec is greater than
    ''' zero.
    ''' </summary>
    Private ReadOnly _sqlCache As New Cache(Of Object)
    ''' <summary>
    ''' Evaluated once, on the first read of SqlSupportsMaxGrantPercent. It reads the server version
    ''' string and compares its first and third dot-separated fields. For example, '12.0.5000.0'
    ''' gives major 12 and build 5000, which passes the build &gt;= 5000 test. Any query or parse
    ''' failure is caught and yields False, and that False is then kept for the rest of the process
    ''' just like a real answer.
    ''' </summary>
    Private ReadOnly _sqlSupportsMaxGrantPercent As New Lazy(Of Boolean)(
        Function()
            Try
                Dim ver As String = ExecuteScalarAsString("SELECT CAST(SERVERPROPERTY('ProductVersion') AS nvarchar(32))")
                Dim parts As String() = ver.Split("."c)
                ' Without a third field there is no build number to compare, so the answer is
                ' False.
                If parts.Length < 3 Then Return False
                Dim major As Integer = CInt(parts(0))
                Dim build As Integer = CInt(parts(2))
                ' A major of 13 or more needs no build check. For majors 12 and 11 the build must
                ' reach its threshold, so '11.0.6019.0' gives False and '11.0.6020.0' gives True.
                ' Every lower major gives False.
                Select Case major
                    Case Is >= 13
                        Return True
                    Case 12
                        Return build >= 5000
                    Case 11
                        Return build >= 6020
                    Case Else
                        Return False
                End Select
            Catch
                Return False
            End Try
        End Function)
    ''' <summary>
    ''' Serialises only the SQL-string overload of AddDataTableToDataSet. No other member takes this
    ''' lock.
    ''' </summary>
    Private ReadOnly MyLock As New Object()
    ''' <summary>
    ''' The master connection string is used only when asked for. Methods here that take neither a
    ''' connection nor this flag read Properties.SlbeConnectionString directly.
    ''' </summary>
    Public Function GetConnectionString(Optional useMasterConnection As Boolean = False) As String
        If useMasterConnection Then
            Return Connection.MasterConnectionString
        End If
        Return Properties.SlbeConnectionString
    End Function

    ''' <summary>
    ''' Opens and disposes its own connection inside the delegate, so every invocation by the retry
    ''' helper starts with a fresh connection. The result is the rows-affected count from
    ''' ExecuteNonQuery.
    ''' </summary>
    Public Function ExecuteNonQuery(sql As String, Optional timeoutSec As Integer = 30, Optional useMasterConnection As Boolean = False) As Integer
        Dim MyFunc = Function() As Integer
                         Dim connString = GetConnectionString(useMasterConnection)
                         Using conn As New SqlConnection(connString), myCmd As New SqlCommand(sql, conn)
                             conn.Open()
                             myCmd.CommandTimeout = timeoutSec
                             Return myCmd.ExecuteNonQuery()
                         End Using
                     End Function
        Return Retries.SqlRetry(Of Integer)(MyFunc)
    End Function

    ''' <summary>
    ''' Runs on the caller's connection and optional transaction. The connection is opened if it is
    ''' not already open, but this method never closes it, so the caller keeps ownership. A
    ''' transaction passed in must belong to conn.
    ''' </summary>
    Public Function ExecuteNonQuery(sql As String, conn As SqlConnection, Optional trans As SqlTransaction = Nothing, Optional timeoutSec As Integer = 30) As Integer
        Dim MyFunc = Function() As Integer
                         If conn.State <> ConnectionState.Open Then
                             conn.Open()
                         End If
                         Using sqlCmd As New SqlCommand(sql, conn, trans)
                             sqlCmd.CommandTimeout = timeoutSec
                             Return sqlCmd.ExecuteNonQuery()
                         End Using
                     End Function
        Return Retries.SqlRetry(MyFunc)
    End Function

    ''' <summary>
    ''' The command's Connection is replaced on every invocation with a new connection to the main
    ''' database, so any connection the caller already assigned is ignored. numTries is captured by
    ''' the delegate and counts invocations, which lets the duplicate-key filter tell a first
    ''' attempt from a repeat.
    ''' </summary>
    Public Function ExecuteNonQuery(sqlCmd As SqlCommand) As Integer
        Dim numTries As Integer = 0

        Dim MyFunc = Function() As Integer
                         numTries += 1
                         Try
                             Using sqlConn As New SqlConnection(Properties.SlbeConnectionString)
                                 sqlCmd.Connection = sqlConn
                                 sqlConn.Open()
                                 Return sqlCmd.ExecuteNonQuery()
                             End Using
                         Catch ex As SqlException When IsRetriedInsertPkDup(ex, sqlCmd, numTries)
                             ' Prior attempt committed but ack lost; treat retry as success.
                             Return 1
                         End Try
                     End Function

        Return Retries.SqlRetry(MyFunc)
    End Function

    ' A prior attempt committed before a transient failure landed between
    ' ExecuteNonQuery returning and the caller reading the result (connection
    ' drop mid-response, lost TCP FIN); the next attempt then hits PK 2627.
    Private Function IsRetriedInsertPkDup(ex As SqlException, sqlCmd As SqlCommand, tries As Integer) As Boolean
        ' All four conditions must hold: this is a repeated invocation, the error number is 2627,
        ' the command text is not Nothing, and the text starts with INSERT after leading
        ' whitespace. A 2627 on the first attempt is rethrown. So is a 2627 from a statement that
        ' begins with UPDATE, WITH or a comment.
        Return tries > 1 AndAlso ex.Number = 2627 AndAlso sqlCmd.CommandText IsNot Nothing AndAlso sqlCmd.CommandText.TrimStart().StartsWith("INSERT", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function MergeCommands(commands As IList(Of SqlCommand)) As SqlCommand
        Dim merged As New SqlCommand()
        Dim sb As New StringBuilder()
        sb.AppendLine("SET XACT_ABORT ON;")
        sb.AppendLine("BEGIN TRAN;")
        Dim i As Integer = 0
        For Each cmd In commands
            If cmd Is Nothing OrElse String.IsNullOrEmpty(cmd.CommandText) Then Continue For
            Dim suffix As String = $"_b{i}"
            Dim newText As String = cmd.CommandText
            For Each p As SqlParameter In cmd.Parameters
                Dim newName As String = p.ParameterName & suffix
                ' The (?!\w) lookahead stops a name from matching inside a longer one, so
                ' replacing @Id leaves @IdType alone. Regex.Escape lets names containing regex
                ' metacharacters match literally.
                newText = Regex.Replace(newText, Regex.Escape(p.ParameterName) & "(?!\w)", newName)
                ' Only the name, SqlDbType, value and a positive Size are carried over. Direction,
                ' precision, scale and the other parameter settings take their defaults on the
                ' copy.
                Dim cp As New SqlParameter(newName, p.SqlDbType) With {.Value = p.Value}
                If p.Size > 0 Then cp.Size = p.Size
                merged.Parameters.Add(cp)
            Next
            ' Every statement is made to end in a semicolon before the next one is appended.
            ' Trailing whitespace is trimmed before the check, so 'UPDATE x SET y=1 ' becomes
            ' 'UPDATE x SET y=1;'.
            sb.AppendLine(If(newText.TrimEnd().EndsWith(";"), newText, newText.TrimEnd() & ";"))
            i += 1
        Next
        sb.AppendLine("COMMIT TRAN;")
        ' The merged command has no connection. The caller must supply one, for example by passing
        ' it to ExecuteNonQuery(SqlCommand).
        merged.CommandText = sb.ToString()
        Return merged
    End Function
    ''' <summary>
    ''' The cache lookup happens before any connection work. A hit returns the stored value, which
    ''' can be Nothing from an earlier query that returned no rows. Entries are keyed by the SQL
    ''' text alone, so calls with different cacheSec values for the same text share one entry.
    ''' </summary>
    Public Function ExecuteScalar(sql As String, Optional cacheSec As Integer = 0) As Object
        Dim ro = _sqlCache.GetObject(sql, cacheSec)
        If ro.InCache Then
            Return ro.Value
        End If
        Dim MyFunc = Function() As Object
                         Using conn As New SqlConnection(Properties.SlbeConnectionString), myCmd As New SqlCommand(sql, conn)
                             conn.Open()
                             Dim retObj As Object = myCmd.ExecuteScalar()
                             If cacheSec > 0 Then _sqlCache.SetObject(sql, retObj)
                             Return retObj
                         End Using
                     End Function
        Return Retries.SqlRetry(Of Object)(MyFunc)
    End Function

    ''' <summary>
    ''' Unlike the SQL-text overload, this one does not go through the retry helper and never
    ''' caches. It overwrites cmd.Connection with a new connection that is disposed when the method
    ''' returns, leaving the command holding a closed connection.
    ''' </summary>
    Public Function ExecuteScalar(cmd As SqlCommand) As Object
        Using conn As New SqlConnection(Properties.SlbeConnectionString)
            cmd.Connection = conn
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function
    Public Function ExecuteScalarAsString(sql As String, Optional cacheSec As Integer = 0) As String
        ' Shares the cache behaviour of ExecuteScalar(sql, cacheSec). Converting Nothing or DBNull
        ' is left to Clean.CleanString.
        Return Clean.CleanString(ExecuteScalar(sql, cacheSec))
    End Function

    Public ReadOnly Property SqlSupportsMaxGrantPercent As Boolean
        Get
            ' Reading Value runs the version query on first use only. Later reads return the
            ' stored Boolean without touching the database.
            Return _sqlSupportsMaxGrantPercent.Value
        End Get
    End Property

    ''' <summary>
    ''' The typed wrappers on SQL text all call ExecuteScalar with cacheSec 0. They therefore go
    ''' through the retry helper but never read or fill the cache.
    ''' </summary>
    Public Function ExecuteScalarAsGuid(sql As String) As Guid
        Return Clean.CleanGuid(ExecuteScalar(sql))
    End Function

    Public Function ExecuteScalarAsDate(sql As String) As DateTime
        Return Clean.CleanDate(ExecuteScalar(sql))
    End Function

    Public Function ExecuteScalarAsInteger(sql As String) As Integer
        Return Clean.CleanNumberInteger(ExecuteScalar(sql))
    End Function

    ''' <summary>
    ''' Goes through ExecuteScalar(SqlCommand), so unlike the SQL-text wrappers it is not retried.
    ''' </summary>
    Public Function ExecuteScalarAsInteger(cmd As SqlCommand) As Integer
        Return Clean.CleanNumberInteger(ExecuteScalar(cmd))
    End Function

    Public Function ExecuteScalarAsBoolean(sql As String) As Boolean
        Return Clean.CleanBoolean(ExecuteScalar(sql))
    End Function

    Public Function ExecuteScalarAsDecimal(sql As String) As Decimal
        Return Clean.CleanNumber(ExecuteScalar(sql))
    End Function

    ''' <summary>
    ''' Executes the sql query, adds the table to the dataset if it doesn't exist, else refreshes
    ''' its records so that they are consistent with the database.
    ''' </summary>
    Public Sub AddOrRefreshDataTableInDataSet(ds As DataSet, tableName As String, sql As String)
        ' An existing table is refreshed in place, keeping the DataTable instance that bindings
        ' already hold. A missing table is loaded with the default GetDataTable options and named
        ' before it is added.
        If ds.Tables.Contains(tableName) Then
            RefreshDataTable(ds.Tables(tableName), sql)
        Else
            Dim dt As DataTable = GetDataTable(sql)
            dt.TableName = tableName
            ds.Tables.Add(dt)
        End If
    End Sub

    ''' <summary>
    ''' Get dataTable from provided sql string.
    ''' </summary>
    Public Function GetDataTable(sql As String, Optional schemaOnly As Boolean = False,
                                  Optional ignorePrimaryKey As Boolean = False,
                                  Optional tableName As String = Nothing) As DataTable
        ' There are three load paths. schemaOnly fills columns and key information with no rows.
        ' ignorePrimaryKey fills the schema, clears its constraints and then copies rows through a
        ' data reader, so rows are not checked against the key. The default path fills with key
        ' information and, if the data breaks a constraint, starts again with a fresh table built
        ' without keys.
        Dim myFunc = Function() As DataTable
                         Dim dt As New DataTable
                         Using sqlConn As New SqlConnection(Properties.SlbeConnectionString),
                      da As New SqlDataAdapter(sql, sqlConn)
                             da.MissingSchemaAction = MissingSchemaAction.AddWithKey
                             If schemaOnly Then
                                 da.FillSchema(dt, SchemaType.Mapped)
                             ElseIf ignorePrimaryKey Then
                                 da.FillSchema(dt, SchemaType.Mapped)
                                 dt.Constraints.Clear()
                                 ' Reuses the adapter's connection. FillDataTableFromSql opens it
                                 ' when needed and closes it afterwards, before the Using block
                                 ' disposes it.
                                 FillDataTableFromSql(dt, sql, sqlConn)
                             Else
                                 Try
                                     da.Fill(dt)
                                 Catch ex As ConstraintException
                                     dt = New DataTable
                                     da.MissingSchemaAction = MissingSchemaAction.Add
                                     da.Fill(dt)
                                 End Try
                             End If
                         End Using
                         If tableName IsNot Nothing Then
                             dt.TableName = tableName
                         End If
                         Return dt
                     End Function
        ' Each invocation of the delegate builds a new DataTable, so rows from a failed attempt
        ' are not carried into the result.
        Return Retries.SqlRetry(Of DataTable)(myFunc)
    End Function

    ''' <summary>
    ''' On failure the connection is closed before the exception is rethrown, so an enclosing Using
    ''' block or a later attempt does not inherit an open connection.
    ''' </summary>
    Private Sub FillDataTableFromSql(dt As DataTable, sql As String, conn As SqlConnection)
        Try
            If Not conn.State = ConnectionState.Open Then
                conn.Open()
            End If
            Using sqlCmd As New SqlCommand(sql, conn)
                FillDataTableFromCmd(dt, sqlCmd, conn)
            End Using
        Catch ex As Exception
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Copies reader values into the table by ordinal, so the table's columns must line up with the
    ''' query's result columns. If the reader has fewer columns than the table, the indexer throws;
    ''' extra reader columns are ignored. The connection is closed on success as well as on failure.
    ''' </summary>
    Private Sub FillDataTableFromCmd(dt As DataTable, cmd As SqlCommand, conn As SqlConnection)
        Try
            If Not conn.State = ConnectionState.Open Then
                conn.Open()
            End If
            Using myRdr As SqlDataReader = cmd.ExecuteReader
                While myRdr.Read()
                    Dim dr As DataRow = dt.NewRow()
                    For i As Integer = 0 To dt.Columns.Count - 1
                        dr(i) = myRdr(i)
                    Next
                    dt.Rows.Add(dr)
                End While
            End Using
            conn.Close()
        Catch ex As Exception
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Execute a query to return a table using the passed in connection.
    ''' </summary>
    Public Function GetDataTable(sql As String, conn As SqlConnection, Optional trans As SqlTransaction = Nothing, Optional timeoutSec As Integer = 30) As DataTable
        ' Runs on the caller's connection and transaction. SqlDataAdapter.Fill opens a closed
        ' connection and closes it again, but leaves an already open one open, so the caller's
        ' connection state is preserved. The default schema action adds no key information to the
        ' table.
        Dim myFunc = Function() As DataTable
                         Dim dt As New DataTable
                         Using da As New SqlDataAdapter(sql, conn)
                             da.SelectCommand.Transaction = trans
                             da.SelectCommand.CommandTimeout = timeoutSec
                             da.Fill(dt)
                         End Using
                         Return dt
                     End Function
        Return Retries.SqlRetry(Of DataTable)(myFunc)
    End Function
    ''' <summary>
    ''' Execute a query that returns a single table (image or files, for example). The 
    ''' ignorePrimaryKey parameter is necessary for tables having a primary image column, which
    ''' can sometimes cause the fill command to fail (filling the table based on the primary key)
    ''' </summary>
    Public Function GetDataTable(sqlCmd As SqlCommand, Optional ignorePrimaryKey As Boolean = False) As DataTable
        ' The command's Connection is replaced with a new connection to the main database on every
        ' invocation. With ignorePrimaryKey the columns carry no key information, so repeated key
        ' values do not raise a ConstraintException. Without it, this overload has no refill
        ' fallback and the exception propagates.
        Dim myFunc = Function() As DataTable
                         Dim dt As New DataTable
                         Using sqlConn As New SqlConnection(Properties.SlbeConnectionString)
                             sqlCmd.Connection = sqlConn
                             Using da As New SqlDataAdapter(sqlCmd)
                                 da.MissingSchemaAction = If(ignorePrimaryKey, MissingSchemaAction.Add, MissingSchemaAction.AddWithKey)
                                 da.Fill(dt)
                             End Using
                         End Using
                         Return dt
                     End Function
        Return Retries.SqlRetry(Of DataTable)(myFunc)
    End Function

    ''' <summary>
    ''' Loads a fresh copy using the default GetDataTable options and copies it into dt only when
    ''' TablesDiffer reports a difference. GetDataTable already passes its load through the retry
    ''' helper, and this action is passed through it again as a whole.
    ''' </summary>
    Public Sub RefreshDataTable(dt As DataTable, sql As String)
        Dim myAction = Sub()
                           Dim myDt As DataTable = GetDataTable(sql)
                           MergeNewTable(myDt, dt)
                       End Sub
        Retries.SqlRetry(myAction)
    End Sub

    ''' <summary>
    ''' Merge the new (and presumably up to date) datatable with the old data table (typically
    ''' the table sitting in the dataset).
    ''' 
    ''' Done this way to preserve bindings existing in the old datatable.
    ''' </summary>
    Public Function MergeNewTable(newDt As DataTable, origDt As DataTable) As DataTable
        ' Returns origDt untouched when TablesDiffer finds no difference, which includes the case
        ' where both tables are Nothing. A Nothing origDt is replaced by newDt outright. A
        ' column-less origDt first gets copies of newDt's column names and types. Otherwise rows
        ' are added by position, so origDt's columns must line up with newDt's.
        If Not TablesDiffer(newDt, origDt) Then
            Return origDt
        End If
        If origDt Is Nothing Then
            Return newDt
        End If
        If origDt.Columns.Count = 0 Then
            origDt.TableName = newDt.TableName
            For Each col As DataColumn In newDt.Columns
                Dim newCol As New DataColumn(col.ColumnName, col.DataType)
                origDt.Columns.Add(newCol)
            Next
        End If
        ' Clear removes the rows but keeps the DataTable instance and its columns. That is what
        ' lets views and bindings on origDt see the new rows.
        origDt.Clear()
        For Each dr As DataRow In newDt.Rows
            ' ItemArray values are matched to origDt's columns by ordinal. If newDt has more
            ' values per row than origDt has columns, Rows.Add throws.
            origDt.Rows.Add(dr.ItemArray)
        Next
        ' AcceptChanges marks every copied row Unchanged, so the refresh does not show up as
        ' pending edits.
        origDt.AcceptChanges()
        Return origDt
    End Function

    ''' <summary>
    ''' Copies each of ds1's tables into the same-named table of ds2, so ds2 is the one that
    ''' receives data. Tables found in only one of the two DataSets are left alone, because
    ''' Tables(name) returns Nothing for an unknown name.
    ''' </summary>
    Public Sub MergeDataSets(ds1 As DataSet, ds2 As DataSet)
        For Each dt1 As DataTable In ds1.Tables
            Dim dt2 = ds2.Tables(dt1.TableName)
            If dt2 Is Nothing Then Continue For
            MergeTable(dt1, dt2)
        Next
    End Sub

    ''' <summary>
    ''' Copies dt1's rows into dt2 by column name when TablesDiffer reports a change. dt2 keeps its
    ''' identity and schema. dt2 columns that dt1 lacks keep the new row's defaults, and dt1 columns
    ''' that dt2 lacks are not copied.
    ''' </summary>
    Public Sub MergeTable(dt1 As DataTable, dt2 As DataTable)
        If Not TablesDiffer(dt1, dt2) Then
            Return
        End If
        dt2.Clear()
        ' BeginLoadData suspends notifications, index maintenance and constraint checks while rows
        ' are added. EndLoadData in the Finally turns them back on and throws if the loaded rows
        ' break a constraint.
        dt2.BeginLoadData()
        ' Saves each dt2 column's AutoIncrement and ReadOnly flags so they can be put back after
        ' the copy. While rows are copied, both flags are cleared on the columns that dt1 also
        ' has, so dt1's values land in them instead of generated ones.
        Dim colOptions = dt2.Columns.
                            Cast(Of DataColumn).
                            ToDictionary(
                            Function(c)
                                Return c
                            End Function,
                            Function(c)
                                Return (c.AutoIncrement, c.ReadOnly)
                            End Function)
        Try
            For Each c As DataColumn In dt2.Columns
                If dt1.Columns.Contains(c.ColumnName) Then
                    c.AutoIncrement = False
                    c.ReadOnly = False
                End If
            Next
            For Each dr1 As DataRow In dt1.Rows
                Dim dr2 As DataRow = dt2.NewRow
                For Each c As DataColumn In dt2.Columns
                    If dt1.Columns.Contains(c.ColumnName) Then
                        ' The assignment is skipped only when both the new row's default and the
                        ' source value are DBNull. In every other case the source value overwrites
                        ' the default.
                        If dr2(c.ColumnName) Is DBNull.Value AndAlso
                            dr1(c.ColumnName) Is DBNull.Value Then Continue For
                        dr2(c.ColumnName) = dr1(c.ColumnName)
                    End If
                Next
                dt2.Rows.Add(dr2)
            Next
            For Each kvp In colOptions
                kvp.Key.AutoIncrement = (kvp.Value.Item1)
                kvp.Key.ReadOnly = (kvp.Value.Item2)
            Next
        Finally
            dt2.EndLoadData()
            ' AcceptChanges marks the copied rows Unchanged, so dt2 does not report them as
            ' pending inserts.
            dt2.AcceptChanges()
        End Try

    End Sub

    ''' <summary>
    ''' Only non-calculated columns can be changed by the user. Therefore we ignore calculated columns in the table comparison.
    ''' </summary>
    Private Function GetNonCalculatedColumns(dt As DataTable) As List(Of DataColumn)
        ' A column counts as calculated when its Expression is non-empty.
        Return dt.Columns.Cast(Of DataColumn).
            Where(Function(c) String.IsNullOrEmpty(c.Expression)).ToList()
    End Function
    ''' <summary>
    ''' Compares row counts first, then the number of non-expression columns. It then compares the
    ''' rows pairwise by position, using dt1's non-expression columns looked up by name in both
    ''' rows. Row order matters: the same rows in a different order count as a difference. Any
    ''' exception during the comparison, such as a column in dt1 that dt2 lacks or a deleted row
    ''' being read, is reported as a difference.
    ''' </summary>
    Public Function TablesDiffer(ByRef dt1 As DataTable, ByRef dt2 As DataTable) As Boolean
        If dt1 Is Nothing And dt2 Is Nothing Then Return False
        If dt1 Is Nothing OrElse dt2 Is Nothing Then Return True
        Dim differ As Boolean = False
        Try
            If dt1.Rows.Count <> dt2.Rows.Count Then
                Return True
            End If

            Dim nonCalculatedColumns1 = GetNonCalculatedColumns(dt1)
            Dim nonCalculatedColumns2 = GetNonCalculatedColumns(dt2)

            If nonCalculatedColumns1.Count <> nonCalculatedColumns2.Count Then
                Return True
            End If

            For i As Integer = 0 To dt1.Rows.Count - 1
                If RowsDiffer(nonCalculatedColumns1, dt1.Rows(i), dt2.Rows(i)) Then
                    differ = True
                    Exit For
                End If
                If differ Then Exit For
            Next
        Catch ex As Exception
            Return True
        End Try
        Return differ
    End Function

    ''' <summary>
    ''' Values are compared with Object.Equals, so values of different runtime types differ even
    ''' when numerically equal; an Int32 5 and an Int64 5 count as different. Two DBNull values
    ''' count as equal because DBNull.Value is a single instance.
    ''' </summary>
    Private Function RowsDiffer(cols As List(Of DataColumn), dr1 As DataRow, dr2 As DataRow) As Boolean
        For Each col In cols
            Dim colName As String = col.ColumnName
            If dr1(colName) Is Nothing And dr2(colName) Is Nothing Then
                Continue For
            End If
            If dr1(colName) Is Nothing Then
                Return True
            End If
            If Not dr1(colName).Equals(dr2(colName)) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The lock covers both the load and Tables.Add, so concurrent callers of this overload add to
    ''' a DataSet one at a time. A tableName already present in ds makes Tables.Add throw
    ''' DuplicateNameException.
    ''' </summary>
    Public Sub AddDataTableToDataSet(ds As DataSet, tableName As String, sql As String,
                                     Optional ignorePrimaryKey As Boolean = False, Optional schemaOnly As Boolean = False)
        SyncLock MyLock
            Dim dt As DataTable = GetDataTable(sql, schemaOnly, ignorePrimaryKey)
            dt.TableName = tableName
            ds.Tables.Add(dt)
        End SyncLock
    End Sub

    Public Sub AddDataTableToDataSet(ds As DataSet, tableName As String, sqlCmd As SqlCommand,
                                     Optional ignorePrimaryKey As Boolean = False)
        ' This overload does not take MyLock.
        Dim dt As DataTable = GetDataTable(sqlCmd, ignorePrimaryKey)
        dt.TableName = tableName
        ds.Tables.Add(dt)
    End Sub
    ''' <summary>
    ''' Adds the tables in argument order. A table that already belongs to another DataSet, or whose
    ''' name is taken, makes Tables.Add throw, and the tables added before it stay in ds.
    ''' </summary>
    Public Sub AddDataTableToDataSet(ds As DataSet, ParamArray dts() As DataTable)
        dts.ToList.ForEach(
            Sub(dt)
                ds.Tables.Add(dt)
            End Sub)
    End Sub

    ''' <summary>
    ''' Loads the whole result and returns its first row, or Nothing when there are no rows. The
    ''' returned row stays attached to the loaded table.
    ''' </summary>
    Public Function GetDataRow(sql As String) As DataRow
        Dim dt = GetDataTable(sql)
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function

    Public Function GetDataRow(sqlCmd As SqlCommand) As DataRow
        Dim dt = GetDataTable(sqlCmd)
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function

    ''' <summary>
    ''' Reads fieldName from every row and passes noTrim through to Clean.CleanString. Row order and
    ''' duplicates are kept, unlike in GetListOfGuid.
    ''' </summary>
    Public Function GetListOfString(sql As String, fieldName As String, Optional noTrim As Boolean = False) As List(Of String)
        Dim dt = GetDataTable(sql)
        If dt.Rows.Count = 0 Then Return New List(Of String)
        Return dt.Rows.Cast(Of DataRow).
            Select(Function(dr)
                       Return Clean.CleanString(dr(fieldName), "", noTrim)
                   End Function).ToList
    End Function

    ''' <summary>
    ''' Takes the first column of each row, whatever its name.
    ''' </summary>
    Public Function GetListOfString(sql As String) As List(Of String)
        Dim dt = GetDataTable(sql)
        If dt.Rows.Count = 0 Then Return New List(Of String)
        Return dt.Rows.Cast(Of DataRow).
            Select(Function(dr As DataRow)
                       Return Clean.CleanString(dr(0))
                   End Function).ToList

    End Function
    ''' <summary>
    ''' Distinct drops repeated Guids. Values that Clean.CleanGuid converts to the same Guid
    ''' collapse into one entry.
    ''' </summary>
    Public Function GetListOfGuid(sql As String, fieldName As String) As List(Of Guid)
        Dim dt = GetDataTable(sql)
        If dt.Rows.Count = 0 Then Return New List(Of Guid)
        Return dt.Rows.Cast(Of DataRow).
            Select(Function(dr As DataRow)
                       Return Clean.CleanGuid(dr(fieldName))
                   End Function).Distinct.ToList
    End Function

    Public Function GetListOfGuid(sql As String) As List(Of Guid)
        Dim dt = GetDataTable(sql)
        If dt.Rows.Count = 0 Then Return New List(Of Guid)
        Return dt.Rows.Cast(Of DataRow).
            Select(Function(dr As DataRow)
                       Return Clean.CleanGuid(dr(0))
                   End Function).Distinct.ToList
    End Function

    ''' <summary>
    ''' Returns Nothing for a composite key. For example, PurchaseOrderItems has two key fields and
    ''' gives Nothing, while Sounds gives SoundsID. GetIdFieldNames returns at least one name on
    ''' every path, so indexing the first element does not fail.
    ''' </summary>
    Public Function GetIdFieldName(tableName As String) As String
        Dim idFieldNames = GetIdFieldNames(tableName)
        If idFieldNames.Count > 1 Then
            Return Nothing
        End If
        Return idFieldNames(0)
    End Function

    ''' <summary>
    ''' Retrieve table's columns by loading schema of table into a data table and getting its
    ''' column names.
    ''' </summary>
    Public Function GetTableColumnNames(tableName As String) As List(Of String)
        ' The first call for a table name runs SELECT * with schemaOnly, which reads column
        ' metadata and no rows, then keeps the list for the process. Later calls return the same
        ' List instance, so a caller that modifies it changes the cached copy. This cache is
        ' separate from the one InvalidateTableColumns clears.
        Return ColumnNameCache.GetOrAdd(tableName, Function()
                                                       Dim dt = GetDataTable($"SELECT * FROM {tableName}", True)
                                                       Return dt.Columns.
                                                           Cast(Of DataColumn).
                                                           Select(Function(dc)
                                                                      Return dc.ColumnName
                                                                  End Function).ToList
                                                   End Function)
    End Function
    ''' <summary>
    ''' Uses the default, case-sensitive string comparer, so 'Patients' and 'patients' are cached as
    ''' separate entries.
    ''' </summary>
    Private ReadOnly ColumnNameCache As New Concurrent.ConcurrentDictionary(Of String, List(Of String))
    Public SaveTable As Action(Of DataTable) = AddressOf ChangeSet.SaveDataTableChanges
    Public TolerateMissingColumns As Boolean = False
    ''' <summary>
    ''' Callback used by ReportMissingColumn. While it is Nothing, reports are dropped without being
    ''' recorded, so they can still fire later once a callback is set.
    ''' </summary>
    Public MissingColumnReporter As Action(Of String, String) = Nothing
    ''' <summary>
    ''' Column sets for GetTableColumns. Both the table keys and the column names inside each set
    ''' ignore case.
    ''' </summary>
    Private ReadOnly _tableColumns As New Concurrent.ConcurrentDictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Records table.column pairs that have already been reported, ignoring case, so
    ''' MissingColumnReporter fires at most once per pair per process.
    ''' </summary>
    Private ReadOnly _reportedMissingColumns As New Concurrent.ConcurrentDictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Exact match against a fixed list of table names; the list is rebuilt on every call.
    ''' </summary>
    Public Function GetIdOnInsert(tableName As String) As Boolean
        Dim l As New List(Of String) From {"Stocktakes", "Receipt", "Versions", "Clients", "Provider", "ProviderProduct", "ThirdPartyPayment"}
        Return l.Any(Function(tc)
                         Return tc = tableName
                     End Function)
    End Function

    ''' <summary>
    ''' Determines the id field names based on table name.
    ''' Return as an array to accommodate composited key scenario.
    ''' </summary>
    Public Function GetIdFieldNames(tableName As String) As List(Of String)
        ' Listed tables return their stated key fields. Any other name falls back to a convention:
        ' one trailing 's' is dropped and 'ID' appended, so 'Invoices' gives 'InvoiceID' and
        ' 'Stock' gives 'StockID'. CreateTable and WhereElements.GetWhereElements both depend on
        ' these names matching the real key columns.
        Select Case tableName
            Case "LedgerPaymentJunction"
                Return New List(Of String) From {"LedgerID", "PaymentID"}
            Case "PurchaseOrderItems"
                Return New List(Of String) From {"PurchaseOrderID", "ProductID"}
            Case "StocktakeItems", "StockTakeItems"
                Return New List(Of String) From {"StocktakeID", "ProductID"}
            Case "StocktakeCheckFrequencies"
                Return New List(Of String) From {"StocktakeID"}
            Case "PPpreApprovals"
                Return New List(Of String) From {"PreApprovalKey"}
            Case "GroupUsers"
                Return New List(Of String) From {"GroupUsersID"}
            Case "ImageContrasting"
                Return New List(Of String) From {"ImageContrastID"}
            Case "Sounds"
                Return New List(Of String) From {"SoundsID"}
            Case "Receipt"
                Return New List(Of String) From {"ReceiptNo"}
            Case "HicapsTrans"
                Return New List(Of String) From {"TransID"}
            Case "PromotionDocuments"
                Return New List(Of String) From {"DocumentID"}
            Case "PromotionDetails"
                Return New List(Of String) From {"RunID"}
        End Select
        Dim tn As String
        If tableName.EndsWith("s") Then
            tn = tableName.Substring(0, tableName.Length - 1)
        Else
            tn = tableName
        End If
        Return New List(Of String) From {$"{tn}ID"}
    End Function

    ''' <summary>
    ''' Walks backwards because deleting an Added row removes it from the collection outright, which
    ''' would shift later indexes in a forward loop. Deleted and detached rows are skipped, because
    ''' calling Delete on a deleted row throws.
    ''' </summary>
    Public Sub DeleteAllRows(dt As DataTable)
        Dim rowsCount As Integer = dt.Rows.Count - 1
        For i As Integer = rowsCount To 0 Step -1
            Dim dr As DataRow = dt.Rows(i)
            If RowDeletedOrDetached(dr) Then Continue For
            dr.Delete()
        Next
    End Sub

    ''' <summary>
    ''' A list of String or Int32 becomes a single column named after the table. Any other T,
    ''' including other primitive types, gets one column per public property, typed by the
    ''' property's underlying non-nullable type; an Integer? property, for example, gives an Int32
    ''' column.
    ''' </summary>
    Public Function ListToDataTable(Of T)(data As List(Of T), tableName As String) As DataTable
        Dim dt As New DataTable(tableName)
        Dim dataType = GetType(T)
        Select Case dataType.FullName
            Case "System.String", "System.Int32"
                dt.Columns.Add(tableName, dataType)
                data.ForEach(
                    Sub(datum)
                        Dim dr As DataRow = dt.NewRow
                        dr(tableName) = datum
                        dt.Rows.Add(dr)
                    End Sub)
                Return dt
            Case Else
        End Select
        For Each propInfo In GetType(T).GetProperties
            Dim propType = If(Nullable.GetUnderlyingType(propInfo.PropertyType), propInfo.PropertyType)
            Dim propCol As New DataColumn(propInfo.Name, propType)
            dt.Columns.Add(propCol)
        Next
        data.ForEach(
            Sub(datum)
                Dim dr As DataRow = dt.NewRow()
                For Each propInfo In GetType(T).GetProperties
                    dr(propInfo.Name) = propInfo.GetValue(datum, Nothing)
                Next
                dt.Rows.Add(dr)
            End Sub)
        Return dt
    End Function
    ''' <summary>
    ''' Builds each item through T's constructor that accepts the row, skipping deleted and detached
    ''' rows. If T has no public constructor that accepts the row, Activator.CreateInstance throws.
    ''' A Nothing table gives Nothing, while an empty table gives an empty list.
    ''' </summary>
    Public Function TableToList(Of T)(dt As DataTable) As List(Of T)
        If dt Is Nothing Then Return Nothing
        Return dt.Rows.Cast(Of DataRow).
            Where(Function(dr) RowIsValid(dr)).
            Select(Function(dr)
                       Return CType(Activator.CreateInstance(GetType(T), dr), T)
                   End Function).ToList
    End Function

    ''' <summary>
    ''' Matches properties by exact name on the runtime types of src and dest, not on T1 and T2.
    ''' Values are assigned without conversion, so a same-named property of an incompatible type
    ''' makes SetValue throw.
    ''' </summary>
    Public Sub CopyPropertiesByName(Of T1, T2)(src As T1, dest As T2)
        Dim srcProps = src.GetType.GetProperties
        Dim destProps = dest.GetType.GetProperties
        For Each srcProp In srcProps
            If Not srcProp.CanRead Then Continue For ' can't get its value
            Dim destProp = destProps.
                FirstOrDefault(Function(x) x.Name = srcProp.Name)
            If destProp Is Nothing OrElse
                Not destProp.CanWrite Then
                Continue For
            End If
            Dim value As Object = srcProp.GetValue(src, Nothing)
            destProp.SetValue(dest, value, Nothing)
        Next
    End Sub
    ''' <summary>
    ''' Test if data set contains data tables by name
    ''' </summary>
    Public Function DataSetContainsDataTables(ds As DataSet, ParamArray tns() As String) As Boolean
        ' With no names passed, All returns True for any DataSet that is not Nothing.
        If ds Is Nothing Then Return False
        Dim namesToTest As List(Of String) = tns.ToList
        Return namesToTest.All(
            Function(tn)
                Return ds.Tables.Contains(tn)
            End Function)
    End Function

    ''' <summary>
    ''' Takes datatable and predicate, returns first row in data table ('Nothing' if no row).
    ''' </summary>
    Public Function GetDataRow(dt As DataTable, pred As Func(Of DataRow, Boolean)) As DataRow
        ' Deleted rows are passed to pred as well, and reading their current values inside pred
        ' throws.
        Return dt.Rows.Cast(Of DataRow).
            FirstOrDefault(pred)
    End Function
    Public Function DataTableHasChanges(dt As DataTable) As Boolean
        If dt Is Nothing Then Return False
        ' GetChanges returns Nothing only when no row is added, modified or deleted, so any
        ' pending edit, including a deletion, counts as a change.
        Return dt.GetChanges IsNot Nothing
    End Function

    ''' <summary>
    ''' When rows match, CopyToDataTable builds a new table with dt's columns that holds copies of
    ''' those rows. When none match, Clone gives the same columns with no rows, because
    ''' CopyToDataTable throws on an empty sequence. In both cases the result is renamed to tn.
    ''' </summary>
    Public Function SelectFromDt(dt As DataTable, where As String, Optional tn As String = "") As DataTable
        Dim drs As DataRow() = dt.Select(where)
        Dim ret As DataTable
        If drs.Length > 0 Then
            ret = drs.CopyToDataTable
        Else
            ret = dt.Clone
        End If
        ret.TableName = tn
        Return ret
    End Function

    ''' <summary>
    ''' Only Modified rows are inspected. Table names go to the console while changed fields go
    ''' through Debug.WriteLine, which is compiled only when the DEBUG symbol is defined. Fields are
    ''' compared with Equals on the Original and Current versions.
    ''' </summary>
    Public Sub LogDatasetChangedFields(ds As DataSet)
        For Each dt As DataTable In ds.Tables
            For Each dr As DataRow In dt.Rows
                If dr.RowState = DataRowState.Modified Then
                    Console.WriteLine($"Table: {dt.TableName}")
                    For Each col As DataColumn In dt.Columns
                        If Not dr(col, DataRowVersion.Original).Equals(dr(col, DataRowVersion.Current)) Then
                            Debug.WriteLine($"  Field '{col.ColumnName}' changed from '{dr(col, DataRowVersion.Original)}' to '{dr(col, DataRowVersion.Current)}'")
                        End If
                    Next
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' DataView.Find searches the view's Sort key, so vue must have a Sort set or Find throws.
    ''' Returns Nothing when the view is Nothing or when no row matches.
    ''' </summary>
    Public Function FindInDataView(vue As DataView, value As Object) As DataRowView
        If vue Is Nothing Then Return Nothing
        Dim Idx As Integer = vue.Find(value)
        If Idx = -1 Then Return Nothing
        Return vue(Idx)
    End Function

    ''' <summary>
    ''' Deletes through the view's underlying table, so the match ignores the view's RowFilter. Only
    ''' the first matching row is deleted.
    ''' </summary>
    Public Sub DeleteDrv(vue As DataView, fieldName As String, value As Object)
        If vue Is Nothing Then Return
        DeleteDr(vue.Table, fieldName, value)
    End Sub
    Public Function RowIsValid(dr As DataRow) As Boolean
        Return Not RowIsInValid(dr)
    End Function
    ''' <summary>
    ''' A row is invalid when it is Nothing, Deleted or Detached.
    ''' </summary>
    Public Function RowIsInValid(dr As DataRow) As Boolean
        If dr Is Nothing Then Return True

        Return RowDeletedOrDetached(dr)

    End Function

    Public Function RowDeletedOrDetached(dr As DataRow) As Boolean
        Return dr.RowState = DataRowState.Deleted OrElse dr.RowState = DataRowState.Detached
    End Function
    Public Function DrvIsValid(drv As DataRowView) As Boolean
        Return Not DrvIsInValid(drv)
    End Function

    ''' <summary>
    ''' Exceptions of either of these two types raised while checking the row are treated as an
    ''' invalid row instead of being propagated.
    ''' </summary>
    Public Function DrvIsInValid(drv As DataRowView) As Boolean
        If drv Is Nothing Then Return True
        Try
            Return RowDeletedOrDetached(drv.Row)
        Catch ex As RowNotInTableException
            Return True
        Catch ex As StrongTypingException
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Every public property of T must have a same-named column in dr and a setter. A missing
    ''' column throws, and a DBNull value is passed to SetValue as is, which throws for any property
    ''' type that cannot hold DBNull. T needs a public parameterless constructor.
    ''' </summary>
    Public Function DataRowToObject(Of T)(dr As DataRow) As T
        Dim obj = NewOfType(Of T)()
        For Each propInfo In GetType(T).GetProperties
            propInfo.SetValue(obj, dr(propInfo.Name))
        Next
        Return obj
    End Function

    ''' <summary>
    ''' Tolerant counterpart of the function above. Column names are matched to properties ignoring
    ''' case, properties with no matching column or no setter are skipped, and a DBNull leaves the
    ''' property's current value in place. It fills an existing obj, so T should be a reference type
    ''' for the caller to see the changes.
    ''' </summary>
    Public Sub DataRowToObject(Of T)(dr As DataRow, obj As T)
        Dim dict = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each col As DataColumn In dr.Table.Columns
            dict(col.ColumnName) = dr(col)
        Next
        For Each propInfo In GetType(T).GetProperties
            If dict.ContainsKey(propInfo.Name) AndAlso propInfo.CanWrite Then
                Dim value As Object = dict(propInfo.Name)
                If value Is DBNull.Value Then Continue For
                propInfo.SetValue(obj, value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies by ordinal, so both rows must share column order and drSrc needs at least as many
    ''' columns as drDest's table. Every destination column is left with ReadOnly turned off.
    ''' BeginEdit and EndEdit wrap the copy so that change events and validation run once, at
    ''' EndEdit.
    ''' </summary>
    Public Sub CopyDataRow(drSrc As DataRow, drDest As DataRow)
        Dim dt As DataTable = drDest.Table
        drDest.BeginEdit()
        Try
            For i As Integer = 0 To dt.Columns.Count - 1
                dt.Columns(i).ReadOnly = False
                drDest(i) = drSrc(i)
            Next
        Finally
            drDest.EndEdit()
        End Try
    End Sub
    ''' <summary>
    ''' The first call checks for Patients.RendavioClientID and stores the answer. AddColumn and
    ''' InvalidateTableColumns do not reset it. With no lock, concurrent first calls may each run
    ''' the check.
    ''' </summary>
    Public Function RendavioSyncConfigured() As Boolean
        If _rendavioSyncConfigured Is Nothing Then
            _rendavioSyncConfigured = DbColumnExists("Patients", "RendavioClientID")
        End If
        Return Clean.CleanBoolean(_rendavioSyncConfigured)
    End Function
    ''' <summary>
    ''' A Nothing argument gives the default of T, which is zero or empty for a value type.
    ''' Otherwise T's constructor that accepts the argument is called.
    ''' </summary>
    Public Function NewOfType(Of T)(drIdXml As Object) As T
        If drIdXml Is Nothing Then
            Return Nothing
        End If
        Return CType(Activator.CreateInstance(GetType(T), drIdXml), T)
    End Function

    ''' <summary>
    ''' Create new object of type T
    ''' </summary>
    Public Function NewOfType(Of T)() As T
        ' T needs a public parameterless constructor, or CreateInstance throws
        ' MissingMethodException.
        Dim obj As T = Activator.CreateInstance(GetType(T))
        Return obj
    End Function

    ''' <summary>
    ''' Convert date to sql query date string
    ''' </summary>
    Public Function ToSqlQueryDate(d As Date) As String
        ' Produces a quoted literal with year-month-day, 24-hour time and milliseconds. Dates
        ' earlier than the SQL datetime minimum are raised to it first.
        Dim checkDate As Date = ToSqlDate(d)
        Return $"'{checkDate:yyyy-MM-dd HH:mm:ss.fff}'"
    End Function

    ''' <summary>
    ''' Raises early dates to SqlDateTime.MinValue and round-trips the value through SqlDateTime.
    ''' Milliseconds are therefore rounded to SQL datetime precision, about 3.33 ms. A time beyond
    ''' SqlDateTime.MaxValue makes the constructor throw.
    ''' </summary>
    Public Function ToSqlDate(d As Date) As Date
        Dim minSdt As Date = CType(SqlDateTime.MinValue, DateTime)
        Dim minVal As DateTime

        minVal = If(d < minSdt, minSdt, d)
        Return New SqlDateTime(minVal).Value

    End Function

    ''' <summary>
    ''' Doubles each apostrophe that has no apostrophe on either side, so it's becomes it''s. An
    ''' existing '' pair, or a run of three, is left unchanged. Nothing gives an empty string.
    ''' </summary>
    Public Function CleanApostrophes(s As String) As String
        If s Is Nothing Then Return ""
        Return System.Text.RegularExpressions.Regex.Replace(s, "(?<!')'(?!')", "''")
    End Function
    ''' <summary>
    ''' Collects WHERE fragments and their parameters side by side. GetWhereClause only joins the
    ''' text, so the caller must attach SqlParams to the command.
    ''' </summary>
    Public Class WhereElements
        Public Property SqlParams As List(Of SqlParameter)
        Public Property Clauses As New List(Of String)
        Public Sub New()
            SqlParams = New List(Of SqlParameter)
        End Sub
        Public Sub Add(whereElement As String)
            Clauses.Add(whereElement)
        End Sub
        Public Sub Add(sqlParam As SqlParameter)
            SqlParams.Add(sqlParam)
        End Sub

        ''' <summary>
        ''' Removes only the last clause's text. Any parameter added with that clause stays in
        ''' SqlParams.
        ''' </summary>
        Public Sub RemoveLast()
            If Clauses Is Nothing OrElse Clauses.Count = 0 Then
                Return
            End If
            Clauses.RemoveAt(Clauses.Count - 1)
        End Sub

        ''' <summary>
        ''' Wraps each clause in parentheses before joining, so AND or OR inside a clause keeps its
        ''' meaning; clauses 'a=1 OR b=2' and 'c=3' give 'WHERE (a=1 OR b=2) AND (c=3)'. With no
        ''' clauses, the result is the bare WHERE keyword, or nothing at all when excludeWhere is
        ''' set.
        ''' </summary>
        Public Function GetWhereClause(Optional excludeWhere As Boolean = False,
                                       Optional useOr As Boolean = False) As String
            Dim parenthesizedElements As List(Of String) =
                Clauses.Select(Function(we)
                                   Return $"({we})"
                               End Function).ToList
            Return $"{If(excludeWhere, "", "WHERE ")}{String.Join(If(useOr, " OR ", " AND "), parenthesizedElements)}"
        End Function

        Public Shared Function GetWhereElements(dr As DataRow) As WhereElements
            Dim wes As New WhereElements
            Dim idFields = GetIdFieldNames(dr.Table.TableName)
            idFields.ForEach(
                Sub(idField)
                    Dim paramName = $"@{idField}"
                    wes.Clauses.Add($"[{idField}] = {paramName}")
                    wes.SqlParams.Add(New SqlParameter(paramName, dr(idField)))
                End Sub)
            Return wes
        End Function
    End Class
    Public Function CreateWhereInClause(fieldName As String, guids As List(Of Guid), Optional notIn As Boolean = False) As String
        ' A Nothing list gives the always-false predicate '1 = 0'. An empty list gives the same
        ' result through the string overload.
        If guids Is Nothing Then Return "1 = 0"
        Dim ids = guids.Select(
            Function(g)
                Return g.ToString
            End Function).ToList
        Return CreateWhereInClause(fieldName, ids, notIn)
    End Function
    ''' <summary>
    ''' Each id is placed between single quotes as given. A field OrderID with ids a and b gives
    ''' OrderID IN ('a', 'b'). The '1 = 0' result for an empty list is the same whether notIn is set
    ''' or not.
    ''' </summary>
    Public Function CreateWhereInClause(fieldName As String, ids As List(Of String), Optional notIn As Boolean = False) As String
        If ids Is Nothing OrElse ids.Count = 0 Then Return "1 = 0"
        Return $"{fieldName} {If(notIn, "NOT ", "")}IN ({String.Join(", ", ids.Select(Function(id) $"'{id}'"))})"
    End Function

    ''' <summary>
    ''' The rows are enumerated as Object, so the '=' comparison is late-bound and can compare
    ''' values of different numeric types as equal. Only the first valid match is deleted; deleted
    ''' and detached rows are skipped.
    ''' </summary>
    Public Sub DeleteDr(dt As DataTable, fieldName As String, value As Object)
        If dt Is Nothing Then Return
        For Each dr In dt.Rows
            If RowIsValid(dr) AndAlso dr(fieldName) = value Then
                dr.Delete()
                Exit For
            End If
        Next
    End Sub
    Public Function AdoToSql(adapter As Object) As String
        ' Renders the adapter's first command as plain SQL, using its parameters' current values.
        Return AdoToSql(adapter, 0)
    End Function
    ''' <summary>
    ''' adapter is late-bound and must expose a Commands collection of SqlCommand. values are
    ''' assigned to parameters by position, and parameters beyond the supplied values keep their
    ''' existing Value. The adapter's command parameters are changed in place.
    ''' </summary>
    Public Function AdoToSql(adapter As Object, iCommand As Integer, ParamArray values() As Object) As String
        Dim cmd As SqlCommand = adapter.Commands(iCommand)
        For i As Integer = 0 To cmd.Parameters.Count - 1
            If i < values.Length Then cmd.Parameters(i).Value = values(i)
        Next
        Dim sql As String = SqlCommandToPlainText(cmd)
        Return sql
    End Function
    ''' <summary>
    ''' DBNull becomes NULL, strings and Guids are quoted with their apostrophes doubled, DateTime
    ''' goes through ToSqlQueryDate, and every other value uses ToString. A Boolean therefore
    ''' renders as True or False, and a Nothing value throws NullReferenceException.
    ''' </summary>
    Private Function SqlCommandToPlainText(command As SqlCommand) As String
        Dim commandText As String = command.CommandText
        For Each param As SqlParameter In command.Parameters
            Dim valueString As String
            If param.Value Is DBNull.Value Then
                valueString = "NULL"
            ElseIf TypeOf param.Value Is String OrElse TypeOf param.Value Is Guid Then
                valueString = $"'{param.Value.ToString().Replace("'", "''")}'"
            ElseIf TypeOf param.Value Is DateTime Then
                valueString = ToSqlQueryDate(CType(param.Value, DateTime))
            Else
                valueString = param.Value.ToString()
            End If
            ' Using a lambda as the replacement inserts '$' sequences in the value literally
            ' instead of reading them as group references. The (?!\w) guard keeps @Id from
            ' matching inside @IdType.
            commandText = Regex.Replace(commandText, Regex.Escape(param.ParameterName) & "(?!\w)", Function(m) valueString)
        Next
        Return commandText
    End Function
    ''' <summary>
    ''' Matches on TABLE_NAME only, so a table of that name in any schema counts, and so does a
    ''' view, since INFORMATION_SCHEMA.TABLES lists views too. The query runs through the command
    ''' overload, so it is not retried.
    ''' </summary>
    Public Function TableExists(tableName As String) As Boolean
        Using cmd As New SqlCommand("SELECT COUNT(*) FROM information_schema.tables where TABLE_NAME = @tableName")
            cmd.Parameters.AddWithValue("@tableName", If(tableName, ""))
            Dim count As Integer = ExecuteScalarAsInteger(cmd)
            Return count > 0
        End Using
    End Function

    ''' <summary>
    ''' Matches on table and column names in any schema, through the command overload, so this check
    ''' is not retried either.
    ''' </summary>
    Public Function DbColumnExists(tableName As String, columnName As String) As Boolean
        Using cmd As New SqlCommand("SELECT count(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE [TABLE_NAME] = @tableName AND [COLUMN_NAME] = @columnName")
            cmd.Parameters.AddWithValue("@tableName", If(tableName, ""))
            cmd.Parameters.AddWithValue("@columnName", If(columnName, ""))
            Dim count As Integer = ExecuteScalarAsInteger(cmd)
            Return count > 0
        End Using
    End Function

    ''' <summary>
    ''' Returns column names for a table, cached for the lifetime of the process.
    ''' </summary>
    Public Function GetTableColumns(tableName As String) As HashSet(Of String)
        ' The first call for a table reads its column names from INFORMATION_SCHEMA into a set
        ' that ignores case, and keeps that set until InvalidateTableColumns removes it. A table
        ' that does not exist yields an empty set, which is cached as well. Later calls return the
        ' same HashSet instance.
        Return _tableColumns.GetOrAdd(tableName, Function(t)
                                                     Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                                                     Dim dt As DataTable
                                                     Using cmd As New SqlCommand("SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE [TABLE_NAME] = @tableName")
                                                         cmd.Parameters.AddWithValue("@tableName", If(t, ""))
                                                         dt = GetDataTable(cmd)
                                                     End Using
                                                     For Each row As DataRow In dt.Rows
                                                         result.Add(row("COLUMN_NAME"))
                                                     Next
                                                     Return result
                                                 End Function)
    End Function

    ''' <summary>
    ''' Removes cached column set for a table (call after DDL changes).
    ''' </summary>
    Public Sub InvalidateTableColumns(tableName As String)
        ' TryRemove needs an out variable. The removed set is discarded, and removing a table that
        ' was never cached does nothing.
        Dim removed As HashSet(Of String) = Nothing
        _tableColumns.TryRemove(tableName, removed)
    End Sub

    ''' <summary>
    ''' The key joins table and column with a dot, for example Patients.Notes. TryAdd fails for a
    ''' pair already reported, ignoring case, so the callback runs only once for each pair.
    ''' </summary>
    Public Sub ReportMissingColumn(tableName As String, columnName As String)
        If MissingColumnReporter Is Nothing Then Return
        If Not _reportedMissingColumns.TryAdd($"{tableName}.{columnName}", True) Then Return
        MissingColumnReporter(tableName, columnName)
    End Sub
    ''' <summary>
    ''' Builds one guarded batch: the ALTER runs only when sys.columns has no column of that name on
    ''' the table, so a repeated call does nothing. The existence check strips square brackets from
    ''' columnName, while the ALTER uses the name as given, so '[Notes]' is checked as Notes and
    ''' added as [Notes]. Afterwards the cached column set is dropped so GetTableColumns rereads it.
    ''' </summary>
    Public Sub AddColumn(tableName As String, columnName As String, sqlType As String, Optional defaultValue As String = "", Optional allowNull As Boolean = False, Optional isPrimaryKey As Boolean = False)
        Dim strSql As New StringBuilder
        strSql.AppendFormat("if not Exists(select * from sys.columns where Name = N'{0}' and Object_ID = Object_ID(N'{1}')) ", columnName.Replace("[", "").Replace("]", ""), tableName)
        strSql.AppendFormat("BEGIN ALTER TABLE {0} ADD {1} {2} ", tableName, columnName, sqlType)
        If isPrimaryKey Then strSql.Append("PRIMARY KEY ")
        ' Defaults are quoted unless they are numeric or GETDATE() in any case. A default of '5'
        ' gives 'default 5', while 'abc' gives default 'abc'.
        Dim quote As String = If(IsNumeric(defaultValue), "", "'")
        If defaultValue.ToLower() = "getdate()" Then quote = ""
        If defaultValue <> "" Then strSql.AppendFormat("default {1}{0}{1} ", defaultValue, quote)
        ' With allowNull False and no default, SQL Server rejects the ALTER when the table already
        ' has rows.
        If Not allowNull Then strSql.Append("not null ")
        strSql.Append("END")
        ExecuteNonQuery(strSql.ToString)
        InvalidateTableColumns(tableName)
    End Sub

    ''' <summary>
    ''' SQL Server will not drop a column that still has a default constraint. The first batch
    ''' therefore looks up the column's default constraint by name and, when there is one, drops it
    ''' through dynamic SQL. A column that does not exist returns early without touching the cache.
    ''' </summary>
    Public Sub DropColumn(tableName As String, columnName As String)
        If Not DbColumnExists(tableName, columnName) Then Return
        Dim dropDefault = $"DECLARE @cn SYSNAME = (SELECT dc.name FROM sys.default_constraints dc
INNER JOIN sys.columns c ON c.default_object_id = dc.object_id
WHERE c.object_id = OBJECT_ID('{tableName}') AND c.name = '{columnName}');
IF @cn IS NOT NULL EXEC('ALTER TABLE [{tableName}] DROP CONSTRAINT [' + @cn + ']');"
        ExecuteNonQuery(dropDefault)
        Dim strSql = $"ALTER TABLE {tableName} DROP COLUMN {columnName}"
        ExecuteNonQuery(strSql)
        InvalidateTableColumns(tableName)
    End Sub

    ''' <summary>
    ''' The index name is the cleaned column text and include text joined by an underscore, passed
    ''' through StringProcessing.MyTrim. Cleaning removes spaces and brackets and turns commas into
    ''' underscores, so column 'A, B' with include 'C' gives 'A_B_C', and 'A' with no include gives
    ''' 'A_'. The IF NOT EXISTS check looks at index names on every table, so the same name on
    ''' another table skips creation.
    ''' </summary>
    Public Sub AddIndex(table As String, column As String, Optional include As String = "")
        Dim indexName As String = StringProcessing.MyTrim(
            $"{CleanColName(column)}_{CleanColName(include)}", 128, False, False)
        Dim strsql As New Text.StringBuilder
        strsql.AppendFormat("IF NOT EXISTS (SELECT name FROM sys.indexes WHERE name = '{0}') CREATE INDEX {0} ON dbo.{1} ({2})", indexName, table, column)
        If include <> "" Then
            strsql.AppendFormat(" INCLUDE ({0})", include)
        End If
        ExecuteNonQuery(strsql.ToString)
    End Sub
    Public Sub AddIndex(table As String, columns As List(Of String))
        ' The name is the cleaned column names joined by underscores with no include part, and
        ' every column is indexed ascending. A and B, for example, give index A_B on (A ASC, B
        ' ASC).
        Dim indexName As String = String.Join("_", columns.Select(Function(c) CleanColName(c)))
        Dim columnsString = String.Join(", ", columns.Select(Function(c) $"{c} ASC"))
        Dim strsql = String.Format("IF NOT EXISTS (SELECT name FROM sys.indexes WHERE name = '{0}') CREATE INDEX {0} ON dbo.{1} ({2})", indexName, table, columnsString)
        ExecuteNonQuery(strsql)
    End Sub

    Private Function CleanColName(column As String) As String
        Return column.Replace(" ", "").Replace(",", "_").Replace("[", "").Replace("]", "")
    End Function

    ''' <summary>
    ''' Derives the key column the same way as the fallback in GetIdFieldNames, dropping one
    ''' trailing 's' and adding 'ID'; the special names listed there are not consulted. Only that
    ''' uniqueidentifier primary key column is created, so other columns must be added afterwards
    ''' with AddColumn. An empty tableName makes Substring throw.
    ''' </summary>
    Public Sub CreateTable(tableName As String)
        Dim primaryKey As String = tableName
        If primaryKey.Substring(primaryKey.Length - 1, 1) = "s" Then
            primaryKey = primaryKey.Substring(0, primaryKey.Length - 1)
        End If
        primaryKey += "ID"
        Dim strSql As New StringBuilder
        strSql.AppendFormat("if not Exists(SELECT * FROM information_schema.tables where TABLE_NAME = '{0}') BEGIN ", tableName)
        strSql.AppendFormat("CREATE TABLE {0} ([{1}] UniqueIdentifier PRIMARY KEY NOT NULL) ", tableName, primaryKey)
        strSql.Append("END")
        ExecuteNonQuery(strSql.ToString)
    End Sub
    Public Sub DropTable(tableName As String)
        Dim strSql As New StringBuilder
        ' The IF EXISTS guard makes dropping a missing table do nothing.
        strSql.AppendFormat("if Exists(SELECT * FROM information_schema.tables where TABLE_NAME = '{0}') BEGIN ", tableName)
        strSql.AppendFormat("DROP TABLE {0} ", tableName)
        strSql.Append("END")
        ExecuteNonQuery(strSql.ToString)
    End Sub
    ''' <summary>
    ''' There is no existence check and no default handling here. With allowNull True, no
    ''' nullability clause is added, leaving nullability to the server's default for ALTER COLUMN.
    ''' </summary>
    Public Sub AlterColumn(tableName As String, columnName As String, sqlType As String, Optional allowNull As Boolean = False)
        Dim strSql As New StringBuilder
        strSql.AppendFormat("ALTER TABLE {0} ALTER COLUMN {1} {2} ", tableName, columnName, sqlType)
        If Not allowNull Then strSql.Append("not null ")
        ExecuteNonQuery(strSql.ToString)
    End Sub
    ''' <summary>
    ''' Drops the named constraint first, when one is given, and then the column. DropColumn also
    ''' finds and drops a default constraint on its own.
    ''' </summary>
    Public Sub DropColumnAndConstraint(tableName As String, columnName As String, Optional constraintName As String = Nothing)
        ' First drop the constraint
        If Not String.IsNullOrWhiteSpace(constraintName) Then
            DropConstraint(tableName, constraintName)
        End If
        ' Now drop the column
        DropColumn(tableName, columnName)
    End Sub
    Public Sub DropConstraint(tableName As String, constraintName As String)
        ' The guard only matches a default constraint of that name in dbo whose parent is
        ' dbo.tableName. Check and foreign key constraints are left in place without an error.
        Dim strSql = String.Format("IF EXISTS (SELECT * FROM sys.default_constraints WHERE object_id = OBJECT_ID(N'dbo.{1}') " &
                     "AND parent_object_id = OBJECT_ID(N'dbo.{0}')) " &
                     "ALTER TABLE [{0}] DROP CONSTRAINT [{1}]", tableName, constraintName)

        ExecuteNonQuery(strSql)
    End Sub

    Public Sub RemoveTrigger(triggerName As String)
        ' OBJECT_ID with type 'TR' makes the drop happen only when a trigger of that name exists.
        Dim strSql = String.Format("IF OBJECT_ID ('{0}', 'TR') IS NOT NULL DROP TRIGGER {0}", triggerName)
        ExecuteNonQuery(strSql)
    End Sub
    ''' <summary>
    ''' Characters at even positions counted from the start get weight 1, and those at odd positions
    ''' get weight 3; non-digits count as 0 through Val. For "12", the sum is 1 + 2×3 = 7, and (10 -
    ''' 7) Mod 10 gives "3". The outer Mod turns a sum that is a multiple of 10 into "0" rather than
    ''' "10".
    ''' </summary>
    Public Function Mod10CheckDigit(barcode As String) As String
        Dim csum As Integer = 0
        For i As Integer = barcode.Length - 1 To 0 Step -1
            If i Mod 2 = 0 Then
                csum += Val(barcode(i))
            Else
                csum += Val(barcode(i)) * 3
            End If
        Next
        Return (((10 - (csum Mod 10)) Mod 10)).ToString()
    End Function
    ''' <summary>
    ''' Groups the commands lazily, starting a new chunk only when the current one is non-empty and
    ''' adding the next command would pass MaxParamsPerBatch. Parameter counts 1000, 700 and 200
    ''' give [1000, 700], then [200], because 1900 is over the limit. Null commands are skipped, and
    ''' an input with no commands yields no chunks.
    ''' </summary>
    Public Iterator Function ChunkCommandsByParamLimit(commands As IEnumerable(Of SqlCommand)) As IEnumerable(Of List(Of SqlCommand))
        Dim chunk As New List(Of SqlCommand)()
        Dim chunkParamCount As Integer = 0

        For Each cmd In commands
            If cmd Is Nothing Then Continue For
            Dim paramCount As Integer = cmd.Parameters.Count

            If chunk.Count > 0 AndAlso chunkParamCount + paramCount > MaxParamsPerBatch Then
                Yield chunk
                chunk = New List(Of SqlCommand)()
                chunkParamCount = 0
            End If

            chunk.Add(cmd)
            chunkParamCount += paramCount
        Next

        If chunk.Count > 0 Then Yield chunk
    End Function

    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over this and the other async members marked
    ''' with it. Otherwise this method follows the same cache rules as ExecuteScalar.
    ''' ConfigureAwait(False) keeps its continuations off the caller's synchronization context.
    ''' </summary>
    <DebuggerStepThrough()>
    Public Async Function ExecuteScalarAsync(sql As String, Optional cacheSec As Integer = 0) As Task(Of Object)
        Dim ro = _sqlCache.GetObject(sql, cacheSec)
        If ro.InCache Then
            Return ro.Value
        End If
        Dim MyFunc =
            Async Function() As Task(Of Object)
                Using conn As New SqlConnection(Properties.SlbeConnectionString), myCmd As New SqlCommand(sql, conn)
                    Await conn.OpenAsync().ConfigureAwait(False)
                    Dim retObj As Object = Await myCmd.ExecuteScalarAsync().ConfigureAwait(False)
                    If cacheSec > 0 Then _sqlCache.SetObject(sql, retObj)
                    Return retObj
                End Using
            End Function
        Return Await Retries.SqlRetryAsync(Of Object)(MyFunc).ConfigureAwait(False)
    End Function

    <DebuggerStepThrough()>
    Public Async Function ExecuteScalarAsync(cmd As SqlCommand) As Task(Of Object)
        Using conn As New SqlConnection(Properties.SlbeConnectionString)
            cmd.Connection = conn
            Await conn.OpenAsync().ConfigureAwait(False)
            Return Await cmd.ExecuteScalarAsync().ConfigureAwait(False)
        End Using
    End Function

    <DebuggerStepThrough()>
    Public Async Function ExecuteScalarAsStringAsync(sql As String, Optional cacheSec As Integer = 0) As Task(Of String)
        ' Only this typed async wrapper passes cacheSec on. The other SQL-text wrappers call
        ' ExecuteScalarAsync with no caching.
        Return Clean.CleanString(Await ExecuteScalarAsync(sql, cacheSec))
    End Function

    <DebuggerStepThrough()>
    Public Async Function ExecuteScalarAsGuidAsync(sql As String) As Task(Of Guid)
        Return Clean.CleanGuid(Await ExecuteScalarAsync(sql))
    End Function

    <DebuggerStepThrough()>
    Public Async Function ExecuteScalarAsDateAsync(sql As String) As Task(Of DateTime)
        Return Clean.CleanDate(Await ExecuteScalarAsync(sql))
    End Function

    <DebuggerStepThrough()>
    Public Async Function ExecuteScalarAsIntegerAsync(sql As String) As Task(Of Integer)
        Return Clean.CleanNumberInteger(Await ExecuteScalarAsync(sql))
    End Function

    <DebuggerStepThrough()>
    Public Async Function ExecuteScalarAsIntegerAsync(cmd As SqlCommand) As Task(Of Integer)
        Return Clean.CleanNumberInteger(Await ExecuteScalarAsync(cmd))
    End Function

    <DebuggerStepThrough()>
    Public Async Function ExecuteScalarAsBooleanAsync(sql As String) As Task(Of Boolean)
        Return Clean.CleanBoolean(Await ExecuteScalarAsync(sql))
    End Function

    <DebuggerStepThrough()>
    Public Async Function ExecuteScalarAsDecimalAsync(sql As String) As Task(Of Decimal)
        Return Clean.CleanNumber(Await ExecuteScalarAsync(sql))
    End Function

    ''' <summary>
    ''' Get dataTable from provided sql string.
    ''' </summary>
    <DebuggerStepThrough()>
    Public Async Function GetDataTableAsync(sql As String, Optional schemaOnly As Boolean = False,
                                  Optional ignorePrimaryKey As Boolean = False,
                                  Optional tableName As String = Nothing) As Task(Of DataTable)
        ' Follows the same three load paths as GetDataTable. SqlDataAdapter has no async Fill or
        ' FillSchema, so those calls run on the thread pool through Task.Run. Only the reader path
        ' in FillDataTableFromSqlAsync is truly asynchronous.
        Dim MyFunc = Async Function() As Task(Of DataTable)
                         Dim dt As New DataTable
                         Using sqlConn As New SqlConnection(Properties.SlbeConnectionString),
                                   da As New SqlDataAdapter(sql, sqlConn)
                             da.MissingSchemaAction = MissingSchemaAction.AddWithKey
                             If schemaOnly Then
                                 Await Task.Run(Sub() da.FillSchema(dt, SchemaType.Mapped)).ConfigureAwait(False)
                             ElseIf ignorePrimaryKey Then
                                 Await Task.Run(Sub() da.FillSchema(dt, SchemaType.Mapped)).ConfigureAwait(False)
                                 dt.Constraints.Clear()
                                 Await FillDataTableFromSqlAsync(dt, sql, sqlConn).ConfigureAwait(False)
                             Else
                                 Dim constraintFailed As Boolean = False
                                 Try
                                     Await Task.Run(Sub() da.Fill(dt)).ConfigureAwait(False)
                                 Catch ex As ConstraintException
                                     ' Visual Basic does not allow Await inside a Catch block, so
                                     ' the failure is only flagged here and the refill happens
                                     ' after the Try.
                                     constraintFailed = True
                                 End Try
                                 If constraintFailed Then
                                     dt = New DataTable
                                     da.MissingSchemaAction = MissingSchemaAction.Add
                                     Await Task.Run(Sub() da.Fill(dt)).ConfigureAwait(False)
                                 End If
                             End If
                         End Using
                         If tableName IsNot Nothing Then
                             dt.TableName = tableName
                         End If
                         Return dt
                     End Function
        Return Await Retries.SqlRetryAsync(Of DataTable)(MyFunc).ConfigureAwait(False)
    End Function

    <DebuggerStepThrough()>
    Private Async Function FillDataTableFromSqlAsync(dt As DataTable, sql As String, conn As SqlConnection) As Task
        Try
            If Not conn.State = ConnectionState.Open Then
                Await conn.OpenAsync().ConfigureAwait(False)
            End If
            Using sqlCmd As New SqlCommand(sql, conn)
                Using myRdr As SqlDataReader = Await sqlCmd.ExecuteReaderAsync().ConfigureAwait(False)
                    While Await myRdr.ReadAsync().ConfigureAwait(False)
                        Dim dr As DataRow = dt.NewRow()
                        For i As Integer = 0 To dt.Columns.Count - 1
                            dr(i) = myRdr(i)
                        Next
                        dt.Rows.Add(dr)
                    End While
                End Using
            End Using
            conn.Close()
        Catch ex As Exception
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            Throw
        End Try
    End Function

    <DebuggerStepThrough()>
    Public Async Function ExecuteNonQueryAsync(sql As String, Optional timeoutSec As Integer = 30, Optional useMasterConnection As Boolean = False) As Task(Of Integer)
        Dim MyFunc = Async Function() As Task(Of Integer)
                         Dim connString = GetConnectionString(useMasterConnection)
                         Using conn As New SqlConnection(connString), myCmd As New SqlCommand(sql, conn)
                             Await conn.OpenAsync().ConfigureAwait(False)
                             myCmd.CommandTimeout = timeoutSec
                             Return Await myCmd.ExecuteNonQueryAsync().ConfigureAwait(False)
                         End Using
                     End Function
        ' Unlike the inner awaits, this final await has no ConfigureAwait(False), so the
        ' continuation resumes on the caller's context.
        Return Await Retries.SqlRetryAsync(Of Integer)(MyFunc)
    End Function

    <DebuggerStepThrough()>
    Public Async Function GetDataRowAsync(sql As String) As Task(Of DataRow)
        ' Loads the whole result with the default options and returns its first row, or Nothing
        ' when there are no rows.
        Dim dt As DataTable = Await GetDataTableAsync(sql)
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function

    <DebuggerStepThrough()>
    Public Async Function ExecuteNonQueryAsync(sql As String, conn As SqlConnection, Optional trans As SqlTransaction = Nothing, Optional timeoutSec As Integer = 30) As Task(Of Integer)
        Dim MyFunc = Async Function() As Task(Of Integer)
                         If conn.State <> ConnectionState.Open Then
                             Await conn.OpenAsync().ConfigureAwait(False)
                         End If
                         Using sqlCmd As New SqlCommand(sql, conn, trans)
                             sqlCmd.CommandTimeout = timeoutSec
                             Return Await sqlCmd.ExecuteNonQueryAsync().ConfigureAwait(False)
                         End Using
                     End Function
        Return Await Retries.SqlRetryAsync(Of Integer)(MyFunc)
    End Function

    <DebuggerStepThrough()>
    Public Async Function ExecuteNonQueryAsync(sqlCmd As SqlCommand) As Task(Of Integer)
        Dim numTries As Integer = 0

        Dim MyFunc = Async Function() As Task(Of Integer)
                         numTries += 1
                         Try
                             Using sqlConn As New SqlConnection(Properties.SlbeConnectionString)
                                 sqlCmd.Connection = sqlConn
                                 Await sqlConn.OpenAsync().ConfigureAwait(False)
                                 Return Await sqlCmd.ExecuteNonQueryAsync().ConfigureAwait(False)
                             End Using
                         Catch ex As SqlException When IsRetriedInsertPkDup(ex, sqlCmd, numTries)
                             ' Prior attempt committed but ack lost; treat retry as success.
                             Return 1
                         End Try
                     End Function
        Return Await Retries.SqlRetryAsync(Of Integer)(MyFunc)
    End Function

End Module
