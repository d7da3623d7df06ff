Namespace Models
''' <summary>
''' A user of the program; doctors are users too.
''' </summary>
<TableName("Users")>
Public Class User
    Inherits ObjectCrud(Of User)

    Private Const TableName As String = "Users"
    Private Shared ReadOnly _cache As New Cache(Of User)

    Public Property UserID As Guid
    Public Property Username As String
    Public Property Title As String
    Public Property GivenName As String
    Public Property FamilyName As String
    Public Property ProviderNumber As String

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        UserID = Guid.NewGuid
    End Sub

    ''' <summary>
    ''' "Dr John Smith"; blank parts are left out.
    ''' </summary>
    Public Function GetName() As String
        Return StringProcessing.MyAppend(StringProcessing.MyAppend(Title, GivenName), FamilyName)
    End Function

    ''' <summary>
    ''' "Dr Smith"; blank parts are left out.
    ''' </summary>
    Public Function GetShortName() As String
        Return StringProcessing.MyAppend(Title, FamilyName)
    End Function

    Public Shared Function GetCachedUser(id As Guid, Optional maxAgeSec As Integer = 10) As User
        Return _cache.GetObject(id, maxAgeSec, True).Value
    End Function
End Class
End Namespace
