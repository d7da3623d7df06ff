Imports System.IO
Imports Word = Microsoft.Office.Interop.Word

Partial Public Class WordInterop

    ''' <summary>
    ''' Closes every document of the standby instance without saving. False when Word refuses, so the caller drops
    ''' the standby and makes a fresh instance.
    ''' </summary>
    Private Function CloseAllDocuments() As Boolean
        Try
            For Each doc As Word.Document In _standbyApp.Documents.Cast(Of Word.Document).ToList
                doc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
            Next
            Return _standbyApp.Documents.Count = 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Puts the EAN-13 barcode of docId in at the bookmark, when the document has it. The picture goes through a
    ''' temporary file and is embedded, not linked.
    ''' </summary>
    Private Sub PasteBarcodeAtBookmark(doc As Word._Document, bookmarkName As String, docId As Long, vertical As Boolean)
        If Not doc.Bookmarks.Exists(bookmarkName) Then Return

        Dim barcodeFile As String = Path.Combine(Path.GetTempPath, $"Barcode_{Guid.NewGuid:N}.png")
        Try
            Using barcode As Image = GenerateBarcode(docId, vertical)
                barcode.Save(barcodeFile, System.Drawing.Imaging.ImageFormat.Png)
            End Using
            doc.InlineShapes.AddPicture(barcodeFile, False, True, doc.Bookmarks(bookmarkName).Range)
        Finally
            File.Delete(barcodeFile)
        End Try
    End Sub

End Class
