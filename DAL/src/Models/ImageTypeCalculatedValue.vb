' Maps a row of the ImageTypeCalculatedValues table to typed properties. Each row carries an
' ImageTypeID, a name, units, an optimal value and plus and minus deviations. The constructors
' give the base class a row or an id, or nothing.
Namespace Models
<TableName("ImageTypeCalculatedValues")>
Public Class ImageTypeCalculatedValue : Inherits ObjectCrud(Of ImageTypeCalculatedValue)

    Private Const TableName As String = "ImageTypeCalculatedValues"

    Public Property ImageTypeCalculatedValueID As Guid
    Public Property ImageTypeID As Guid
    Public Property Name As String
    Public Property Optimal As Double
    Public Property Ordinal As Integer
    Public Property SDMinus As Double
    Public Property SDPlus As Double
    Public Property Units As String

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub
    Public Sub New()
        MyBase.New(TableName)
    End Sub

End Class
End Namespace
