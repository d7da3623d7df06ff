Imports System.Drawing
Imports System.IO
Imports DAL
Imports DAL.Models
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports EmailSms
Imports Xunit
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' EmailSms's DocumentTemplateRendering and WordInterop: a Word template becomes a patient's document with the
''' merge fields filled in (exam short codes expanded) and its barcode placed, and a document converts to PDF.
''' </summary>
<Collection("Messaging")>
Public Class DocumentTests
    Public Sub New()
        MessagingKit.UsePractice()
    End Sub

    ''' <summary>
    ''' A letter with merge fields as Word writes them (a complex and a simple field) and a barcode bookmark; given a
    ''' picture field's code, that field (its result empty) ends the letter.
    ''' </summary>
    Private Shared Function NewLetterTemplate(Optional pictureFieldCode As String = Nothing) As String
        ' The file name begins with "Letter ", and the rendered document's name is later checked
        ' to start the same way.
        Dim file = Path.Combine(Path.GetTempPath(), $"Letter {Guid.NewGuid:N}.docx")
        Using doc = WordprocessingDocument.Create(file, WordprocessingDocumentType.Document)
            ' The first paragraph holds KnownAs as a complex field (begin, code, separate,
            ' placeholder result, end) and LastName as a SimpleField. The second holds Diagnosis,
            ' and the third an empty BarcodeBookmarkHorizontal bookmark. Space Preserve keeps the
            ' trailing spaces in "Dear " and " ".
            doc.AddMainDocumentPart().Document = New W.Document(New W.Body(
                New W.Paragraph(
                    New W.Run(New W.Text("Dear ") With {.Space = SpaceProcessingModeValues.Preserve}),
                    New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Begin}),
                    New W.Run(New W.FieldCode(" MERGEFIELD KnownAs \* MERGEFORMAT ")),
                    New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Separate}),
                    New W.Run(New W.Text("«KnownAs»")),
                    New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.End}),
                    New W.Run(New W.Text(" ") With {.Space = SpaceProcessingModeValues.Preserve}),
                    New W.SimpleField(New W.Run(New W.Text("«LastName»"))) With {.Instruction = " MERGEFIELD LastName "}),
                New W.Paragraph(
                    New W.Run(New W.Text("Diagnosis: ") With {.Space = SpaceProcessingModeValues.Preserve}),
                    New W.SimpleField(New W.Run(New W.Text("«Diagnosis»"))) With {.Instruction = " MERGEFIELD Diagnosis "}),
                New W.Paragraph(New W.BookmarkStart With {.Name = "BarcodeBookmarkHorizontal", .Id = "1"}, New W.BookmarkEnd With {.Id = "1"})))
            ' The picture field has nothing between Separate and End and sits in its own final
            ' paragraph, so a test can find it as the last paragraph.
            If pictureFieldCode IsNot Nothing Then
                doc.MainDocumentPart.Document.Body.Append(New W.Paragraph(
                    New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Begin}),
                    New W.Run(New W.FieldCode(pictureFieldCode)),
                    New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Separate}),
                    New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.End})))
            End If
        End Using
        ' Leaving the Using disposes the package, which writes it to disk before the path is
        ' handed back.
        Return file
    End Function

    <Fact>
    Public Sub RendersAWordTemplateIntoAMergedPatientDocument()
        Dim patient = NewFamilyPatient(UniqueEmail("letter"))
        Dim dictionaryId = Guid.NewGuid
        ' The Diagnosis dictionary maps the short code LBP to "low back pain". The exam text uses
        ' LBP both alone and inside LBPX.
        DatabaseUtils.ExecuteNonQuery(Cmd("INSERT INTO Dictionaries (DictionaryID, Name) VALUES (@id, 'Diagnosis')", "@id", dictionaryId))
        DatabaseUtils.ExecuteNonQuery(Cmd("INSERT INTO DictionaryItems (DictionaryItemID, DictionaryID, ShortString, LongString) VALUES (@id, @d, 'LBP', 'low back pain')",
                                          "@id", Guid.NewGuid, "@d", dictionaryId))
        DatabaseUtils.ExecuteNonQuery(Cmd("INSERT INTO PatientsExams (PatientsExamID, PatientID, UserID, Date, Diagnosis) VALUES (@id, @p, @u, @d, 'LBP after a fall; not LBPX')",
                                          "@id", Guid.NewGuid, "@p", patient.PatientID, "@u", patient.PreferredDoctorID, "@d", Date.Now))
        Dim template As New DocumentTemplate With {.Extension = ".docx"}
        ' The template file is moved into the template's storage before its row is saved.
        template.MoveFileIn(NewLetterTemplate())
        template.Save()

        ' Each template id is rendered into a patient document; one template gives one document.
        Dim docs = New DocumentTemplateRendering With {.PatientId = patient.PatientID}.RenderFromTemplatesIds({template.DocumentTemplateID}.ToList())

        Dim pd = PatientDocument.GetOneById(docs.Single().PatientDocumentID)
        Assert.Equal(".docx", pd.Type)
        Assert.StartsWith("Letter ", pd.Name)
        Using letter = WordprocessingDocument.Open(pd.GetFileName(), False)
            Dim body = letter.MainDocumentPart.Document.Body
            ' Both field forms are filled: the «» placeholders give way to the patient's values.
            Assert.Equal($"Dear Annie {patient.LastName}", body.Elements(Of W.Paragraph)().First().InnerText)
            ' A short code expands only as a whole word: LBP becomes "low back pain", while LBPX
            ' stays as typed.
            Assert.Equal("Diagnosis: low back pain after a fall; not LBPX", body.Elements(Of W.Paragraph)().ElementAt(1).InnerText)
            ' The bookmark gets one drawing backed by one image part, the barcode.
            Assert.Single(body.Descendants(Of W.Drawing)())
            Assert.Single(letter.MainDocumentPart.ImageParts)
        End Using
    End Sub

    <Fact>
    Public Sub PutsThePatientsImageInALetterWithImages()
        Dim patient = NewFamilyPatient(UniqueEmail("posture"))
        ' The patient gets a 300 x 400 image under a new image type named Posture, the same name
        ' as the picture field's Posture.jpg.
        Using bm = TwoTone(300, 400, 100, 150)
            AddImage(patient.PatientID, NewImageType("Posture").ImageTypeID, bm, Date.Now)
        End Using
        Dim template As New DocumentTemplate With {.Extension = ".docx", .Images = True}
        template.MoveFileIn(NewLetterTemplate(" INCLUDEPICTURE ""C:\\MergeImages\\Posture.jpg"" \* MERGEFORMAT "))
        template.Save()

        Dim docs = New DocumentTemplateRendering With {.PatientId = patient.PatientID}.RenderFromTemplatesIds({template.DocumentTemplateID}.ToList())

        Using letter = WordprocessingDocument.Open(PatientDocument.GetOneById(docs.Single().PatientDocumentID).GetFileName(), False)
            ' The barcode, and in the picture field's paragraph the patient's 300 x 400 image.
            Dim body = letter.MainDocumentPart.Document.Body
            ' There are two drawings: the barcode and the patient's picture.
            Assert.Equal(2, body.Descendants(Of W.Drawing)().Count())
            ' Embed holds the relationship id of the image part that the picture points to.
            Dim blip = body.Elements(Of W.Paragraph)().Last().Descendants(Of DocumentFormat.OpenXml.Drawing.Blip)().Single()
            Using s = letter.MainDocumentPart.GetPartById(blip.Embed.Value).GetStream(), img = Image.FromStream(s)
                Assert.Equal(New Size(300, 400), img.Size)
            End Using
            ' Mono writes the JPEG without a resolution: it is taken at 96 dpi, so 300 pixels are 3.125 inches.
            Assert.Equal(2857500L, blip.Ancestors(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Inline)().Single().Extent.Cx.Value)
        End Using
    End Sub

    <Fact>
    Public Sub ConvertsADocumentToPdf()
        ' ConvertDocToPdf takes the .docx path and returns the path of the PDF, whose first four
        ' bytes are the %PDF signature.
        Dim pdf = WordInterop.GetWordInterop().ConvertDocToPdf(NewLetterTemplate())

        Assert.Equal("%PDF", System.Text.Encoding.ASCII.GetString(File.ReadAllBytes(pdf), 0, 4))
    End Sub

    <Fact>
    Public Sub AMissingTemplateIsAMergeErrorNotACrash()
        Dim wi = WordInterop.GetWordInterop()

        ' The template path names no file. The call does not throw; it keeps the failure in
        ' MergeError, whose inner exception carries "Document Template missing.".
        wi.CreateMergedDocumentOnStaThread(Path.Combine(Path.GetTempPath(), $"{Guid.NewGuid:N}.docx"), Path.GetTempFileName(), 1)

        Assert.Equal("Document Template missing.", wi.MergeError.InnerException.Message)
    End Sub
End Class
