Namespace Models
''' <summary>
''' One changed column of an audit log entry, with its old and new values as text.
''' </summary>
Public Class AuditLogDetail
    Public Property AuditLogID As Guid
    Public Property ColumnName As String
    Public Property OldValue As String
    Public Property NewValue As String
    Public Property IsIdField As Boolean

    Public Sub SetOldValue(value As Object, isIdField As Boolean)
        OldValue = ValueText(value)
        Me.IsIdField = isIdField
    End Sub

    Public Sub SetNewValue(value As Object, isIdField As Boolean)
        NewValue = ValueText(value)
        Me.IsIdField = isIdField
    End Sub

    Private Shared Function ValueText(value As Object) As String
        Return If(value Is Nothing OrElse TypeOf value Is DBNull, Nothing, value.ToString())
    End Function
End Class
End Namespace
