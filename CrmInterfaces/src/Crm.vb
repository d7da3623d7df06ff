Imports DAL.Models

''' <summary>
''' One CRM account the practice syncs its patients with: which connector (CrmType), its key, the list new contacts
''' join, how far back local activity is looked for, and the time of the last CRM change applied.
''' </summary>
<TableName("Crms")>
Public Class Crm
    Inherits ObjectCrud(Of Crm)

    Private Const TableName As String = "Crms"

    Public Property CrmID As Guid

    Public Property CrmType As String

    Public Property Credentials As String

    Public Property DefaultListId As String

    Public Property LastSyncDate As Date

    Public Property MaxDaysLookBack As Integer

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        CrmID = Guid.NewGuid
    End Sub
End Class
