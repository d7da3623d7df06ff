' Builds SELECT statements for a table from optional raw WHERE and ORDER BY fragments, and turns
' each returned DataRow into a T through T's constructor that takes a row. Each synchronous method
' and its async partner differ only in how the data is fetched.
Imports DAL.DatabaseUtils


Namespace Models
Public Class Lists(Of T As New)


    Public Shared Function GetList(tableName As String, Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of T)
        ' where and orderBy are inserted as SQL text and skipped when null or whitespace; for
        ' example, where "A = 1" gives "Select * from X WHERE A = 1".
        Dim sql = AddWhereAndOrderBy($"Select * from {tableName}", where, orderBy)
        Dim dt = GetDataTable(sql, False, False, Nothing)
        Return (From c As DataRow In dt.Rows Select GetNew(c)).ToList
    End Function

    Public Shared Function GetOne(tableName As String, Optional where As String = Nothing, Optional orderBy As String = Nothing) As T
        Dim sql = AddWhereAndOrderBy($"Select TOP(1) * from {tableName}", where, orderBy)
        ' TOP(1) limits the result to a single row; with no orderBy, the database decides which
        ' row comes back.
        Dim dr = GetDataRow(sql)
        If dr IsNot Nothing Then
            Return GetNew(dr)
        Else
            Return Nothing
        End If

    End Function

    Private Shared Function AddWhereAndOrderBy(sql As String, where As String, orderBy As String) As String
        If Not String.IsNullOrWhiteSpace(where) Then
            sql = $"{sql} WHERE {where}"
        End If
        If Not String.IsNullOrWhiteSpace(orderBy) Then
            sql = $"{sql} ORDER BY {orderBy}"
        End If
        Return sql
    End Function

    Private Shared Function GetNew(dr As DataRow) As T
        If dr Is Nothing Then Return Nothing
        ' T must have a public constructor taking one DataRow; the New constraint does not ensure
        ' this, and a missing one fails at runtime.
        Return CType(Activator.CreateInstance(GetType(T), New Object() {dr}), T)
    End Function

    Public Shared Async Function GetListAsync(tableName As String, Optional where As String = Nothing, Optional orderBy As String = Nothing) As Task(Of List(Of T))
        Dim sql = AddWhereAndOrderBy($"Select * from {tableName}", where, orderBy)
        Dim dt = Await GetDataTableAsync(sql, False, False, Nothing)
        Return (From c As DataRow In dt.Rows Select GetNew(c)).ToList
    End Function

    Public Shared Async Function GetOneAsync(tableName As String, Optional where As String = Nothing, Optional orderBy As String = Nothing) As Task(Of T)
        Dim sql = AddWhereAndOrderBy($"Select TOP(1) * from {tableName}", where, orderBy)
        Dim dr = Await GetDataRowAsync(sql)
        If dr IsNot Nothing Then
            Return GetNew(dr)
        Else
            Return Nothing
        End If
    End Function

End Class
End Namespace
