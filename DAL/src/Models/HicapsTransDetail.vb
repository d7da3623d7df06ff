' Maps rows of the HicapsTransDetail table, one line item linked to a transaction by TransID, to
' objects loaded or created through the ObjectCrud base.
Namespace Models
<TableName("HicapsTransDetail")>
Public Class HicapsTransDetail
    Inherits ObjectCrud(Of HicapsTransDetail)

    Private Const TableName As String = "HicapsTransDetail"

    Public Property BenefitAmount As Decimal
    Public Property BodyPart As String
    Public Property [Date] As Date
    Public Property DetailID As Guid
    Public Property ItemClaimAmount As Decimal
    Public Property ItemNumber As String
    Public Property ItemResponseCode As String
    Public Property LedgerID As Guid
    Public Property PatientCardID As String
    Public Property PatientID As Guid
    Public Property ProductID As Guid
    Public Property TransID As Guid

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub
    Public Sub New()
        ' Unlike the parameterless constructors that set a key, this one leaves DetailID and Date
        ' at their default values.
        MyBase.New(TableName)
    End Sub

End Class
End Namespace
