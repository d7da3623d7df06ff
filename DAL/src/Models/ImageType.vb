' Maps a row of the ImageTypes table to properties. One constructor passes a row or an id to the
' base class, and the other creates an empty record.
Namespace Models
<TableName("ImageTypes")>
Public Class ImageType : Inherits ObjectCrud(Of ImageType)

    Private Const TableName As String = "ImageTypes"

    Public Property ImageTypeID As Guid
    Public Property Inactive As Boolean
    Public Property Name As String
    Public Property System As Boolean

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub
    Public Sub New()
        MyBase.New(TableName)
    End Sub

End Class
End Namespace
