''' <summary>
''' Updates one column of a table to a fixed value in repeated batches and reports progress through
''' an event. Execute counts the matching rows first, then repeats the same chunked UPDATE until a
''' batch changes no rows or Cancel has set the shared flag. Percentages are measured against that
''' first count.
''' </summary>
Public Class LongSqlQuery
    Public Property TableName As String
    Public Property IdName As String
    Public Property Key As String
    Public Property Value As String
    Public Property OldValue As String
    Public Property ChunkSize As Integer

    Public Event ProgressUpdate(progress As ComponentModel.ProgressChangedEventArgs)

    Private _cancel As Boolean
    Private _progress As Integer

    Public Function Execute() As Integer
        ' A ChunkSize of zero falls back to batches of 100 rows.
        ChunkSize = If(ChunkSize = 0, 100, ChunkSize)

        ' With no OldValue, every row whose Key differs from Value is targeted; otherwise only
        ' rows holding OldValue that differ from Value. Updated rows leave this filter, so each batch picks fresh rows.
        Dim whereClause As String = If(OldValue Is Nothing, String.Format("{0} <> '{1}'", Key, SqlEscape(Value)), String.Format("{0} = '{1}' AND {0} <> '{2}'", Key, SqlEscape(OldValue), SqlEscape(Value)))

        Dim allCount As Integer = DatabaseUtils.ExecuteScalarAsInteger(String.Format("SELECT COUNT(*) FROM {0} WHERE {1}", TableName, whereClause))

        ' Nothing matches, so no UPDATE runs and 100 percent is reported at once.
        If allCount = 0 Then
            RaiseEvent ProgressUpdate(New ComponentModel.ProgressChangedEventArgs(100, "Up to date"))
            Return 0
        End If

        Dim sql As String = String.Format("UPDATE {0} SET {1} = '{2}' WHERE {3} IN (SELECT TOP({4}) {3} FROM {0} WHERE {5})",
                                          TableName, Key, SqlEscape(Value), IdName, ChunkSize, whereClause)

        Dim updateCount As Integer = 0
        ' Starts at 1 so the loop runs at least once; it ends only after a batch updates zero
        ' rows, and that batch still raises a progress event.
        Dim rowCount As Integer = 1

        While rowCount > 0 AndAlso Not _cancel
            rowCount = DatabaseUtils.ExecuteNonQuery(sql, 30, False)
            ' The running total drives the percentage: 250 updated of 1000 counted gives
            ' Floor(25000 / 1000) = 25.
            updateCount += rowCount

            ' update progress
            _progress = Convert.ToInt32(Math.Floor(updateCount * 100 / allCount))
            Dim detail As String = String.Format("{0} of {1}", updateCount, allCount)
            Dim progress As New ComponentModel.ProgressChangedEventArgs(_progress, detail)
            RaiseEvent ProgressUpdate(progress)
        End While

        If _cancel Then
            RaiseEvent ProgressUpdate(New ComponentModel.ProgressChangedEventArgs(_progress, "Cancelled"))
        End If

        Return updateCount

    End Function

    ''' <summary>
    ''' Only sets the flag that is checked before each batch, so a batch already running finishes
    ''' before Execute stops.
    ''' </summary>
    Public Sub Cancel()
        _cancel = True
        RaiseEvent ProgressUpdate(New ComponentModel.ProgressChangedEventArgs(_progress, "Cancelling..."))
    End Sub

    Private Shared Function SqlEscape(text As String) As String
        If text Is Nothing Then
            Return Nothing
        End If
        Return text.Replace("'", "''")
    End Function

End Class
