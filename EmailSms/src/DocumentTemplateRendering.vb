' Turns a list of document template ids into saved patient documents for the current PatientId.
' RenderFromTemplatesIds creates and saves a PatientDocument record for each template, announces
' it through NotifyDocChanges, then fills its file. Word templates are mail-merged through one
' WordInterop that GetWordInterop prepares for the whole batch before the loop starts; any other
' file is copied unchanged. The Guid properties must be set before rendering, because the merge
' data is built from them at that point.
Imports System.ComponentModel
Imports System.IO
Imports DAL
Imports DAL.FileUtils
Imports DAL.Models

Public Class DocumentTemplateRendering
    Public Property UserId As Guid
    Public Property PatientId As Guid
    Public Property AppointmentId As Guid
    Public Property PractitionerId As Guid
    Public Property PrintOut As Boolean

    Public Event ProgressChanged(status As ProgressChangedEventArgs)
    ''' <summary>
    ''' Compared against ExtensionInLowerCase, so entries must stay lower-case and include the
    ''' leading dot.
    ''' </summary>
    Private ReadOnly _wordDocExtensions As New List(Of String) From {".doc", ".docx"}

    ''' <summary>
    ''' Returns an empty list when PatientId is empty or no ids are given. A missing template file
    ''' or a failed merge throws part-way through, and records already created for earlier templates
    ''' are kept.
    ''' </summary>
    Public Function RenderFromTemplatesIds(documentTemplateIds As List(Of Guid)) As List(Of PatientDocument)
        Dim result As New List(Of PatientDocument)
        If PatientId = Guid.Empty Then
            Return result
        End If

        If documentTemplateIds Is Nothing OrElse documentTemplateIds.Count = 0 Then
            Return result
        End If

        Dim documentTemplates As List(Of DocumentTemplate) = documentTemplateIds.Select(Function(dtId) New DocumentTemplate(dtId)).ToList
        ' Nothing when no template has a Word extension; it is only used inside the Word branch
        ' below.
        Dim wordInterop As WordInterop = GetWordInterop(documentTemplates)

        For Each documentTemplate As DocumentTemplate In documentTemplates
            If documentTemplate.GetFileName Is Nothing Then Throw New Exception("Document Template does not exist.")

            RaiseEvent ProgressChanged(New ProgressChangedEventArgs(0, $"Rendering '{documentTemplate.Name}'"))

            Dim pd As New PatientDocument
            With pd
                .Type = documentTemplate.Extension.ToLower
                .Reviewed = Not documentTemplate.NeedsReview
                .Name = documentTemplate.Name
                .PatientID = PatientId
                .Save(True)
            End With
            ' Reloaded by its id so the steps below work on the stored record rather than the
            ' instance used for saving.
            pd = New PatientDocument(pd.PatientDocumentID)
            NotifyDocChanges(pd)
            ' Type is the template extension in lower case, so a ".DOCX" template gives a temp
            ' file named "<new guid>.docx".
            Dim toPath As String = GetSpecialDir(SpecialDirs.Temp, "EmailSms", $"{Guid.NewGuid}{pd.Type}")

            Select Case pd.GetExtension
                Case ".doc", ".docx"
                    wordInterop.CreateMergedDocumentOnStaThread(documentTemplate.GetFileName, toPath, pd.DocID)
                    ' On a failed merge the record just saved is deleted so no document without a
                    ' file remains, and the merge error becomes the inner exception.
                    If wordInterop.MergeError Is Nothing Then
                        pd.MoveFileIn(toPath, True, False)
                    Else
                        pd.DeleteDocument()
                        Dim ex As New System.Exception($"Unable to merge {documentTemplate.Name}", wordInterop.MergeError)
                        Throw ex
                    End If

                Case Else
                    File.Copy(documentTemplate.GetFileName, toPath, True)
                    pd.MoveFileIn(toPath, True, False)

            End Select

            ' Applied to the file after it has been moved into the document, so the stored copy
            ' can be edited.
            EnsureNotReadonly(pd.GetFileName)
            result.Add(pd)
        Next

        Return result
    End Function

    Private Sub NotifyDocChanges(pd As PatientDocument)
        Dim attrs As New Specialized.NameValueCollection From {{"Collection", "PatientDocument"}, {"Id", pd.PatientDocumentID.ToString}}
        ' Broadcasts an AddRecord event for the patient, with the collection name and record id,
        ' so listeners can pick up the new document.
        Udp.SlEventsService.SharedSlEventsService.Send(Udp.SlEventTypes.AddRecord, pd.PatientID, attrs)
    End Sub

    Private Function GetWordInterop(documentTemplates As List(Of DocumentTemplate)) As WordInterop
        Dim wordInterop As WordInterop = Nothing

        If documentTemplates.Any(Function(dt) _wordDocExtensions.Any(Function(wde) (dt.ExtensionInLowerCase = wde))) Then
            wordInterop = WordInterop.GetWordInterop()
            ' One flag for the whole batch: if any template wants images, the shared merge data
            ' includes them.
            Dim images As Boolean = documentTemplates.Any(Function(dt) dt.Images)
            wordInterop.CreateMergeTxt(PatientId, PractitionerId, UserId, images)
        End If

        Return wordInterop
    End Function

End Class
