' Maps a row of the PatientDocuments table and links it to a document file kept in the cache under
' the Documents root. The cache name joins the document's GUID with its lower-cased extension.
' Because of this, the Type set by SetExtension or MoveFileIn decides which file later lookups,
' temp copies and deletes reach. Paths used for reading take the newest ModifiedUtc, which is
' fetched from the database when the record has an ID.
Imports System.IO
Imports DAL.Models

<TableName("PatientDocuments")>
Public Class PatientDocument
    Inherits ObjectCrud(Of PatientDocument)


    Private Const TableName As String = "PatientDocuments"

#Region " Public Properties "
    Public Property [Date] As Date
    Public Property Deliver As Boolean
    Public Property Delivered As Boolean
    Public Property DocID As Long
    Public Property IncludeInReport As Boolean
    Public Property ModifiedUtc As Date
    Public Property Name As String
    Public Property OldSystemId As String
    Public Property PatientDocumentID As Guid
    Public Property PatientID As Guid
    Public Property Reviewed As Boolean
    Public Property [Type] As String

    Dim _patient As Patient
#End Region

    ''' <summary>
    ''' Construct from database
    ''' </summary>
    Public Sub New(dr As Object)
        MyBase.New(dr, TableName)
    End Sub

    ' constructor
    Public Sub New()
        MyBase.New(TableName)
        ' A fresh GUID is assigned here, so a new document already has a cache name before it is
        ' saved.
        PatientDocumentID = Guid.NewGuid
        [Date] = Now
    End Sub

    ' Get the full filename
    Public Function GetFileName() As String
        Return FileUtils.GetCacheFilename(GetCurrentModifiedUtc, FileUtils.KeyRoots.Documents, GetDocName())
    End Function

    ' Get a temp filename
    Public Function GetTempFilename() As String
        Return FileUtils.GetTempFileFromCache(GetCurrentModifiedUtc(), FileUtils.KeyRoots.Documents, PatientDocumentID, [Type])
    End Function

    ''' <summary>
    ''' Returns the later of the in-memory and stored ModifiedUtc and keeps that value. An empty ID
    ''' skips the query, and a failed query leaves the in-memory value unchanged.
    ''' </summary>
    Private Function GetCurrentModifiedUtc() As Date

        If PatientDocumentID = Guid.Empty Then
            Return ModifiedUtc
        End If

        ' always use the latest date
        Try
            Dim dateInDb As Date = DatabaseUtils.ExecuteScalarAsDate(String.Format("SELECT ModifiedUtc FROM PatientDocuments WHERE PatientDocumentID = '{0}'", PatientDocumentID))
            If dateInDb > ModifiedUtc Then
                ModifiedUtc = dateInDb
            End If
        Catch ex As Exception
            ' swallow. not a big deal
        End Try

        Return ModifiedUtc
    End Function

    ' Get just the doc name portion of the filename
    Private Function GetDocName() As String
        ' Type holds the leading dot from Path.GetExtension, so the name is the GUID text followed
        ' by something like ".pdf".
        Return String.Format("{0}{1}", PatientDocumentID, [Type].ToLower())
    End Function

    ' Get the file extension of this file
    Public Function GetExtension() As String
        Return [Type].Trim.ToLower
    End Function

    ' Set the document type based on the source extension
    Public Sub SetExtension(filename As String)
        [Type] = Path.GetExtension(filename).ToLower
    End Sub

    ' Move a file into the cache
    Public Sub MoveFileIn(originalFilename As String, Optional deleteOriginal As Boolean = True, Optional useSourceFileDate As Boolean = False)
        ' Must run before GetDocName, which reads Type to build the cache name.
        SetExtension(originalFilename)
        If useSourceFileDate Then
            ' Changes only the document Date; the cache key and ModifiedUtc stay as they were.
            [Date] = File.GetLastWriteTime(originalFilename)
        End If
        FileUtils.AddFileToCache(originalFilename, deleteOriginal, FileUtils.KeyRoots.Documents, GetDocName())
    End Sub


    ' Update the DocID from the database
    Public Sub UpdateDocIdFromDb()
        DocID = DatabaseUtils.ExecuteScalarAsInteger(String.Format("SELECT DocID FROM PatientDocuments WHERE PatientDocumentID = '{0}'", PatientDocumentID))
    End Sub

    ' get the patient
    Public Function GetPatient() As Patient
        ' The patient is loaded once and then cached, so a later change to PatientID does not
        ' reload it.
        If _patient Is Nothing Then
            _patient = ObjectCrud(Of Patient).GetOneById(PatientID)
        End If
        Return _patient
    End Function

    ' delete this file
    Public Sub DeleteDocument()
        ' Removes the cached file first, then the database record.
        FileUtils.DeleteCacheFile(FileUtils.KeyRoots.Documents, GetDocName())
        Delete()
    End Sub

    ' does this file exist
    Public Function FileExists() As Boolean
        Return File.Exists(GetFileName)
    End Function

#Region " Saving Changes "
    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of PatientDocument)(dt, TableName)
    End Sub
#End Region
End Class
