' Turns the pending changes of a DataTable into SQL deletes, inserts and updates, and then accepts
' those changes on the table. Each changed row is wrapped in a ChangeSet, which keeps detached
' copies of the old values and a reference to the live row for new values, and reports its state
' from which fields are set. The generic save builds ObjectCrud instances and lets them produce
' batched commands. The table-based save writes its own SQL row by row and compares only the
' columns that the DataTable and the database table share. Both saves drop rows marked Modified
' whose values did not actually change.
Namespace Models
''' <summary>
''' Change set class to store original/modified rows 
''' from a deleted/added/modified DataRow.  
''' Original row will be empty if an Added change,
''' and Modified row will be empty if a Deleted change 
''' </summary>
Public Class ChangeSet

    Public Enum States
        Deleted
        Added
        Modified
    End Enum

    ''' <summary>
    ''' Raised once for each change written by the generic save, with no arguments, so handlers
    ''' cannot tell which row changed.
    ''' </summary>
    Public Shared Event RowUpdated()
    ''' <summary>
    ''' Deleted and Original hold detached copies made by GetRowVersion. Modified is the live row
    ''' from the table, so writing to it updates the DataTable.
    ''' </summary>
    Public Deleted As DataRow
    Public Original As DataRow
    Public Modified As DataRow

    ''' <summary>
    ''' Exactly one state branch runs. A row in any other state, such as Unchanged, leaves all three
    ''' fields Nothing, and GetState then reports Added.
    ''' </summary>
    Public Sub New(changedDr As DataRow)
        Select Case changedDr.RowState
            Case DataRowState.Deleted
                Me.Deleted = GetRowVersion(changedDr, DataRowVersion.Original)
            Case DataRowState.Added
                Me.Modified = changedDr
            Case DataRowState.Modified
                Me.Original = GetRowVersion(changedDr, DataRowVersion.Original)
                Me.Modified = changedDr
        End Select
    End Sub

    ''' <summary>
    ''' The state comes from which fields are filled, not from a stored flag. After AcceptChanges,
    ''' Original is set and Modified is Nothing, which still reads as Modified.
    ''' </summary>
    Public Function GetState() As States
        If Me.Deleted IsNot Nothing Then
            Return States.Deleted
        ElseIf Me.Original Is Nothing Then
            Return States.Added
        Else
            Return States.Modified
        End If
    End Function

    ''' <summary>
    ''' The first non-Nothing row decides the name. Copies made by GetRowVersion still carry their
    ''' source table, so any of them works.
    ''' </summary>
    Public Function TableName() As String
        Return If(Me.Deleted IsNot Nothing, Me.Deleted.Table.TableName,
                  If(Me.Original IsNot Nothing, Me.Original.Table.TableName,
                  If(Me.Modified IsNot Nothing, Me.Modified.Table.TableName, Nothing)))
    End Function

    ''' <summary>
    ''' Moves modified up to original and leaves modified and deleted empty 
    ''' </summary>
    Public Sub AcceptChanges()
        ' This only shifts references inside the ChangeSet. The underlying DataRow and DataTable
        ' are not touched.
        Select Case GetState()
            Case States.Deleted
                Me.Deleted = Nothing
            Case States.Added, States.Modified
                Me.Original = Me.Modified
                Me.Modified = Nothing
        End Select
    End Sub

    Private Shared Function GetChangedRows(dt As DataTable) As List(Of ChangeSet)
        'Filter out unmodified rows, which will have to check all cols to find proper changes
        'due to how DataRow row state behaves with foreign keys and and other triggers 
        Dim changedRows = dt.AsEnumerable().
            Where(Function(dr)
                      ' A Modified row is dropped when every column's Original value equals its
                      ' Current value. For example, setting a column from 5 back to 5 marks the
                      ' row Modified, but the row is still skipped. Added and Deleted rows always
                      ' pass.
                      If dr.RowState = DataRowState.Modified AndAlso Not dr.Table.Columns.Cast(Of DataColumn).Any(Function(c) Not dr(c, DataRowVersion.Original).Equals(dr(c, DataRowVersion.Current))) Then Return False
                      Return {DataRowState.Deleted, DataRowState.Added, DataRowState.Modified}.Contains(dr.RowState)
                  End Function).
            Select(Function(changedDr) New ChangeSet(changedDr))

        Return changedRows.ToList()
    End Function

    ''' <summary>
    ''' NewRow creates a row that is never added to the table, so the copy stays detached. This is
    ''' how a Deleted row's original values stay readable, because its Current version can no longer
    ''' be read.
    ''' </summary>
    Private Shared Function GetRowVersion(dr As DataRow, version As DataRowVersion) As DataRow
        Dim dt = dr.Table
        Dim result = dt.NewRow()
        For Each dc As DataColumn In dt.Columns
            result(dc) = dr(dc, version)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns only the change sets that produced a non-empty command. If nothing qualifies, an
    ''' empty list is returned and the table's changes are not accepted.
    ''' </summary>
    Public Shared Function SaveDataTableChanges(Of T As {New, ObjectCrud(Of T)})(dt As DataTable, tableName As String) As List(Of ChangeSet)
        ' Gather all changes
        Dim changes = GetChangedRows(dt)
        If changes.Count = 0 Then Return changes

        Dim cmds As New List(Of SqlClient.SqlCommand)
        Dim sqlChanges As New List(Of ChangeSet)

        For Each cs In changes
            Dim cmd As SqlClient.SqlCommand = Nothing

            Select Case cs.GetState()
                Case States.Deleted   'Delete 
                    ' Each state builds an instance of T from the relevant row version and lets
                    ' the instance build its own SQL.
                    Dim state = DatabaseUtils.NewOfType(Of T)(cs.Deleted)
                    cmd = state.BuildDeleteCommand()

                Case States.Added     'Insert
                    Dim state = DatabaseUtils.NewOfType(Of T)(cs.Modified)
                    Dim idFields = DatabaseUtils.GetIdFieldNames(tableName)
                    ' Each id column's value from the row is copied onto the property of the same
                    ' name, so the insert uses the row's key values.
                    idFields.ForEach(Sub(idName)
                                         CallByName(state, idName, CallType.Set, cs.Modified(idName))
                                     End Sub)
                    cmd = state.BuildInsertCommand(True)

                Case States.Modified  'Update
                    Dim state = DatabaseUtils.NewOfType(Of T)(cs.Modified)
                    ' The update command receives the old state as well, so it can compare against
                    ' it and locate the row by its original values.
                    Dim state_old = DatabaseUtils.NewOfType(Of T)(cs.Original)
                    cmd = state.BuildUpdateCommand(state_old)

            End Select

            ' Commands with empty text are skipped together with their change sets, so sqlChanges,
            ' the event count and the return value match what actually runs.
            If cmd IsNot Nothing AndAlso Not String.IsNullOrEmpty(cmd.CommandText) Then
                cmds.Add(cmd)
                sqlChanges.Add(cs)
            End If
        Next

        'All changes may be worthless, catch it early 
        If cmds.Count = 0 Then
            ' The table is left unaccepted here, so its rows keep their pending states.
            changes.Clear()
            Return changes
        End If

        ' Commands are grouped so that each group stays within the parameter limit. Each group is
        ' then merged into one command and executed.
        For Each newBatch In DatabaseUtils.ChunkCommandsByParamLimit(cmds)
            DatabaseUtils.ExecuteNonQuery(DatabaseUtils.MergeCommands(newBatch))
        Next

        'Fire off a updated event for each row change
        For Each cs In sqlChanges
            RaiseEvent RowUpdated()
        Next

        ' This runs only after every batch has succeeded. If a batch throws, the table keeps its
        ' pending row states, even though earlier batches were already written.
        dt.AcceptChanges()

        Return sqlChanges
    End Function

#Region "Table based utilities"

    ''' <summary>
    ''' Changes are saved to the database table named by dt.TableName, one statement per changed
    ''' row, and each statement runs immediately.
    ''' </summary>
    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        Dim tableName As String = dt.TableName
        Dim sharedColumnNames As List(Of String) = Nothing

        ''' We need to know the column names shared between the table and datatable before we can iterate 
        ''' through the columns to accurately compare original to modified row version for modification checks
        ''' Otherwise we will flag any added columns as modified rows since the original version is null when the dt was first loaded prior to schema change  
        Dim GetSharedColumnNames = Function() As List(Of String)
                                       ' The shared column list is computed on first use and then
                                       ' reused for every row, so the database is queried for
                                       ' column names at most once per call.
                                       If sharedColumnNames Is Nothing Then
                                           Dim dtColumns = dt.Columns.Cast(Of DataColumn).Select(Function(dc) dc.ColumnName).ToList()
                                           Dim tableColumns = DatabaseUtils.GetTableColumnNames(tableName)
                                           sharedColumnNames = dtColumns.Intersect(tableColumns).ToList()
                                       End If
                                       Return sharedColumnNames
                                   End Function

        Dim GetRowColumnNames = Function(dr As DataRow) As List(Of String)
                                    ' Columns that are DBNull in the row are left out, so an
                                    ' insert lists only the columns that have values and the
                                    ' database decides the rest.
                                    Return GetSharedColumnNames().Where(Function(field) dr(field) IsNot DBNull.Value).ToList()
                                End Function

        ' Nothing and DBNull count as the same empty value, and an empty value never equals a
        ' present one.
        Dim IsNullOrDbNull = Function(o As Object) (o Is Nothing OrElse o Is DBNull.Value)

        Dim RowCompare = Function(o1 As Object, o2 As Object) As Boolean
                             If IsNullOrDbNull(o1) AndAlso IsNullOrDbNull(o2) Then
                                 Return True
                             ElseIf IsNullOrDbNull(o1) OrElse IsNullOrDbNull(o2) Then
                                 Return False
                             End If

                             ' Binary and date values are compared by content. Other values are
                             ' compared by their text, so Integer 1 and String "1" count as equal
                             ' and produce no update.
                             If TypeOf o1 Is Byte() AndAlso TypeOf o2 Is Byte() Then
                                 Return DirectCast(o1, Byte()).SequenceEqual(DirectCast(o2, Byte()))
                             ElseIf TypeOf o1 Is DateTime AndAlso TypeOf o2 Is DateTime Then
                                 Return o1.Equals(o2)
                             End If
                             ' Text comparison means Integer 5 and Decimal 5.0 give "5" and "5.0",
                             ' which differ, so that column is updated.
                             Return (o1.ToString() = o2.ToString())
                         End Function

        Dim GetModifiedFields = Function(cs As ChangeSet) As List(Of KeyValuePair(Of String, Object))
                                    Dim result As New List(Of KeyValuePair(Of String, Object))
                                    Dim columnNames = GetSharedColumnNames()
                                    For Each columnName In columnNames
                                        ' Only shared columns are compared, so columns added to
                                        ' the table after the DataTable was loaded never count as
                                        ' changed.
                                        If Not RowCompare(cs.Original(columnName), cs.Modified(columnName)) Then
                                            Dim kv As New KeyValuePair(Of String, Object)(columnName, cs.Modified(columnName))
                                            result.Add(kv)
                                        End If
                                    Next

                                    Return result
                                End Function

        ' Gather all changes
        Dim changes = GetChangedRows(dt)
        ' This skips the column lookups entirely when nothing changed.
        If changes.Count = 0 Then Exit Sub

        For Each cs In changes
            Dim cmd As New SqlClient.SqlCommand

            Select Case cs.GetState()
                Case States.Deleted   'Delete 
                    Dim whereElems As DatabaseUtils.WhereElements = DatabaseUtils.WhereElements.GetWhereElements(cs.Deleted)
                    cmd.Parameters.AddRange(whereElems.SqlParams.ToArray())
                    ' The row is located by the old values held in the detached copy, not by id
                    ' alone.
                    cmd.CommandText = String.Format("DELETE FROM {0} {1}", tableName, whereElems.GetWhereClause(False, False))
                    DatabaseUtils.ExecuteNonQuery(cmd)


                Case States.Added     'Insert
                    Dim idField As String = DatabaseUtils.GetIdFieldName(tableName)
                    Dim fieldNames As List(Of String) = GetRowColumnNames(cs.Modified)
                    ' For tables whose id is produced on insert, the id column is never sent. If
                    ' no columns are left, no insert runs.
                    If DatabaseUtils.GetIdOnInsert(tableName) Then fieldNames.Remove(idField)
                    If fieldNames.Count > 0 Then
                        Dim paramNames As New List(Of String)
                        For Each field In fieldNames
                            Dim paramName = String.Format("@{0}", field)
                            paramNames.Add(paramName)
                            ' Each column gets a parameter named after the column, and string
                            ' values pass through CleanValueForXml first.
                            cmd.Parameters.AddWithValue(paramName, CleanValueForXml(cs.Modified(field)))
                        Next
                        Dim fieldNamesTrimmed = String.Join(", ", fieldNames.Select(Function(field) String.Format("[{0}]", field)).ToList())
                        Dim paramNamesTrimmed = String.Join(", ", paramNames)
                        cmd.CommandText = String.Format("Insert into {0} ({1}) VALUES ({2})", tableName, fieldNamesTrimmed, paramNamesTrimmed)
                        If DatabaseUtils.GetIdOnInsert(tableName) Then
                            ' SCOPE_IDENTITY returns the id produced by this insert. Because
                            ' cs.Modified is the live row, the new id lands back in the DataTable.
                            cmd.CommandText += "; SELECT SCOPE_IDENTITY();"
                            Dim newId As Integer = DatabaseUtils.ExecuteScalarAsInteger(cmd)
                            Dim modifiedDR As DataRow = cs.Modified
                            If modifiedDR Is Nothing Then
                                Throw New Exception(String.Format("Unable to get modified row for table '{0}'", tableName))
                            End If
                            ' A read-only id column is unlocked just long enough to store the new
                            ' id, and then it is locked again.
                            If modifiedDR.Table.Columns(idField).ReadOnly Then
                                modifiedDR.Table.Columns(idField).ReadOnly = False
                                modifiedDR(idField) = newId
                                modifiedDR.Table.Columns(idField).ReadOnly = True
                            Else
                                modifiedDR(idField) = newId
                            End If
                        Else
                            ' The insert runs without reading anything back, so any id produced by
                            ' the database is not stored in the row.
                            DatabaseUtils.ExecuteNonQuery(cmd)
                        End If
                    End If

                Case States.Modified  'Update
                    Dim modifiedFields As List(Of KeyValuePair(Of String, Object)) = GetModifiedFields(cs)
                    Dim paramSets As New List(Of String)
                    For Each item In modifiedFields
                        Dim paramName = String.Format("@{0}", item.Key)
                        paramSets.Add(String.Format("[{0}] = {1}", item.Key, paramName))
                        cmd.Parameters.AddWithValue(paramName, CleanValueForXml(item.Value))
                    Next
                    ' An update runs only when at least one shared column differs.
                    If modifiedFields.Count > 0 Then
                        ' The row is found by its pre-change values, and only the columns that
                        ' differ are set.
                        Dim whereElems As DatabaseUtils.WhereElements = DatabaseUtils.WhereElements.GetWhereElements(cs.Original)
                        cmd.Parameters.AddRange(whereElems.SqlParams.ToArray())
                        cmd.CommandText = String.Format("UPDATE {0} SET {1} {2}", tableName, String.Join(", ", paramSets), whereElems.GetWhereClause(False, False))
                        DatabaseUtils.ExecuteNonQuery(cmd)
                    End If

            End Select
        Next

        ' This runs only after every row has succeeded. An exception partway through leaves the
        ' earlier rows written but the table's row states unchanged.
        dt.AcceptChanges()

    End Sub

    ''' <summary>
    ''' Nothing, DBNull and non-string values pass through unchanged. A string that fails
    ''' Clean.IsValidForXml is replaced by the result of Clean.CleanForXml.
    ''' </summary>
    Private Shared Function CleanValueForXml(value As Object) As Object
        If value Is Nothing OrElse value Is DBNull.Value Then Return value
        If TypeOf value Is String Then
            Dim strValue As String = value
            If Not Clean.IsValidForXml(strValue) Then Return Clean.CleanForXml(strValue)
            Return strValue
        End If

        Return value
    End Function

#End Region

End Class
End Namespace
