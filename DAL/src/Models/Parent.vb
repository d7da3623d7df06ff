Namespace Models
''' <summary>
''' The family or payer a patient belongs to.
''' </summary>
<TableName("Parents")>
Public Class Parent
    Inherits ObjectCrud(Of Parent)

    Private Const TableName As String = "Parents"
    ''' <summary>
    ''' Shared by every Parent; Patient.Parent reads through it via GetCachedParent.
    ''' </summary>
    Private Shared ReadOnly _cache As New Cache(Of Parent)

    Public Property ParentID As Guid
    Public Property Country As String
    Public Property HomeEmail As String
    Public Property StatementEmail As String
    Public Property StatementsByEmail As Boolean

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ' Only records built here get a fresh id; loaded ones keep theirs.
        ParentID = Guid.NewGuid
    End Sub

    ''' <summary>
    ''' Patient.Parent calls this, so it may return an older copy, while Patient.GetParent reads the
    ''' database on every call.
    ''' </summary>
    Public Shared Function GetCachedParent(id As Guid, Optional maxAgeSec As Integer = 10) As Parent
        Return _cache.GetObject(id, maxAgeSec, True).Value
    End Function
End Class
End Namespace
