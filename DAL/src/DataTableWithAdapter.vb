' Wraps a DataTable around a SQL query and a connection string so that the table can fill, reload
' and save itself. Fill and FillAsync run the stored query and load the result into this table.
' They can also build columns, string lengths, auto-increment settings and the primary key from
' the reader's schema. Reloading has two steps: the first may rewrite the query text and fills a
' separate private table, and the second compares that table with the current rows and merges only
' when they differ. Shared helpers look tables up in a DataSet, cast them to this type, and reload
' or save them, running dataset saves concurrently.
Imports System.Data.SqlClient

Public Class DataTableWithAdapter
    Inherits DataTable

    Private _sql As String
    Private ReadOnly _getFullSchema As Boolean
    Private ReadOnly _connString As String
    Private ReadOnly _isReadOnly As Boolean
    Private ReadOnly _commandTimeout As Integer
    Private ReadOnly _retryOnQueryTimeout As Boolean

    ''' <summary>
    ''' Holds the result of the first reload step until Reload2Of2 merges it. Reload1Of2 or
    ''' Reload1Of2Async must run before Reload2Of2, since only they assign this field.
    ''' </summary>
    Private _dtReload As DataTable

    Public Sub New()

    End Sub

    ''' <summary>
    ''' A Nothing connString falls back to the NormevoConnectionString setting. A commandTimeout of
    ''' 0 or less keeps the SqlCommand default, because only positive values are assigned when
    ''' filling.
    ''' </summary>
    Public Sub New(sql As String, tableName As String, Optional connString As String = Nothing, Optional getFullSchema As Boolean = False, Optional isReadonly As Boolean = False, Optional commandTimeout As Integer = 0, Optional retryOnQueryTimeout As Boolean = True)
        _sql = sql
        _getFullSchema = getFullSchema
        _isReadOnly = isReadonly

        Me.TableName = tableName

        _connString = If(connString, My.Settings.NormevoConnectionString)
        _commandTimeout = commandTimeout
        _retryOnQueryTimeout = retryOnQueryTimeout

    End Sub

    Public Sub Fill()
        FillWithRetry(Me, _getFullSchema)
    End Sub

    ''' <summary>
    ''' _retryOnQueryTimeout picks which Retries helper wraps the fill. Fill passes this table with
    ''' the configured schema flag, while reloads pass a fresh table with getFullSchema left False.
    ''' </summary>
    Private Sub FillWithRetry(dt As DataTable, Optional getFullSchema As Boolean = False)
        If _retryOnQueryTimeout Then
            Retries.SqlRetry(Sub() FillDataTable(dt, getFullSchema))
        Else
            Retries.SqlRetryNoQueryTimeout(Sub() FillDataTable(dt, getFullSchema))
        End If
    End Sub

    ''' <summary>
    ''' Swaps one id for another in the query text, using each Guid's string form as the search text
    ''' and the replacement text.
    ''' </summary>
    Public Sub Reload(origId As Guid, newId As Guid)
        Reload(origId.ToString, newId.ToString)
    End Sub

    Public Sub Reload(Optional sqlToReplace As String = Nothing, Optional newSql As String = Nothing)

        Reload1Of2(sqlToReplace, newSql)

        Reload2Of2()

    End Sub

    ''' <summary>
    ''' Fills a new private table rather than this one, so the current rows stay untouched until
    ''' Reload2Of2 decides whether to merge.
    ''' </summary>
    Public Sub Reload1Of2(Optional sqlToReplace As String = Nothing, Optional newSql As String = Nothing)
        _dtReload = New DataTable

        UpdateSql(newSql, sqlToReplace)

        FillWithRetry(_dtReload)

    End Sub

    Private Sub UpdateSql(newSql As String, sqlToReplace As String)
        ' A Nothing newSql leaves the query unchanged, even when sqlToReplace is given.
        If Not newSql Is Nothing Then
            If sqlToReplace Is Nothing Then
                _sql = newSql
            Else
                ' Replaces every occurrence. For example, 'SELECT * FROM T WHERE A=1 OR B=1' with
                ' '1' replaced by '2' becomes '... A=2 OR B=2'.
                _sql = _sql.Replace(sqlToReplace, newSql)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when DatabaseUtils.TablesDiffer reports a difference and the fresh rows
    ''' have been merged into this table, so callers can skip refresh work otherwise.
    ''' </summary>
    Public Function Reload2Of2() As Boolean
        If DatabaseUtils.TablesDiffer(_dtReload, Me) Then
            DatabaseUtils.MergeNewTable(_dtReload, Me)
            Return True
        End If
        Return False
    End Function

    Public Sub Save()
        ' Read-only tables return without touching the database.
        If _isReadOnly Then Exit Sub
        Models.ChangeSet.SaveDataTableChanges(Me)
    End Sub

    Public Shared Sub ReloadTable(ds As DataSet, tableName As String, origId As Guid, newId As Guid)
        ReloadTable(ds, tableName, origId.ToString, newId.ToString)
    End Sub
    Public Shared Sub ReloadTable(ds As DataSet, tableName As String, Optional sqlToReplace As String = Nothing, Optional newSql As String = Nothing)
        ' The named table must exist and be a DataTableWithAdapter, because it is cast directly
        ' and then reloaded.
        Dim dt = DirectCast(ds.Tables(tableName), DataTableWithAdapter)

        dt.Reload(sqlToReplace, newSql)
    End Sub
    Public Shared Sub SaveTable(ds As DataSet, tableName As String)
        ' Unlike ReloadTable, a name that is not in the DataSet is skipped quietly.
        If Not ds.Tables.Contains(tableName) Then Exit Sub
        Dim dt = DirectCast(ds.Tables(tableName), DataTableWithAdapter)
        dt.Save()
    End Sub

    Public Shared Sub SaveTable(dt As DataTable)
        Dim dtwa = DirectCast(dt, DataTableWithAdapter)
        dtwa.Save()
    End Sub

    Public Shared Sub SaveDataset(ds As DataSet)
        ' Only tables whose runtime type name is exactly DataTableWithAdapter, and that
        ' DatabaseUtils.DataTableHasChanges reports as changed, are saved.
        Dim dtList = (From dt As DataTable In ds.Tables Where dt.GetType().Name = "DataTableWithAdapter").Cast(Of DataTableWithAdapter).Where(Function(dtwa) DatabaseUtils.DataTableHasChanges(dtwa)).ToList

        ' Parallel.ForEach returns only after every selected table has saved, and saves of
        ' different tables may run at the same time on separate threads.
        Parallel.ForEach(dtList, Sub(dtwa) dtwa.Save())
    End Sub
    Private Sub FillDataTable(dt As DataTable, Optional getFullSchema As Boolean = False)
        Using sqlConn = New SqlClient.SqlConnection(Me._connString)
            Using cmd = New SqlClient.SqlCommand(Me._sql, sqlConn)
                If Me._commandTimeout > 0 Then
                    cmd.CommandTimeout = Me._commandTimeout
                End If
                sqlConn.Open()
                Using dr = cmd.ExecuteReader()
                    ProcessReaderIntoDataTable(dt, getFullSchema, dr)
                End Using
            End Using
        End Using
    End Sub

    Private Shared Sub ProcessReaderIntoDataTable(dt As DataTable, getFullSchema As Boolean, reader As SqlDataReader)
        ' Clear drops the rows but keeps existing columns, so a repeated fill of the same table
        ' reuses them through the Contains check below.
        dt.Clear()
        If getFullSchema Then
            Dim dtSchema = reader.GetSchemaTable()
            Dim keyCols As New List(Of DataColumn)

            ' AutoIncrement property is not set automatically, so we copy from schema to dataTable, see https://stackoverflow.com/questions/17481212/auto-increment-in-datatable-copy

            For Each row As DataRow In dtSchema.Rows
                Dim colName = row("ColumnName").ToString
                Dim colType = Type.GetType(row("DataType").ToString)
                Dim colAllowDBNull = Clean.CleanBoolean(row("AllowDBNull"), False)
                Dim colSize As Integer
                ' A missing size becomes -1, which the MaxLength check ignores. For example, an
                ' nvarchar(50) column reports 50 and gets MaxLength 50.
                If row("ColumnSize") Is DBNull.Value Then
                    colSize = -1
                Else
                    colSize = Clean.CleanNumberInteger(row("ColumnSize"))
                End If
                Dim colKey = Clean.CleanBoolean(row("IsKey"), False)
                Dim colAutoInc = Clean.CleanBoolean(row("IsAutoIncrement"), False)

                ' An existing column is reused and its settings are overwritten, so refilling
                ' never duplicates columns.
                Dim col = If(dt.Columns.Contains(colName), dt.Columns(colName), New DataColumn(colName, colType))

                With col
                    .AllowDBNull = colAllowDBNull

                    If colSize > 0 AndAlso colType Is GetType(String) Then
                        .MaxLength = colSize
                    End If
                    .AutoIncrement = colAutoInc
                    If colAutoInc Then
                        .AutoIncrementSeed = 1
                        .AutoIncrementStep = 1
                    End If
                End With

                ' Only columns created just above are added, since reused columns already belong
                ' to this table.
                If col.Table Is Nothing Then dt.Columns.Add(col)
                If colKey Then
                    ' Key columns are collected, so a composite key keeps all its columns.
                    keyCols.Add(col)
                End If
            Next
            ' The primary key is set only when the schema marks at least one column as a key.
            If keyCols.Count > 0 Then dt.PrimaryKey = keyCols.ToArray()

            While reader.Read()
                ' Values are read by ordinal into an array sized to the table's column count,
                ' which lines up with the schema rows added above.
                Dim values(dt.Columns.Count - 1) As Object
                reader.GetValues(values)
                dt.Rows.Add(values)
            End While

            ' Marks the loaded rows Unchanged, so a later Save sees only the edits made after the
            ' fill.
            dt.AcceptChanges()

        Else
            ' Without the full schema, DataTable.Load builds the columns and rows from the reader
            ' itself.
            dt.Load(reader)

        End If
    End Sub

    Public Async Function FillAsync() As Task
        Await FillDataTableAsync(Me, Me._getFullSchema)
    End Function

    Public Async Function ReloadAsync(origId As Guid, newId As Guid) As Task
        Await ReloadAsync(origId.ToString, newId.ToString)
    End Function

    Public Async Function ReloadAsync(Optional sqlToReplace As String = Nothing, Optional newSql As String = Nothing) As Task

        Await Reload1Of2Async(sqlToReplace, newSql)

        ' Runs only after the awaited fill has completed, so the comparison sees the finished
        ' reload table.
        Reload2Of2()

    End Function

    Public Async Function Reload1Of2Async(Optional sqlToReplace As String = Nothing, Optional newSql As String = Nothing) As Task
        _dtReload = New DataTable

        UpdateSql(newSql, sqlToReplace)

        Await FillDataTableAsync(_dtReload)

    End Function

    Public Shared Async Function SaveDatasetAsync(ds As DataSet) As Task
        Dim dtList = (From dt As DataTable In ds.Tables Where dt.GetType().Name = "DataTableWithAdapter").Cast(Of DataTableWithAdapter).Where(Function(dtwa) DatabaseUtils.DataTableHasChanges(dtwa)).ToList

        ' Each save runs on the thread pool through Task.Run. WhenAll completes once every task
        ' has ended and surfaces any failures.
        Dim tasks = dtList.Select(Function(dtwa) Task.Run(Sub() dtwa.Save())).ToArray

        Await Task.WhenAll(tasks)

    End Function

    Private Async Function FillDataTableAsync(dt As DataTable, Optional getFullSchema As Boolean = False) As Task
        ' This path goes through Retries.SqlRetryAsync whatever _retryOnQueryTimeout holds.
        ' ConfigureAwait(False) lets the reader processing continue off the caller's context.
        Await Retries.SqlRetryAsync(Of Task)(Async Function()

                                                 Using sqlConn = New SqlClient.SqlConnection(Me._connString)
                                                     Using cmd = New SqlClient.SqlCommand(Me._sql, sqlConn)
                                                         If Me._commandTimeout > 0 Then
                                                             cmd.CommandTimeout = Me._commandTimeout
                                                         End If
                                                         Await sqlConn.OpenAsync().ConfigureAwait(False)
                                                         Using dr = Await cmd.ExecuteReaderAsync().ConfigureAwait(False)
                                                             ProcessReaderIntoDataTable(dt, getFullSchema, dr)
                                                         End Using
                                                     End Using
                                                 End Using

                                                 ' The lambda has already awaited its work, so it
                                                 ' returns a completed task to satisfy the Task
                                                 ' result type.
                                                 Return Task.CompletedTask
                                             End Function).ConfigureAwait(False)
    End Function

End Class
