' Maps named, ordered registration points of an image, with Double coordinates, to objects loaded
' or created through the ObjectCrud base. The points can be converted to integer Points and saved
' in batches through ChangeSet.
Imports System.Drawing

Namespace Models
<TableName("ImageRegistrationPoints")>
Public Class ImageRegistrationPoint
    Inherits ObjectCrud(Of ImageRegistrationPoint)

    Private Const TableName As String = "ImageRegistrationPoints"
    Public Property ImageID As Guid
    Public Property ImageRegistrationPointID As Guid
    Public Property ImageTypeID As Guid
    Public Property Name As String
    Public Property Ordinal As Byte
    Public Property Registered As Boolean
    Public Property x As Double
    Public Property y As Double

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub
    Public Sub New()
        MyBase.New(TableName)
    End Sub

    Public Function GetPoint() As Point
        ' CInt rounds to the nearest integer, with ties going to the even one, so x = 2.5 becomes
        ' 2 and x = 3.5 becomes 4. A value outside the Integer range throws OverflowException.
        Return New Drawing.Point(CInt(x), CInt(y))
    End Function

    ''' <summary>
    ''' Passes an edited DataTable to ChangeSet, typed to this class and its table name.
    ''' </summary>
    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of ImageRegistrationPoint)(dt, TableName)
    End Sub
End Class
End Namespace
