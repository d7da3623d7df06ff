' Represents a row of the DocumentTemplates table whose template file is stored in a file cache,
' keyed by the template's ID and its extension. MoveFileIn copies a file into the cache and sets
' Extension and Name from the source path. RemoveFile, GetFileName and GetTempFilename all locate
' the file by the current ID and Extension, so those must still match what was stored. A shared
' cache serves lookups by ID.
Imports System.IO
Imports System.Runtime.CompilerServices

Namespace Models

    <TableName("DocumentTemplates")>
    Public Class DocumentTemplate
        Inherits ObjectCrud(Of DocumentTemplate)

        Private Const TableName As String = "DocumentTemplates"

        Public Sub New(dr As Object)
            MyBase.New(dr, TableName)
        End Sub

        Public Sub New()
            MyBase.New(TableName)
            ' Only the parameterless constructor assigns a new ID, which also becomes the key of
            ' the template's cached file.
            DocumentTemplateID = Guid.NewGuid
        End Sub

        Public Property Admin As Boolean

        Public Property DocumentTemplateID As Guid

        Public Property DocumentTemplateTypeID As Guid

        Public Property Educational As Boolean

        Public Property Exercise As Boolean

        Public Property Extension As String

        Public Property Images As Boolean

        Public Property ModifiedUtc As DateTime

        Public Property Name As String

        Public Property NeedsReview As Boolean

        Public Property ReferralLetter As Boolean

        Private Shared ReadOnly _cache As New Cache(Of DocumentTemplate)

        Public Overloads Function GetFileName() As String
            ' The cached name is the ID followed by the lowercased extension, so an Extension of
            ' ".DOCX" gives "{id}.docx".
            Return FileUtils.GetCacheFilename(ModifiedUtc, FileUtils.KeyRoots.Templates, $"{DocumentTemplateID}{Extension.ToLower}")
        End Function

        Public Function GetTempFilename() As String
            Return FileUtils.GetTempFileFromCache(ModifiedUtc, FileUtils.KeyRoots.Templates, DocumentTemplateID, Extension)
        End Function

        '' throws an exception if no file extension specified
        Public Function ExtensionInLowerCase() As String
            Return Extension.Trim.ToLower
        End Function

        Public Sub MoveFileIn(src As String, Optional deleteOriginal As Boolean = False)
            ' For example, a source of "Letter.DOCX" gives ext ".docx" and Name "Letter".
            Dim ext = Path.GetExtension(src).ToLower
            ' The comparison is case-sensitive, so a stored ".DOCX" differs from ".docx".
            ' RemoveFile runs before Extension is reassigned, so the delete still targets the old
            ' extension's file.
            If ext <> Extension Then
                RemoveFile() ' Must remove old extension (or else could possibly end up with 2+ files)
                Extension = ext
            End If
            Name = Path.GetFileNameWithoutExtension(src).Trim
            ' The file is keyed by the extension just settled above, which is the same key
            ' RemoveFile and GetTempFilename use later.
            FileUtils.AddFileToCache(src, deleteOriginal, FileUtils.KeyRoots.Templates, DocumentTemplateID, Extension)
        End Sub

        Public Sub RemoveFile()
            FileUtils.DeleteCacheFile(FileUtils.KeyRoots.Templates, DocumentTemplateID, Extension)
        End Sub

        Public Function IsWordDoc() As Boolean
            Dim wordExtensions = New List(Of String) From {".doc", ".docx"}
            Dim clean = DAL.Clean.CleanString(Extension, "", False).ToLower
            ' Returns true only when the cleaned, lowercased extension exactly equals ".doc" or
            ' ".docx".
            Return wordExtensions.Any(Function(we) we = clean)
        End Function

        Public Overloads Shared Function GetCachedDocumentTemplate(id As Guid, Optional maxAgeSec As Integer = 10) As DocumentTemplate
            ' By default, a cached template up to ten seconds old is acceptable.
            Return _cache.GetObject(id, maxAgeSec, True).Value
        End Function

        Public Overloads Shared Sub SaveDataTableChanges(dt As DataTable)
            ' Saves the edited rows of a DataTable to this table through ChangeSet.
            ChangeSet.SaveDataTableChanges(Of DocumentTemplate)(dt, TableName)
        End Sub

    End Class
End Namespace
