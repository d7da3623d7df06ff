Imports System.Data.SqlClient
Imports System.IO

Namespace Models
''' <summary>
''' A patient's image (table Images). The picture itself is kept in the file cache under
''' KeyRoots.Images as {ImageID}{Ext}.
''' </summary>
<TableName("Images")>
Public Class PatientImage
    Inherits ObjectCrud(Of PatientImage)

    Private Const TableName As String = "Images"

    Public Property ImageID As Guid
    Public Property PatientID As Guid
    Public Property ImageTypeID As Guid
    Public Property [Date] As Date
    Public Property Reviewed As Boolean
    Public Property DICOMOriginal As Boolean
    Public Property Ext As String
    Public Property ModifiedUtcImage As Date
    Public Property X0 As Single
    Public Property Y0 As Single
    Public Property Zoom As Single
    Public Property Rotation As Single
    Public Property Contrast As Integer
    Public Property Brightness As Integer
    Public Property LiftUsed As String
    Public Property LiftSide As String

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ImageID = Guid.NewGuid
        [Date] = Now
    End Sub

    ''' <summary>
    ''' The local path of the picture, or Nothing when the cache cannot supply it.
    ''' </summary>
    Public Function GetFileName() As String
        Return FileUtils.GetCacheFilename(ModifiedUtcImage, FileUtils.KeyRoots.Images, ImageID, Ext)
    End Function

    ''' <summary>
    ''' Puts the file into the cache as this image's picture, taking its extension, and returns the
    ''' cache filename.
    ''' </summary>
    Public Function MoveFileIn(src As String, deleteOriginal As Boolean) As String
        Ext = Path.GetExtension(src).ToLower
        Return FileUtils.AddFileToCache(src, deleteOriginal, FileUtils.KeyRoots.Images, ImageID, Ext)
    End Function

    ''' <summary>
    ''' The patient's newest image of the type "Patient Photo", or Nothing.
    ''' </summary>
    Public Shared Function GetPatientPhoto(patientId As Guid) As PatientImage
        Dim cmd As New SqlCommand("SELECT TOP(1) * FROM Images WHERE PatientID = @PatientID AND ImageTypeID = (SELECT ImageTypeID FROM ImageTypes WHERE Name = 'Patient Photo') ORDER BY [Date] DESC")
        cmd.Parameters.AddWithValue("@PatientID", patientId)
        Dim dr = DatabaseUtils.GetDataRow(cmd)
        Return If(dr Is Nothing, Nothing, New PatientImage(dr))
    End Function
End Class
End Namespace
