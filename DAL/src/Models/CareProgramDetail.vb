' Maps the CareProgramDetails table to a model class with one property per column, built on
' ObjectCrud. Instances come either from the base constructors, which take a row or an id, or from
' a shared cache keyed by id. The relation helpers follow this record's Guid foreign keys into the
' caches of the related types, and batch saves from a DataTable go through ChangeSet.
Namespace Models
<TableName("CareProgramDetails")>
Public Class CareProgramDetail
    Inherits ObjectCrud(Of CareProgramDetail)

    Private Const TableName As String = "CareProgramDetails"
    ''' <summary>
    ''' One cache is shared by every instance and is read only through GetCachedCareProgramDetail.
    ''' </summary>
    Private Shared ReadOnly _cache As New Cache(Of CareProgramDetail)

    Public Property AdjustmentNumber As Integer
    Public Property AppointmentTypeID As Guid
    Public Property CareProgramDetailID As Guid
    Public Property CareProgramID As Guid
    Public Property [Date] As Date
    Public Property DocumentTemplateID As Guid
    Public Property Email As Boolean
    Public Property EmailSmsTemplateID As Guid
    Public Property Frequency As String
    Public Property MicroTicID As Guid
    Public Property WeekNumber As Integer

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ' A new instance gets its Guid key here, so it can be inserted without the database
        ' producing an id.
        Me.CareProgramDetailID = Guid.NewGuid()
    End Sub

    Public Shared Function GetCachedCareProgramDetail(id As Guid, Optional maxAgeSec As Integer = 10) As CareProgramDetail
        Try
            ' Any exception from the cache lookup is swallowed and becomes Nothing, so callers
            ' must test for Nothing rather than catch.
            Return _cache.GetObject(id, maxAgeSec, True).Value
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of CareProgramDetail)(dt, TableName)
    End Sub

    ' Related Items 
    Public Function CareProgram() As CareProgram
        ' Each related lookup passes 10 as the max-age argument, the same value as the default of
        ' GetCachedCareProgramDetail.
        Return CareProgram.GetCachedCareProgram(CareProgramID, 10)
    End Function

    Public Function DocumentTemplate() As DocumentTemplate
        Return DocumentTemplate.GetCachedDocumentTemplate(DocumentTemplateID, 10)
    End Function

    Public Function Microtic() As Microtic
        Return Microtic.GetCachedMicrotic(MicroTicID, 10)
    End Function

    Public Function EmailSmsTemplate() As EmailSmsTemplate
        Return EmailSmsTemplate.GetCachedEmailSmsTemplate(EmailSmsTemplateID, 10)
    End Function

End Class
End Namespace
