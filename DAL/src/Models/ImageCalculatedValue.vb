Namespace Models
<TableName("ImageCalculatedValues")>
Public Class ImageCalculatedValue
    Inherits ObjectCrud(Of ImageCalculatedValue)

    ''' <summary>
    ''' Both constructors and SaveDataTableChanges pass this constant to the base, so it should
    ''' match the TableName attribute above.
    ''' </summary>
    Private Const TableName As String = "ImageCalculatedValues"
    Public Property Available As Boolean
    Public Property ImageCalculatedValueID As Guid
    Public Property ImageID As Guid
    Public Property ImageTypeCalculatedValueID As Guid
    Public Property Name As String
    Public Property Value As Double

    ''' <summary>
    ''' drOrId goes to the base unchanged, which decides whether it is a row or a key.
    ''' </summary>
    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub
    ''' <summary>
    ''' Unlike ExpertHyperlink, no key is generated here, so ImageCalculatedValueID remains
    ''' Guid.Empty unless set before saving.
    ''' </summary>
    Public Sub New()
        MyBase.New(TableName)
    End Sub

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ' Sends dt's changes through ChangeSet, typed as this model and aimed at
        ' ImageCalculatedValues.
        ChangeSet.SaveDataTableChanges(Of ImageCalculatedValue)(dt, TableName)
    End Sub
End Class
End Namespace
