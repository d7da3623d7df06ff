' Prints PDF pages through the Windows print system by rendering each page to a bitmap with
' PdfiumViewer. PrintPdfFile loads a file and hands it to PrintPdfDocument. PrintPdfDocument picks
' the printer, can show the print dialog, caps the printer resolution and starts the job. The
' nested print document keeps the current page index, which is set in BeginPrint and advanced in
' each PrintPage.
Imports System.Drawing.Printing
Imports PdfiumViewer
Public Module PdfPrinting
    Private Const MaxPrintDpi As Single = 300.0!

    Public Function PrintPdfFile(filename As String,
                                 Optional printerName As String = Nothing,
                                 Optional showDialog As Boolean = False,
                                 Optional owner As Windows.Forms.IWin32Window = Nothing,
                                 Optional documentName As String = Nothing) As Boolean
        If Not IO.File.Exists(filename) Then
            Throw New IO.FileNotFoundException("PDF to print not found", filename)
        End If
        Using doc = PdfDocument.Load(filename)
            ' The loaded document is disposed once printing returns. The file name becomes the job
            ' name unless documentName is given.
            Return PrintPdfDocument(doc, printerName, showDialog, owner, If(documentName, IO.Path.GetFileName(filename)))
        End Using
    End Function

    Public Function PrintPdfDocument(doc As PdfDocument,
                                     Optional printerName As String = Nothing,
                                     Optional showDialog As Boolean = False,
                                     Optional owner As Windows.Forms.IWin32Window = Nothing,
                                     Optional documentName As String = Nothing) As Boolean
        If doc Is Nothing Then Throw New ArgumentNullException("doc")
        Using pd As New CappedDpiPdfPrintDocument(doc)
            If Not String.IsNullOrEmpty(documentName) Then pd.DocumentName = documentName
            If Not String.IsNullOrEmpty(printerName) Then
                pd.PrinterSettings.PrinterName = printerName
                ' An unknown printer name falls back to new PrinterSettings, which use the default
                ' printer, instead of failing.
                If Not pd.PrinterSettings.IsValid Then
                    pd.PrinterSettings = New PrinterSettings()
                End If
            End If
            If showDialog Then
                Using dlg As New Windows.Forms.PrintDialog
                    dlg.Document = pd
                    dlg.UseEXDialog = True
                    dlg.AllowSomePages = True
                    ' Cancelling the dialog returns False, and nothing is printed.
                    If dlg.ShowDialog(owner) <> Windows.Forms.DialogResult.OK Then Return False
                End Using
            End If

            ' This runs after the dialog, so the cap applies to the printer the user finally
            ' chose.
            CapPrinterResolution(pd)
            pd.Print()
            Return True
        End Using
    End Function

    Private Sub CapPrinterResolution(pd As PrintDocument)
        Try
            Dim best As PrinterResolution = Nothing
            ' Only Custom-kind resolutions with X from 1 to 300 are considered, and the highest X
            ' wins. If none qualifies, or the driver throws, the page settings keep their
            ' resolution.
            For Each res As PrinterResolution In pd.PrinterSettings.PrinterResolutions
                If res.Kind <> PrinterResolutionKind.Custom Then Continue For
                If res.X <= 0 OrElse res.X > MaxPrintDpi Then Continue For
                If best Is Nothing OrElse res.X > best.X Then best = res
            Next
            If best IsNot Nothing Then pd.DefaultPageSettings.PrinterResolution = best
        Catch
        End Try
    End Sub

    Private NotInheritable Class CappedDpiPdfPrintDocument
        Inherits PrintDocument

        Private ReadOnly _doc As PdfDocument
        Private _page As Integer

        Public Sub New(doc As PdfDocument)
            _doc = doc
        End Sub

        Protected Overrides Sub OnBeginPrint(e As PrintEventArgs)
            ' FromPage is 1-based and is zero when no range is set. So FromPage 3 starts at index
            ' 2, and no range starts at 0.
            _page = If(Me.PrinterSettings.FromPage > 0, Me.PrinterSettings.FromPage - 1, 0)
            MyBase.OnBeginPrint(e)
        End Sub

        Protected Overrides Sub OnQueryPageSettings(e As QueryPageSettingsEventArgs)
            If _page < _doc.PageCount Then
                Dim pdfSize As Drawing.SizeF = _doc.PageSizes(_page)
                ' This is True when the paper is wider than tall in its own upright orientation.
                ' The Xor then makes portrait paper follow the PDF page, and square pages count as
                ' landscape.
                Dim paperLandscape As Boolean = Not (e.PageSettings.Bounds.Width > e.PageSettings.Bounds.Height = e.PageSettings.Landscape)
                e.PageSettings.Landscape = (pdfSize.Height <= pdfSize.Width) Xor paperLandscape
            End If
            MyBase.OnQueryPageSettings(e)
        End Sub

        Protected Overrides Sub OnPrintPage(e As PrintPageEventArgs)
            If _page < _doc.PageCount Then
                Dim pdfSize As Drawing.SizeF = _doc.PageSizes(_page)
                Dim area_w As Double = e.PageBounds.Width - e.PageSettings.HardMarginX * 2.0F
                Dim area_h As Double = e.PageBounds.Height - e.PageSettings.HardMarginY * 2.0F
                If (pdfSize.Height > pdfSize.Width) <> (e.PageBounds.Height > e.PageBounds.Width) Then
                    Dim swap As Double = area_w
                    area_w = area_h
                    area_h = swap
                End If
                ' Example: bounds of 850 by 1100 with hard margins of 25 give an area of 800 by
                ' 1050. A 612 by 792 page scales by min(1.307, 1.326), giving 800 by about 1035
                ' with its aspect ratio kept.
                Dim scale As Double = Math.Min(area_w / pdfSize.Width, area_h / pdfSize.Height)
                Dim page_w As Double = pdfSize.Width * scale
                Dim page_h As Double = pdfSize.Height * scale
                Dim dpiUsed As Single = Math.Min(Math.Max(e.Graphics.DpiX, e.Graphics.DpiY), MaxPrintDpi)
                ' If rendering above 150 dpi throws ArgumentException, the page is drawn once more
                ' at 150 dpi. Other errors propagate.
                Try
                    DrawPage(e, _page, page_w, page_h, dpiUsed)
                Catch ex As ArgumentException When dpiUsed > 150.0!
                    DrawPage(e, _page, page_w, page_h, 150.0!)
                End Try
                _page += 1
            End If
            Dim finalPage As Integer = If(Me.PrinterSettings.ToPage > 0,
                                          Math.Min(Me.PrinterSettings.ToPage, _doc.PageCount),
                                          _doc.PageCount)
            ' Example: a 10-page document with FromPage 3 and ToPage 5 prints indices 2 to 4.
            ' After that, _page is 5 and equals finalPage. An empty document draws nothing and
            ' stops.
            e.HasMorePages = (_page < finalPage)
            MyBase.OnPrintPage(e)
        End Sub

        Private Sub DrawPage(e As PrintPageEventArgs, page As Integer, w As Double, h As Double, dpi As Single)
            ' PageBounds are in hundredths of an inch, so w/100*dpi gives pixels; 800 at 300 dpi
            ' renders 2400 pixels wide. The image is drawn at the page bounds' origin.
            Using img As Drawing.Image = _doc.Render(page, CInt(w / 100.0 * dpi), CInt(h / 100.0 * dpi), dpi, dpi, PdfRotation.Rotate0, PdfRenderFlags.Annotations Or PdfRenderFlags.ForPrinting)
                e.Graphics.DrawImage(img, New Drawing.RectangleF(e.PageBounds.X, e.PageBounds.Y, CSng(w), CSng(h)))
            End Using
        End Sub
    End Class

End Module
