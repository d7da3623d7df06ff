' Stand-in for PdfiumViewer.PdfDocument: loads a PDF and renders its pages through the native
' PDFium library (libpdfium.so from the NuGet package bblanchon.PDFium.Linux). Only the members
' that TalveFen's PdfPrinting calls are here.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Only Rotate0 is defined in this stub; PdfiumViewer's PdfRotation also has Rotate90, Rotate180
''' and Rotate270.
''' </summary>
Public Enum PdfRotation
    Rotate0 = 0
End Enum

<Flags>
Public Enum PdfRenderFlags
    Annotations = &H1
    ForPrinting = &H800
End Enum

Public NotInheritable Class PdfDocument
    Implements IDisposable

    Private Shared ReadOnly InitLock As New Object
    Private Shared _initialised As Boolean
    Private _doc As IntPtr

    Public ReadOnly Property PageCount As Integer
    ''' <summary>Page sizes in points (1/72 inch).</summary>
    Public ReadOnly Property PageSizes As IList(Of SizeF)

    Private Sub New(doc As IntPtr)
        _doc = doc
        PageCount = Native.FPDF_GetPageCount(doc)
        Dim sizes As New List(Of SizeF)
        For i = 0 To PageCount - 1
            Dim w, h As Double
            Native.FPDF_GetPageSizeByIndex(doc, i, w, h)
            sizes.Add(New SizeF(CSng(w), CSng(h)))
        Next
        PageSizes = sizes.AsReadOnly()
    End Sub

    Public Shared Function Load(path As String) As PdfDocument
        SyncLock InitLock
            If Not _initialised Then
                Native.FPDF_InitLibrary()
                _initialised = True
            End If
        End SyncLock
        Dim doc = Native.FPDF_LoadDocument(path, Nothing)
        If doc = IntPtr.Zero Then Throw New IO.IOException($"PDFium could not open '{path}' (error {Native.FPDF_GetLastError()})")
        Return New PdfDocument(doc)
    End Function

    ''' <summary>
    ''' Renders one page into a width x height bitmap on a white background. The dpi values are
    ''' stored as the bitmap's resolution.
    ''' </summary>
    Public Function Render(page As Integer, width As Integer, height As Integer, dpiX As Single, dpiY As Single,
                           rotate As PdfRotation, flags As PdfRenderFlags) As Image
        If _doc = IntPtr.Zero Then Throw New ObjectDisposedException(NameOf(PdfDocument))
        If width <= 0 OrElse height <= 0 Then Throw New ArgumentException("Width and height must be greater than zero.")
        Dim bm As New Bitmap(width, height, PixelFormat.Format32bppArgb)
        bm.SetResolution(dpiX, dpiY)
        Dim data = bm.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        Dim pdfPage = Native.FPDF_LoadPage(_doc, page)
        Try
            If pdfPage = IntPtr.Zero Then Throw New ArgumentException($"Page {page} cannot be loaded")
            ' The PDFium bitmap writes straight into the GDI+ buffer: both are BGRA, top-down.
            Dim pdfBm = Native.FPDFBitmap_CreateEx(width, height, 4, data.Scan0, data.Stride)
            Try
                Native.FPDFBitmap_FillRect(pdfBm, 0, 0, width, height, &HFFFFFFFFUI)
                Native.FPDF_RenderPageBitmap(pdfBm, pdfPage, 0, 0, width, height, CInt(rotate), CInt(flags))
            Finally
                Native.FPDFBitmap_Destroy(pdfBm)
            End Try
        Finally
            If pdfPage <> IntPtr.Zero Then Native.FPDF_ClosePage(pdfPage)
            bm.UnlockBits(data)
        End Try
        Return bm
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _doc <> IntPtr.Zero Then
            Native.FPDF_CloseDocument(_doc)
            _doc = IntPtr.Zero
        End If
    End Sub

    Private NotInheritable Class Native
        Private Const PdfiumLib As String = "pdfium"
        <DllImport(PdfiumLib)> Friend Shared Sub FPDF_InitLibrary()
        End Sub
        <DllImport(PdfiumLib, CharSet:=CharSet.Ansi)> Friend Shared Function FPDF_LoadDocument(path As String, password As String) As IntPtr
        End Function
        <DllImport(PdfiumLib)> Friend Shared Function FPDF_GetLastError() As Integer
        End Function
        <DllImport(PdfiumLib)> Friend Shared Sub FPDF_CloseDocument(doc As IntPtr)
        End Sub
        <DllImport(PdfiumLib)> Friend Shared Function FPDF_GetPageCount(doc As IntPtr) As Integer
        End Function
        <DllImport(PdfiumLib)> Friend Shared Function FPDF_GetPageSizeByIndex(doc As IntPtr, index As Integer, ByRef width As Double, ByRef height As Double) As Integer
        End Function
        <DllImport(PdfiumLib)> Friend Shared Function FPDF_LoadPage(doc As IntPtr, index As Integer) As IntPtr
        End Function
        <DllImport(PdfiumLib)> Friend Shared Sub FPDF_ClosePage(page As IntPtr)
        End Sub
        <DllImport(PdfiumLib)> Friend Shared Function FPDFBitmap_CreateEx(width As Integer, height As Integer, format As Integer, buffer As IntPtr, stride As Integer) As IntPtr
        End Function
        <DllImport(PdfiumLib)> Friend Shared Sub FPDFBitmap_FillRect(bitmap As IntPtr, left As Integer, top As Integer, width As Integer, height As Integer, color As UInteger)
        End Sub
        <DllImport(PdfiumLib)> Friend Shared Sub FPDFBitmap_Destroy(bitmap As IntPtr)
        End Sub
        <DllImport(PdfiumLib)> Friend Shared Sub FPDF_RenderPageBitmap(bitmap As IntPtr, page As IntPtr, startX As Integer, startY As Integer, sizeX As Integer, sizeY As Integer, rotate As Integer, flags As Integer)
        End Sub
    End Class
End Class
