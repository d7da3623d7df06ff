' Represents a StockTakeItems row that records a counted quantity of one product within an
' integer-keyed stocktake, loaded or created through ObjectCrud.
Namespace Models
<TableName("StockTakeItems")>
Public Class StockTakeItem
    Inherits ObjectCrud(Of StockTakeItem)

    Private Const TableName As String = "StockTakeItems"

    Public Property Count As Integer
    Public Property ProductID As Guid
    Public Property StocktakeID As Integer

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
    End Sub

End Class
End Namespace
