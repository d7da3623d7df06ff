' Maps Days table records to typed properties through ObjectCrud, passing drOrId with the table
' name, or only the table name.
Namespace Models

<TableName("Days")>
Public Class Day
    Inherits ObjectCrud(Of Day)

    Private Const TableName As String = "Days"

    Public Property DayName As String
    Public Property DayID As Guid
    Public Property DayOrder As Byte

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
    End Sub

End Class


End Namespace
