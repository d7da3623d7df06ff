' Maps rows of the ExpertHyperlinks table to objects through the ObjectCrud base, which both
' constructors give the table name, and saves a batch of edited rows through ChangeSet.
Namespace Models
<TableName("ExpertHyperlinks")>
Public Class ExpertHyperlink
    Inherits ObjectCrud(Of ExpertHyperlink)

    Private Const TableName As String = "ExpertHyperlinks"
    Public Property ExpertHyperlinkID As Guid
    Public Property Link As String
    Public Property Name As String

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub
    Public Sub New()
        MyBase.New(TableName)
        ' An object built without a row or id always starts with a freshly generated key.
        ExpertHyperlinkID = Guid.NewGuid
    End Sub
    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of ExpertHyperlink)(dt, TableName)
    End Sub
End Class

End Namespace
