' Provides a reflection-based base for data objects whose public properties map onto the columns
' of one database table, covering loading a row and writing inserts, updates and deletes. A
' constructor resolves a DataRow from a row, an XML string or an id. ParseDr copies matching
' columns into properties and stores a cloned snapshot in _origObject. Save issues an INSERT when
' no snapshot exists, otherwise an UPDATE limited to the fields that differ from the snapshot, and
' then re-snapshots. The snapshot also drives HasChanges and the audit detail builders, while the
' shared Get methods take the table name from a TableNameAttribute on T rather than from
' _tableName.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Reflection
Imports System.Text

Namespace Models
''' <summary>
''' T is expected to be the class deriving from this one: Clone builds a New T and copies this
''' instance's properties into it by name, and the snapshot is held as T.
''' </summary>
Public Class ObjectCrud(Of T As New)
    Implements ICloneable
    ''' <summary>
    ''' Holds the property values as last loaded or saved. Nothing marks a new, unsaved record,
    ''' which makes Save insert and HasChanges return True.
    ''' </summary>
    Private _origObject As T
    ''' <summary>
    ''' Table name used in every SQL string and id lookup. It is fixed at construction, so an
    ''' instance made with the parameterless constructor has none.
    ''' </summary>
    Private ReadOnly _tableName As String

    Public Sub New()
    End Sub
    Public Sub New(tableName As String)
        _tableName = tableName
    End Sub

    ''' <summary>
    ''' Loads immediately: when no row is found ParseDr throws, so a failed lookup surfaces as an
    ''' exception from the constructor.
    ''' </summary>
    Public Sub New(drOrId As Object, tableName As String)
        _tableName = tableName
        Dim dr As DataRow = GetDr(drOrId)
        ParseDr(dr, Me)
    End Sub

    ''' <summary>
    ''' Dispatches on the runtime type name. A type whose name contains Row is cast to DataRow, a
    ''' String is read as XML, and anything else is cleaned into a Guid and looked up by id. A
    ''' Nothing argument yields Nothing, which ParseDr then rejects.
    ''' </summary>
    Private Function GetDr(drOrIdOrXml As Object) As DataRow
        If drOrIdOrXml Is Nothing Then Return Nothing
        Dim typeName As String = drOrIdOrXml.GetType.Name
        If typeName.Contains("Row") Then Return DirectCast(drOrIdOrXml, DataRow)
        If typeName = "String" Then Return ParseXmlToDr(drOrIdOrXml)

        Dim id As Guid = Clean.CleanGuid(drOrIdOrXml)
        Return GetDrFromId(id)
    End Function

    ''' <summary>
    ''' Returns the first row of the first table read from the XML; XML with no table or no row
    ''' raises an index error rather than returning Nothing.
    ''' </summary>
    Private Function ParseXmlToDr(xml As String) As DataRow
        Dim ds As New DataSet
        ds.ReadXml(New System.IO.StringReader(xml))
        Return ds.Tables(0).Rows(0)
    End Function

    ''' <summary>
    ''' Selects the whole row whose id column, as named by DatabaseUtils for this table, equals the
    ''' Guid's text.
    ''' </summary>
    Private Function GetDrFromId(id As Guid) As DataRow
        Dim idFieldName As String = DatabaseUtils.GetIdFieldName(_tableName)
        Dim dr As DataRow = DatabaseUtils.GetDataRow(String.Format("Select * FROM {1} WHERE {2} = '{0}'",
                                                                   id, _tableName, idFieldName))
        Return dr
    End Function

    ''' <summary>
    ''' Copies each non-null column into the public property of the same name on self, converting
    ''' where types differ, and finishes by taking the snapshot. Columns without a matching
    ''' property, and DBNull values, are skipped, so those properties keep their current values.
    ''' </summary>
    Public Sub ParseDr(dr As DataRow, self As Object)
        If dr Is Nothing Then Throw New Exception(String.Format("Item not found in {0}", _tableName))

        Dim dcc As DataColumnCollection = dr.Table.Columns
        Dim thisType As Type = self.GetType

        For Each dc As DataColumn In dcc
            If dr.Item(dc.ColumnName).GetType.Name = "DBNull" Then Continue For

            'Check for nulls before changing an object's value:
            Dim pi As System.Reflection.PropertyInfo = thisType.GetProperty(dc.ColumnName)
            If pi Is Nothing Then Continue For

            Dim v As Object
            Dim fieldTypeName As String = pi.PropertyType.Name
            Dim rowDataTypeName As String = dr.Item(dc.ColumnName).GetType.Name
            ' Conversion order: matching runtime type names are assigned directly, a Guid property
            ' is parsed from the value's text, and a Byte[] property receives the value's UTF-16
            ' bytes. Everything else goes through CTypeDynamic, which throws if no conversion
            ' exists. For example, the string "abc" into a Byte[] property gives six bytes.
            If fieldTypeName = rowDataTypeName Then
                v = dr.Item(dc.ColumnName)
            ElseIf fieldTypeName = "Guid" Then
                v = ParseGuid(dr.Item(dc.ColumnName))
            ElseIf fieldTypeName = "Byte[]" Then
                v = System.Text.Encoding.Unicode.GetBytes(dr.Item(dc.ColumnName))
            Else
                v = CTypeDynamic(dr.Item(dc.ColumnName), pi.PropertyType)
            End If
            pi.SetValue(self, v)
        Next

        ' The snapshot is taken after every property is set, so it matches the loaded values.
        _origObject = self.Clone()
    End Sub

    ''' <summary>
    ''' Returns Guid.Empty when the cleaned text does not parse, because TryParse leaves g at its
    ''' default on failure, so bad text never throws here.
    ''' </summary>
    Private Function ParseGuid(o As Object) As Guid
        Dim s As String = Clean.CleanString(o, "", False)
        Dim g As Guid
        Guid.TryParse(s, g)
        Return g
    End Function

    ''' <summary>
    ''' Chooses insert or update from the snapshot, then re-snapshots so a later Save compares
    ''' against the values just written.
    ''' </summary>
    Public Overridable Sub Save(Optional ignoreRendavioFields As Boolean = True)
        If _origObject Is Nothing Then
            SaveNewRecord(ignoreRendavioFields)
        Else
            SaveChangedFields()
        End If
        _origObject = CType(Clone(), T)
    End Sub

    ''' <summary>
    ''' Inserts regardless of whether a snapshot exists, so a loaded object can be written as a new
    ''' row. The new snapshot makes later Save calls update.
    ''' </summary>
    Public Sub SaveAsNew(Optional ignoreRendavioFields As Boolean = True)
        SaveNewRecord(ignoreRendavioFields)
        _origObject = CType(Clone(), T)
    End Sub

    Public Overridable Sub Delete()
        Dim sq As SqlCommand = BuildDeleteCommand()
        DatabaseUtils.ExecuteNonQuery(sq)
    End Sub
    Public Function BuildDeleteCommand() As SqlCommand
        Dim sql As String
        Dim idValue As Object = Nothing
        Select Case _tableName
            Case "LedgerPaymentJunction"
                Dim ledgerID As Guid = CallByName(Me, "LedgerID", CallType.Get)
                Dim paymentID As Guid = CallByName(Me, "PaymentID", CallType.Get)
                sql = String.Format("DELETE FROM {0} WHERE LedgerID = '{1}' AND PaymentID = '{2}'",
                            _tableName, ledgerID, paymentID)
            Case Else
                Dim idFieldName As String = DatabaseUtils.GetIdFieldName(_tableName)
                Dim idFieldValue As Object = CallByName(Me, idFieldName, CallType.Get)
                sql = String.Format("Delete From {0} Where {1} = @__id",
                            _tableName, idFieldName)
                idValue = If(idFieldValue, DBNull.Value)
        End Select
        Dim cmd As New SqlCommand(sql)
        ' idValue stays Nothing only in the junction branch, which has no parameter to add.
        If idValue IsNot Nothing Then cmd.Parameters.AddWithValue("@__id", idValue)
        Return cmd
    End Function

    Private Sub SaveNewRecord(ignoreRendavioFields As Boolean)
        Dim cmd As SqlCommand = BuildInsertCommand(ignoreRendavioFields)
        DatabaseUtils.ExecuteNonQuery(cmd)
    End Sub

    ''' <summary>
    ''' Builds the INSERT from the field list after removing Rendavio-named fields (by default),
    ''' columns absent from the table, and an Int32 id, so the statement never supplies a value for
    ''' an integer id.
    ''' </summary>
    Public Function BuildInsertCommand(ignoreRendavioFields As Boolean) As SqlCommand
        Dim allFields As List(Of String) = GetAllFields()

        ' Fields whose names contain "Rendavio" are dropped unless the caller passes False.
        If ignoreRendavioFields Then allFields = allFields.Where(Function(f) Not f.Contains("Rendavio")).ToList
        allFields = DropMissingColumns(allFields)

        Dim idFieldName As String = DatabaseUtils.GetIdFieldName(_tableName)

        If idFieldName IsNot Nothing Then
            Dim idDataType As String
            ' The id property must hold a value here, since GetType is called on it.
            idDataType = CallByName(Me, idFieldName, CallType.Get).GetType.Name
            If idDataType = "Int32" Then allFields = allFields.Where(Function(f) f <> idFieldName).ToList
        End If

        Dim cols As New List(Of String)
        Dim params As New List(Of String)
        Dim s As SqlCommand = New SqlCommand()

        For Each fn As String In allFields
            Dim oldFieldValue As Object = CallByName(Me, fn, CallType.Get)
            Dim newFieldValue As Object = CleanObj(oldFieldValue)

            ' Properties whose cleaned value is DBNull are left out of the column list, so those
            ' columns get the table's default or NULL. For example, a DateTime left at its default
            ' is omitted, while a Guid.Empty is still sent.
            If newFieldValue IsNot DBNull.Value Then
                Dim param As String = String.Format("@{0}", fn)
                params.Add(param)
                cols.Add(String.Format("[{0}]", fn))
                s.Parameters.AddWithValue(param, newFieldValue)
            End If
        Next

        s.CommandText = String.Format("INSERT INTO {0} ({1}) VALUES ({2})",
                                      _tableName, String.Join(", ", cols), String.Join(", ", params))

        Return s
    End Function

    ''' <summary>
    ''' Collects every readable public property except those whose type is in
    ''' System.Collections.Generic, then applies the per-table removals. Reflection order sets the
    ''' INSERT's column order.
    ''' </summary>
    Private Function GetAllFields() As List(Of String)
        Dim fields As New List(Of String)

        Dim props As System.Reflection.PropertyInfo() = Me.GetType.GetProperties()
        For Each prop In props
            If Not prop.CanRead Then Continue For
            If prop.PropertyType.Namespace = "System.Collections.Generic" Then Continue For
            fields.Add(prop.Name)
        Next

        ApplySpecialExceptions(fields)

        Return fields
    End Function

    ''' <summary>
    ''' Removes DocID for PatientDocuments and Details for AuditLog; other tables keep every field.
    ''' </summary>
    Private Sub ApplySpecialExceptions(allFields As List(Of String))
        If _tableName = "PatientDocuments" Then allFields.Remove("DocID")
        If _tableName = "AuditLog" Then allFields.Remove("Details")
    End Sub

    ''' <summary>
    ''' Acts only when DatabaseUtils.TolerateMissingColumns is set. Fields with no matching table
    ''' column are reported and dropped, and order is kept. An empty column set is treated as
    ''' unknown and leaves the list untouched.
    ''' </summary>
    Private Function DropMissingColumns(fields As List(Of String)) As List(Of String)
        If Not DatabaseUtils.TolerateMissingColumns Then Return fields

        Dim tableFields As HashSet(Of String) = DatabaseUtils.GetTableColumns(_tableName)
        If tableFields.Count = 0 Then Return fields

        Dim fieldsToKeep As New List(Of String)
        For Each f As String In fields
            If tableFields.Contains(f) Then
                fieldsToKeep.Add(f)
            Else
                DatabaseUtils.ReportMissingColumn(_tableName, f)
            End If
        Next

        Return fieldsToKeep
    End Function

    ''' <summary>
    ''' Compares against the given original, or the stored snapshot when none is given, issues one
    ''' UPDATE for the differing fields and returns their names. With no differences nothing
    ''' executes. The snapshot is not refreshed here; Save does that.
    ''' </summary>
    Public Function SaveChangedFields(Optional origObject As T = Nothing) As List(Of String)
        Dim obj As T = If(origObject Is Nothing, _origObject, origObject)
        Dim changedFields As List(Of String) = DropMissingColumns(ObjectChanges.GetChangedFields(Me, obj))
        If changedFields.Count = 0 Then Return changedFields
        Dim cmd As SqlCommand = BuildUpdateCommandForFields(changedFields)
        DatabaseUtils.ExecuteNonQuery(cmd)
        Return changedFields
    End Function

    ''' <summary>
    ''' Uses the same field selection as SaveChangedFields but returns the command unexecuted, or
    ''' Nothing when no field differs, so callers must check for Nothing.
    ''' </summary>
    Public Function BuildUpdateCommand(Optional origObject As T = Nothing) As SqlCommand
        Dim obj As T = If(origObject Is Nothing, _origObject, origObject)
        Dim changedFields As List(Of String) = DropMissingColumns(ObjectChanges.GetChangedFields(Me, obj))
        If changedFields.Count = 0 Then Return Nothing
        Return BuildUpdateCommandForFields(changedFields)
    End Function

    Private Function BuildUpdateCommandForFields(changedFields As List(Of String)) As SqlCommand
        Dim s As New SqlCommand
        Dim sq As New StringBuilder()
        sq.AppendFormat("UPDATE {0} SET ", _tableName)
        For Each fn As String In changedFields
            Dim paramName As String = String.Format("@{0}", fn)
            sq.Append(String.Format("[{0}]={1}, ", fn, paramName))

            Dim pi As Reflection.PropertyInfo = Me.GetType.GetProperty(fn)
            Dim v As Object = pi.GetValue(Me)
            v = CleanObj(v)

            'we need to take special measures around the storing of Byte Arrays:
            If pi.PropertyType.Name = "Byte[]" Then
                Dim p As New SqlParameter(paramName, SqlDbType.VarBinary)
                p.Value = v
                s.Parameters.Add(p)
            Else
                s.Parameters.AddWithValue(paramName, v)
            End If
        Next

        'append the ID to the sql command.  Handle composite keys like our junction table(s).
        sq.Remove(sq.Length - 2, 2)

        ' Composite-key tables write their keys directly into the WHERE clause as cleaned Guid or
        ' integer text. All others bind the single id as a string in @__id, with a Guid normalized
        ' through Clean.CleanGuid first.
        Select Case _tableName
            Case "LedgerPaymentJunction"
                sq.Append(String.Format(" Where LedgerID = '{0}' AND PaymentID = '{1}'", GetGuid("LedgerID"), GetGuid("PaymentID")))
            Case "StockTakeItems"
                sq.Append(String.Format(" Where StockTakeID = '{0}' AND ProductID = '{1}'", GetInteger("StockTakeID"), GetGuid("ProductID")))
            Case Else
                Dim idFieldName As String = DatabaseUtils.GetIdFieldName(_tableName)
                Dim o As Object = CallByName(Me, idFieldName, CallType.Get)
                Dim s2 As String
                If o.GetType.Name = "Guid" Then
                    s2 = Clean.CleanGuid(o).ToString
                Else
                    s2 = o.ToString
                End If
                sq.AppendFormat(" Where {0} = @__id", idFieldName)
                s.Parameters.AddWithValue("@__id", s2)
        End Select

        s.CommandText = sq.ToString

        Return s
    End Function

    ''' <summary>
    ''' Reads the named property by late binding and normalizes it with Clean.CleanGuid for the
    ''' composite-key WHERE clause.
    ''' </summary>
    Private Function GetGuid(fieldName As String) As Guid
        Dim o As Object = CallByName(Me, fieldName, CallType.Get)
        Return Clean.CleanGuid(o)
    End Function

    Private Function GetInteger(fieldName As String) As Integer
        Dim o As Object = CallByName(Me, fieldName, CallType.Get)
        Return Clean.CleanNumberInteger(o)
    End Function

    ''' <summary>
    ''' Maps values for SQL Server. Nothing becomes DBNull, a DateTime earlier than
    ''' SqlDateTime.MinValue becomes DBNull because the SQL datetime type cannot hold it, strings
    ''' pass through Clean.CleanForXml, and all else is returned unchanged.
    ''' </summary>
    Private Shared Function CleanObj(o As Object) As Object
        If o Is Nothing Then Return DBNull.Value
        Select Case o.GetType.Name
            Case "DateTime"
                Dim dt As Date = o
                Dim sqlMinDate As SqlDateTime = SqlDateTime.MinValue
                If dt < sqlMinDate.Value Then
                    Return DBNull.Value
                Else
                    Return o
                End If
            Case "String"
                Return Clean.CleanForXml(o)
            Case Else
                Return o
        End Select
    End Function

    ''' <summary>
    ''' Creates a new T and sets each readable property of this instance's runtime type on it by
    ''' name. T must expose a settable property of each such name, or CallByName throws.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim a = New T()

        Dim props As System.Reflection.PropertyInfo() = Me.GetType.GetProperties()
        For Each prop In props
            If Not prop.CanRead Then Continue For
            CallByName(a, prop.Name, CallType.Set, prop.GetValue(Me, Nothing))
        Next

        Return a
    End Function

    ''' <summary>
    ''' A record with no snapshot is new and always counts as changed; otherwise it has changes when
    ''' any field differs from the snapshot.
    ''' </summary>
    Public Function HasChanges() As Boolean
        Dim isNewRecord = _origObject Is Nothing
        If isNewRecord Then Return True

        Dim changedFields As List(Of String) = GetChangedFields()
        Return changedFields.Count > 0
    End Function

    ''' <summary>
    ''' Returns an empty list for a new record instead of comparing against Nothing.
    ''' </summary>
    Public Function GetChangedFields() As List(Of String)
        If _origObject Is Nothing Then Return New List(Of String)
        Return ObjectChanges.GetChangedFields(Me, _origObject)
    End Function

    Public Function Original() As T
        Return _origObject
    End Function

    ''' <summary>
    ''' Replaces the snapshot; passing Nothing makes the next Save insert.
    ''' </summary>
    Public Sub SetOriginal(obj As T)
        _origObject = obj
    End Sub

    ''' <summary>
    ''' Returns the value of the id property that DatabaseUtils names for this table.
    ''' </summary>
    Public Function GetId() As Object
        Dim idFieldName As String = DatabaseUtils.GetIdFieldName(_tableName)
        Return CallByName(Me, idFieldName, CallType.Get)
    End Function

    Public Enum AuditTypes
        Create
        Delete
    End Enum

    ''' <summary>
    ''' Builds one detail per field that differs between the snapshot and newObject. This instance's
    ''' value is recorded as old and newObject's as new, and the id field is flagged to both
    ''' setters.
    ''' </summary>
    Public Function GetAuditLogDetails(newObject As T, auditLogId As Guid) As List(Of AuditLogDetail)
        Dim changedFields As List(Of String) = ObjectChanges.GetChangedFields(_origObject, newObject)
        Dim allAls As New List(Of AuditLogDetail)

        For Each fieldName As String In changedFields
            Dim isIdField = DatabaseUtils.GetIdFieldName(_tableName) = fieldName
            Dim al As New AuditLogDetail
            With al
                .AuditLogID = auditLogId
                .ColumnName = fieldName
                .SetOldValue(CallByName(Me, fieldName, CallType.Get), isIdField)
                .SetNewValue(CallByName(newObject, fieldName, CallType.Get), isIdField)
            End With
            allAls.Add(al)
        Next

        Return allAls
    End Function

    ''' <summary>
    ''' Records every field that has a value: Create fills only new values and Delete only old
    ''' values. Nothing values are skipped, while a DateTime equal to the default Date is still
    ''' recorded, but with Nothing as its value.
    ''' </summary>
    Public Function GetAuditLogDetails(auditLogId As Guid, auditType As AuditTypes) As List(Of AuditLogDetail)
        Dim allFields As List(Of String) = GetAllFields()
        Dim allAls As New List(Of AuditLogDetail)

        For Each fieldName As String In allFields

            Dim oldFieldValue As Object = CallByName(Me, fieldName, CallType.Get)
            If oldFieldValue Is Nothing Then
                Continue For
            ElseIf oldFieldValue.GetType.Name = "DateTime" AndAlso CDate(oldFieldValue) = #12:00:00 AM# Then
                oldFieldValue = Nothing
            End If

            Dim isIdField = DatabaseUtils.GetIdFieldName(_tableName) = fieldName
            Dim al As New AuditLogDetail
            With al
                .AuditLogID = auditLogId
                .ColumnName = fieldName
                Select Case auditType
                    Case AuditTypes.Create : .SetNewValue(oldFieldValue, isIdField)
                    Case AuditTypes.Delete : .SetOldValue(oldFieldValue, isIdField)
                End Select
            End With
            allAls.Add(al)
        Next

        Return allAls
    End Function

    ''' <summary>
    ''' Shared lookups read the table name from TableNameAttribute on T, not from an instance's
    ''' _tableName, and throw InvalidOperationException when the attribute is absent.
    ''' </summary>
    Private Shared Function GetTableName() As String
        Dim tn As TableNameAttribute = GetType(T).GetCustomAttribute(Of TableNameAttribute)()
        If tn Is Nothing Then Throw New InvalidOperationException(String.Format("Type {0} must have a TableNameAttribute.", GetType(T).Name))
        Return tn.Name
    End Function


    ''' <summary>
    ''' Delegates to Lists(Of T) with the attribute's table name, passing where and orderBy through
    ''' as given.
    ''' </summary>
    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As T
        Dim tableName As String = GetTableName()
        Return Lists(Of T).GetOne(tableName, where, orderBy)
    End Function

    ''' <summary>
    ''' Formats the filter as the id column equal to the Guid's quoted text and passes no ordering.
    ''' </summary>
    Public Shared Function GetOneById(id As Guid) As T
        Dim tableName As String = GetTableName()
        Dim idFieldName As String = DatabaseUtils.GetIdFieldName(tableName)
        Return Lists(Of T).GetOne(tableName, String.Format("{0} = '{1}'", idFieldName, id), Nothing)
    End Function

    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of T)
        Dim tableName As String = GetTableName()
        Return Lists(Of T).GetList(tableName, where, orderBy)
    End Function

    ''' <summary>
    ''' The async methods mirror the synchronous ones, awaiting Lists(Of T) for the result.
    ''' </summary>
    Public Shared Async Function GetOneAsync(Optional where As String = Nothing, Optional orderBy As String = Nothing) As Task(Of T)
        Dim tableName As String = GetTableName()
        Return Await Lists(Of T).GetOneAsync(tableName, where, orderBy)
    End Function

    Public Shared Async Function GetOneByIdAsync(id As Guid) As Task(Of T)
        Dim tableName As String = GetTableName()
        Dim idFieldName As String = DatabaseUtils.GetIdFieldName(tableName)
        Return Await Lists(Of T).GetOneAsync(tableName, String.Format("{0} = '{1}'", idFieldName, id), Nothing)
    End Function

    Public Shared Async Function GetListAsync(Optional where As String = Nothing, Optional orderBy As String = Nothing) As Task(Of List(Of T))
        Dim tableName As String = GetTableName()
        Return Await Lists(Of T).GetListAsync(tableName, where, orderBy)
    End Function

End Class
End Namespace
