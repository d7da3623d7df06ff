' Loads one table's rows into a typed list one page at a time. Load builds a SELECT with an
' optional filter and ordering, turns each row into a T, and then counts the matching rows. The
' constructor loads the first page at once. The navigation methods move Skip and call Load again,
' so each call replaces Collection and refreshes TotalCount.
Imports System.Collections.Generic
Imports System.Text

Public Class PagedCollection(Of T)
    Public Property Collection As List(Of T)
    Public Property Skip As Integer
    Public Property Take As Integer
    Public Property TotalCount As Integer
    Public Property [Where] As String
    Public Property OrderBy As String

    Private _tableName As String

    Public Sub New(tableName As String, ByVal [where] As String, Optional ByVal orderBy As String = Nothing, Optional ByVal take As Integer = 200, Optional ByVal skip As Integer = 0)
        _tableName = tableName
        Me.Where = [where]
        Me.OrderBy = orderBy
        ' The OFFSET/FETCH clause is only valid after ORDER BY, so Take becomes 0 when there is no
        ' order. Load then fetches every matching row and never runs the count, which leaves
        ' TotalCount at 0.
        Me.Take = If(String.IsNullOrWhiteSpace(orderBy), 0, take)
        Me.Skip = skip
        Load()
    End Sub

    Public Overrides Function ToString() As String
        ' For example, with Skip 200, Take 200 and TotalCount 350 this gives "201-350 of 350". The
        ' Min stops the last page from reporting past the total.
        Return $"{Skip + 1}-{Math.Min(Skip + Take, TotalCount)} of {TotalCount}"
    End Function

    Public Function AtStart() As Boolean
        Return Skip = 0
    End Function

    Public Function AtEnd() As Boolean
        ' When Take is 0 this is always true, because Skip + 0 >= 0.
        Return Skip + Take >= TotalCount
    End Function

    Public Sub LoadNextPage()
        If AtEnd() Then Return
        Skip += Take
        Load()
    End Sub
    Public Sub LoadPreviousPage()
        If AtStart() Then Return
        ' For example, with Skip 150 and Take 200, Max clamps -50 to 0, so the page returns to the
        ' start.
        Skip = Math.Max(0, Skip - Take)
        Load()
    End Sub

    Public Sub Load()
        Dim sb As New StringBuilder
        sb.AppendFormat("SELECT * FROM {0}", _tableName)
        If Not String.IsNullOrWhiteSpace(Me.Where) Then
            sb.AppendFormat(" WHERE {0}", Me.Where)
        End If
        If Not String.IsNullOrWhiteSpace(Me.OrderBy) Then
            sb.AppendFormat(" ORDER BY {0}", Me.OrderBy)
            If Take > 0 Then
                sb.AppendFormat(" OFFSET {0} ROWS FETCH NEXT {1} ROWS ONLY", Skip, Take)
            End If
        End If
        Dim dt As DataTable = DatabaseUtils.GetDataTable(sb.ToString, False, False, Nothing)
        ' T needs a constructor that takes one argument a DataRow can bind to. Each row produces
        ' one instance in row order.
        Collection = (From dr As DataRow In dt.Rows Select CType(Activator.CreateInstance(GetType(T), dr), T)).ToList

        ' The count uses the same Where but no ordering, so TotalCount counts every matching row,
        ' not just this page.
        If Take > 0 Then
            Dim sql As String = $"SELECT COUNT(*) FROM {_tableName}"
            If Not String.IsNullOrWhiteSpace(Me.Where) Then sql &= $" WHERE {Me.Where}"
            TotalCount = DatabaseUtils.ExecuteScalarAsInteger(sql)
        End If
    End Sub
End Class
