Namespace Models
<TableName("CarePrograms")>
Public Class CareProgram
    Inherits ObjectCrud(Of CareProgram)

    Private Const TableName As String = "CarePrograms"
    ''' <summary>
    ''' Shared by every CareProgram and read only through GetCachedCareProgram.
    ''' </summary>
    Private Shared ReadOnly _cache As New Cache(Of CareProgram)

    Public Property CareProgramID As Guid
    Public Property Name As String

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ' A new record gets its own id here; the drOrId constructor does not set one.
        CareProgramID = Guid.NewGuid
    End Sub

    ''' <summary>
    ''' Nothing when there is no such care program.
    ''' </summary>
    Public Shared Function GetCachedCareProgram(id As Guid, Optional maxAgeSec As Integer = 10) As CareProgram
        ' Same call pattern as GetCachedParent and GetCachedBankAccount: maxAgeSec and True go to
        ' the cache.
        Return _cache.GetObject(id, maxAgeSec, True).Value
    End Function
End Class
End Namespace
