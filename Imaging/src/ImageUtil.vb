Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.CompilerServices
Imports System.Windows.Media.Imaging

Public Module ImageUtil

    Private Const SchematicFn As String = "SchematicDefault.png"

    ''' <summary>
    ''' Keyed weakly by bitmap, so an entry never keeps its bitmap alive and goes away once the
    ''' bitmap is collected. Only bitmaps passed to AddBitmapPressure get an entry.
    ''' </summary>
    Private ReadOnly BitmapPressures As New ConditionalWeakTable(Of Bitmap, BitmapMemoryPressure)

    Public Sub DisposePictureBoxImage(pb As PictureBox)
        If pb Is Nothing OrElse pb.Image Is Nothing Then Return
        Dim ocbImage As Image = pb.Image
        ' Detach before disposing, so the control never paints a disposed image.
        pb.Image = Nothing
        ocbImage.Dispose()
    End Sub

    Public Sub SetPictureBoxImageFromFile(pb As PictureBox, filename As String)
        DisposePictureBoxImage(pb)
        pb.Image = GetBitmapFromFile(filename)
    End Sub

    Public Function GetBitmapFromFile(filename As String) As Bitmap
        If Not IO.File.Exists(filename) Then Return Nothing
        Using bm As New Bitmap(filename)
            ' Copying into a new bitmap lets the Using release the file. A bitmap built straight
            ' from a file keeps that file locked while it lives.
            Dim bmOut As New Bitmap(bm)
            AddBitmapPressure(bmOut)
            Return bmOut
        End Using
    End Function

    ''' <summary>
    ''' Read an image's dimensions from disk without decoding the pixel data.
    ''' For JPEGs this scans for a SOF marker and reads width/height directly
    ''' from the byte stream — typically under 1 ms even for very large photos.
    ''' For non-JPEG formats it falls back to Image.FromStream without
    ''' validating the image data.
    ''' Returns Size.Empty on any failure.
    ''' </summary>
    Public Function GetImageSizeFromFile(filename As String) As Size
        If Not IO.File.Exists(filename) Then Return Size.Empty
        Try
            Using fs As New IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Dim b0 As Integer = fs.ReadByte()
                Dim b1 As Integer = fs.ReadByte()
                If b0 = &HFF AndAlso b1 = &HD8 Then
                    ' JPEG — read SOF marker dimensions without decoding
                    Dim jpegSize As Size = ReadJpegSize(fs)
                    ' An empty result falls through to the general decoder below.
                    If Not jpegSize.IsEmpty Then Return jpegSize
                End If
            End Using
            ' Non-JPEG or JPEG SOF not found: read the header from a stream
            ' without validating the image data.
            Using fs2 As New IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                ' Image data is not validated and embedded colour management is off, so only the
                ' header is needed for Width and Height.
                Using img As Image = Image.FromStream(fs2, False, False)
                    Return New Size(img.Width, img.Height)
                End Using
            End Using
        Catch
            Return Size.Empty
        End Try
    End Function

    ''' <summary>
    ''' Scan a JPEG byte stream for the first SOF marker and return the image
    ''' dimensions.  Returns Size.Empty if not found or on any parse error.
    ''' </summary>
    Private Function ReadJpegSize(fs As IO.FileStream) As Size
        ' SOF marker bytes immediately following the 2-byte segment length
        ' contain: 1 byte sample precision, then Height (2 bytes), Width (2 bytes).
        ' All standard SOF markers that carry pixel dimensions: C0-CF except
        ' C4 (DHT table), C8 (JPG extension), CC (DAC table).
        Dim buf(3) As Byte
        ' Stop with fewer than two bytes left, since a marker needs the 0xFF plus a code byte.
        While fs.Position < fs.Length - 1
            If fs.ReadByte() <> &HFF Then Continue While
            Dim marker As Integer = fs.ReadByte()
            ' Skip fill bytes (consecutive 0xFF)
            While marker = &HFF
                ' At end of stream ReadByte returns -1, which ends this loop. The length read
                ' below then fails and the method returns Size.Empty.
                marker = fs.ReadByte()
            End While
            Select Case marker
                Case &HD8, &HD9, &H1 ' SOI, EOI, TEM — no length field
                    Continue While
                Case &HD0 To &HD7 ' RST0-RST7 — no length field
                    Continue While
            End Select

            ' Read segment length
            If fs.Read(buf, 0, 2) <> 2 Then Return Size.Empty
            ' The length is big-endian. For example, bytes 0x00 0x11 give 17.
            Dim segLen As Integer = (CInt(buf(0)) << 8) Or buf(1)
            ' SOF markers containing dimensions
            If marker >= &HC0 AndAlso marker <= &HCF AndAlso marker <> &HC4 AndAlso marker <> &HC8 AndAlso marker <> &HCC Then
                ' Byte 0: sample precision; bytes 1-2: height; bytes 3-4: width
                If fs.ReadByte() < 0 Then Return Size.Empty ' sample precision
                If fs.Read(buf, 0, 4) <> 4 Then Return Size.Empty
                ' The height is big-endian as well. For example, 0x0B 0xB8 gives 3000.
                Dim h As Integer = (CInt(buf(0)) << 8) Or buf(1)
                Dim w As Integer = (CInt(buf(2)) << 8) Or buf(3)
                If w > 0 AndAlso h > 0 Then Return New Size(w, h)
                Return Size.Empty
            End If
            ' Skip segment payload (segLen includes the 2 length bytes)
            If segLen < 2 Then Return Size.Empty
            ' The skip is relative to the current position. For example, segLen 16 skips the 14
            ' payload bytes.
            fs.Seek(segLen - 2, IO.SeekOrigin.Current)
        End While
        Return Size.Empty
    End Function

    ''' <summary>
    ''' Load an image from disk and downsample it during decode so that neither
    ''' dimension exceeds <paramref name="maxEdgePx"/>.
    ''' For JPEG files the passed <paramref name="maxEdgePx"/> is used as the
    ''' decode cap via WPF BitmapImage.DecodePixelWidth, which is applied as a
    ''' hint to the WIC JPEG codec — a significant speedup for large photos.
    ''' For PNG images WPF's PngBitmapDecoder may decode the full image and
    ''' downsample to DecodePixelWidth as a separate step, producing little
    ''' actual speedup; PNG is also rare for photos at this scale.
    ''' Falls back to GetBitmapFromFile(filename) when no downsampling is needed,
    ''' when the source is already within bounds, or on any error.
    ''' </summary>
    Public Function GetBitmapFromFile(filename As String, maxEdgePx As Integer) As Bitmap
        If Not IO.File.Exists(filename) Then Return Nothing
        If maxEdgePx <= 0 Then Return GetBitmapFromFile(filename)
        Dim srcSz As Size = GetImageSizeFromFile(filename)
        ' If the size can't be read, decode at full size instead.
        If srcSz.IsEmpty Then Return GetBitmapFromFile(filename)
        Dim srcMaxEdge As Integer = Math.Max(srcSz.Width, srcSz.Height)
        If srcMaxEdge <= maxEdgePx Then Return GetBitmapFromFile(filename)

        ' WPF BitmapImage.DecodePixelWidth accepts a target pixel width and
        ' guarantees the decoded width is less than or equal to it, while
        ' maintaining aspect ratio.  We set the width target from maxEdgePx.
        ' For JPEG the WIC codec uses this as a decode-time downsampling hint
        ' (codec-level scaling between stream read and pixel decode).  For PNG
        ' and other formats WPF decodes fully and then downsamples, so those
        ' formats see little actual speedup.
        Try
            ' WPF is loaded only inside DecodeDownsampled, so a runtime without PresentationCore
            ' (Mono) fails in this Try and falls back as well.
            Return DecodeDownsampled(filename, srcSz, srcMaxEdge, maxEdgePx)
        Catch
            ' Unexpected failure (corrupt file, inaccessible path, etc.): fall back
            Return GetBitmapFromFile(filename)
        End Try
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function DecodeDownsampled(filename As String, srcSz As Size, srcMaxEdge As Integer, maxEdgePx As Integer) As Bitmap
        Dim scale As Double = CDbl(maxEdgePx) / srcMaxEdge
        ' Only the width is set, and WPF derives the height from the aspect ratio. For
        ' example, 4000x3000 with a 1000 cap gives scale 0.25 and width 1000. A 3000x4000
        ' portrait gives width 750, with height 1000.
        Dim decodeWidth As Integer = Math.Max(1, CInt(srcSz.Width * scale))
        Dim bmpImg As New BitmapImage()
        bmpImg.BeginInit()
        bmpImg.UriSource = New Uri(filename)
        bmpImg.DecodePixelWidth = decodeWidth
        ' OnLoad reads the whole file during EndInit, so the file is not held open after this
        ' method returns.
        bmpImg.CacheOption = BitmapCacheOption.OnLoad
        ' IgnoreImageCache forces a fresh read from disk instead of a cached decode of the
        ' same URI.
        bmpImg.CreateOptions = BitmapCreateOptions.IgnoreColorProfile Or BitmapCreateOptions.IgnoreImageCache
        bmpImg.EndInit()
        bmpImg.Freeze()
        ' Bgra32 has the same in-memory byte order as GDI+ Format32bppArgb, so the pixels can
        ' be copied raw with no per-pixel conversion.
        Dim converted As New FormatConvertedBitmap(bmpImg, Windows.Media.PixelFormats.Bgra32, Nothing, 0)
        converted.Freeze()
        Dim w As Integer = converted.PixelWidth
        Dim h As Integer = converted.PixelHeight
        Dim bm As New Bitmap(w, h, PixelFormat.Format32bppArgb)
        Dim bmData As System.Drawing.Imaging.BitmapData = bm.LockBits(New Rectangle(0, 0, w, h),
                                                                      ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        Try
            ' The buffer size must be stride times height. The stride comes from LockBits, so
            ' row padding matches the destination.
            converted.CopyPixels(New Windows.Int32Rect(0, 0, w, h), bmData.Scan0, bmData.Stride * h, bmData.Stride)
        Finally
            bm.UnlockBits(bmData)
        End Try
        Imaging.ImageUtil.AddBitmapPressure(bm)
        Return bm
    End Function

    Public Function IsIndexed(bm As Bitmap) As Boolean
        Select Case bm.PixelFormat
            Case System.Drawing.Imaging.PixelFormat.Format1bppIndexed,
                 System.Drawing.Imaging.PixelFormat.Format4bppIndexed,
                 System.Drawing.Imaging.PixelFormat.Format8bppIndexed
                Return True
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' GDI+ cannot create a Graphics on an indexed bitmap, so the pixels are redrawn into a 32bpp
    ''' ARGB copy. The source is left for the caller to dispose.
    ''' </summary>
    Public Function ConvertFromIndexed(bm1 As Bitmap) As Bitmap
        Dim bm2 As Bitmap = New Bitmap(bm1.Width, bm1.Height, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bm2)
            g.DrawImage(bm1, New Rectangle(0, 0, bm2.Width, bm2.Height))
        End Using
        AddBitmapPressure(bm2)
        Return bm2
    End Function

    Public Sub TryStripExif(sourceFile As String)
        Try
            If IO.Path.GetExtension(sourceFile).ToLower <> ".jpg" And IO.Path.GetExtension(sourceFile).ToLower <> ".jpeg" Then Return

            Dim sJpgExifTemp As String = DAL.FileUtils.GetSpecialDir(DAL.FileUtils.SpecialDirs.Temp, IO.Path.GetFileName(sourceFile))
            ' Clear any stale temp file so the later Move does not hit an existing target.
            DAL.FileUtils.DeleteFile(sJpgExifTemp, True)
            Dim imgFormat As System.Drawing.Imaging.ImageFormat
            Dim scaled As Bitmap
            ' Only pixels are redrawn into a new bitmap, so property items such as EXIF are not
            ' carried over. The original format is kept for the save.
            Using orig As Bitmap = New Bitmap(sourceFile)
                imgFormat = orig.RawFormat
                ' Resample the image to its current dimensions at 96 ppi
                scaled = New Bitmap(orig.Width, orig.Height)
                scaled.SetResolution(96, 96)

                Using graph As Graphics = Graphics.FromImage(scaled)
                    graph.DrawImage(orig, 0, 0, orig.Width, orig.Height)
                End Using
            End Using

            'Save the scaled file and dispose
            scaled.Save(sJpgExifTemp, imgFormat)
            ' Dispose before the move so the temp file is not locked.
            scaled.Dispose()

            ' Overwite the old file with the newly sized file temporary file
            DAL.FileUtils.DeleteFile(sourceFile, False)
            IO.File.Move(sJpgExifTemp, sourceFile)
        Catch
        End Try
    End Sub

    Public Function ConstrainBitmap(sourceBm As Bitmap, maxWidth As Integer, maxHeight As Integer) As Bitmap
        Dim destSize As Size = New Size(maxWidth, maxHeight)
        If (sourceBm.Height <= destSize.Height AndAlso
           sourceBm.Width <= destSize.Width) Then
            ' Even when no resize is needed a copy is returned, so the caller can dispose the
            ' result apart from the source.
            Dim bmOut As New Bitmap(sourceBm)
            AddBitmapPressure(bmOut)
            Return bmOut
        End If
        Dim wid As Double = sourceBm.Width / destSize.Width
        Dim hgt As Double = sourceBm.Height / destSize.Height
        Dim nwid, nhgt As Integer
        ' Scale by whichever side overflows more, leaving the other at 0 for ResizeBitmap to
        ' derive. For example, 2000x1000 into 1000x750 gives ratios 2 and 1.33, so the result is
        ' 1000x500.
        If wid > hgt Then
            nwid = destSize.Width
        Else
            nhgt = destSize.Height
        End If
        Return ResizeBitmap(sourceBm, nwid, nhgt)
    End Function

    ''' <summary>
    ''' Resizes a Bitmap to fit as closely as possible into the supplied size
    ''' </summary>
    ''' <param name="sourceBm"></param>
    ''' <param name="destSize"></param>
    ''' <returns>The resized Bitmap</returns>
    Public Function ResizeBitmap(sourceBm As Bitmap, destSize As Size) As Bitmap
        If (destSize.Width < 1 OrElse destSize.Height < 1) Then Return Nothing
        If sourceBm Is Nothing Then Return Nothing
        Dim aspectRatio As Double = destSize.Height / destSize.Width
        ' Only one side of destSize is kept, and the other follows the source aspect ratio, so the
        ' result fits inside destSize.
        If sourceBm.Height / sourceBm.Width > aspectRatio Then ' taller than the target, so keep the height
            Return ResizeBitmap(sourceBm, 0, destSize.Height)
        End If
        ' As wide as the target or wider, so keep the width
        Return ResizeBitmap(sourceBm, destSize.Width, 0)
    End Function

    ''' <summary>
    ''' Resizes a Bitmap by either supplying the new width or height.  At least one must be non-zero.
    ''' </summary>
    ''' <param name="sourceBm">Source image</param>
    ''' <param name="width">New width, 0 by default</param>
    ''' <param name="height">New height, 0 by default</param>
    ''' <returns>Resized bitmap or Nothing on error</returns>
    Public Function ResizeBitmap(sourceBm As Bitmap, Optional width As Integer = 0, Optional height As Integer = 0) As Bitmap
        Dim destBm As Bitmap
        ' With both sizes zero, the result is an unscaled clone that is still registered for
        ' pressure.
        If width = 0 AndAlso height = 0 Then
            ' we call the clone function because it coincidentally also creates a new bitmap
            ' in addition to any approaches to resize the bitmap
            destBm = CType(sourceBm.Clone, Bitmap)
            Imaging.ImageUtil.AddBitmapPressure(destBm)
            Return destBm
        ElseIf width = 0 Then
            ' The Double result is converted to Integer on assignment. For example, height 500 on
            ' a 2000x1000 source gives width 1000.
            width = height * sourceBm.Width / sourceBm.Height
        ElseIf height = 0 Then
            height = width * sourceBm.Height / sourceBm.Width
        End If
        ' Very thin sources can round a derived side down to 0.
        If width < 1 OrElse height < 1 Then Return Nothing
        destBm = New Bitmap(width, height)
        'Prevent using images internal thumbnail. Mono gives a bitmap made in memory a resolution
        ' of 0, which SetResolution refuses, so such a source leaves the default.
        If sourceBm.HorizontalResolution > 0 AndAlso sourceBm.VerticalResolution > 0 Then destBm.SetResolution(sourceBm.HorizontalResolution, sourceBm.VerticalResolution)

        Using g As Graphics = Graphics.FromImage(destBm)
            With g
                ' SourceCopy writes source alpha directly instead of blending with the blank
                ' target.
                .CompositingMode = Drawing2D.CompositingMode.SourceCopy
                .CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                .InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                .SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                .PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality

                Using wrapMode As New ImageAttributes
                    ' TileFlipXY stops edge pixels blending with transparent space outside the
                    ' source, which would leave a faint border.
                    wrapMode.SetWrapMode(Drawing2D.WrapMode.TileFlipXY)
                    Dim destRectangle As New Rectangle(0, 0, width, height)
                    .DrawImage(sourceBm, destRectangle, 0, 0, sourceBm.Width, sourceBm.Height, GraphicsUnit.Pixel, wrapMode)
                End Using
            End With
        End Using
        Imaging.ImageUtil.AddBitmapPressure(destBm)
        Return destBm
    End Function

    ''' <summary>
    ''' ByRef so the caller's variable is cleared as well.
    ''' </summary>
    Public Sub DisposeBitmap(ByRef bm As Bitmap)
        If bm Is Nothing Then Return
        Dim pressure As BitmapMemoryPressure = Nothing
        ' Remove the entry before releasing, so a second DisposeBitmap on the same object finds
        ' nothing.
        If BitmapPressures.TryGetValue(bm, pressure) Then
            BitmapPressures.Remove(bm)
            pressure.Release()
        End If
        bm.Dispose()
        bm = Nothing
    End Sub

    Public Sub AddBitmapPressure(bm As Bitmap)
        If bm Is Nothing Then Return
        ' Every pixel is estimated at 4 bytes whatever the real format is. Long avoids overflow:
        ' 50000x50000x4 is 10 billion, beyond Int32.
        Dim bytes As Long = CLng(bm.Width) * CLng(bm.Height) * 4L
        ' For example, 128x128 is exactly 65536 bytes and is recorded, while 127x128 is skipped.
        If bytes < 64 * 1024 Then Return
        Dim existing As BitmapMemoryPressure = Nothing
        ' A bitmap is registered at most once, so pressure is never added twice.
        If BitmapPressures.TryGetValue(bm, existing) Then Return
        BitmapPressures.Add(bm, New BitmapMemoryPressure(bytes))
    End Sub

    Public Function CreateQrImage(url As String, Optional pixelsPerModule As Integer = 20) As Bitmap
        Dim codeData As String
        Dim gen As New QRCoder.PayloadGenerator.Url(url)
        codeData = gen.ToString
        Dim qrGenerator As New QRCoder.QRCodeGenerator()
        Dim qrCodeData As QRCoder.QRCodeData =
            qrGenerator.CreateQrCode(codeData, QRCoder.QRCodeGenerator.ECCLevel.Q, False, False, QRCoder.QRCodeGenerator.EciMode.Default, -1)

        Dim qrCode As New QRCoder.QRCode(qrCodeData)
        ' The output side equals the module count times pixelsPerModule. This bitmap is not
        ' registered with AddBitmapPressure.
        Return qrCode.GetGraphic(pixelsPerModule)
    End Function

    Public Function GetLogo() As Bitmap
        Return GetBitmapFromFile(GetLogoFilename())
    End Function

    Private ReadOnly LogoId As Guid = New Guid("b58ae662-1f88-4fa3-92e0-3875adee7be3")
    Public Function IsLogoId(id As Guid) As Boolean
        Return (id = LogoId)
    End Function
    Public Function GetLogoFilename() As String
        Dim sett As DAL.Models.SystemSettings = DAL.Models.SystemSettings.GetCachedSystemSettings(10)
        Return DAL.FileUtils.GetCacheFilename(sett.ModifiedUtcLogo, DAL.FileUtils.KeyRoots.FixedIds, GetLogoFn())
    End Function
    Public Sub AddLogoFilenameToDataSet(ds As DataSet)
        If ds Is Nothing Then Return
        ' The table is added only once per DataSet.
        If ds.Tables.Contains("Logo") Then Return
        Dim dtb As DataTable = New DataTable("Logo")
        Dim dcol As DataColumn = New DataColumn("Filename", Type.GetType("System.String"))
        dtb.Columns.Add(dcol)
        Dim drow As DataRow = dtb.NewRow()
        drow("Filename") = GetLogoFilename()
        dtb.Rows.Add(drow)
        ds.Tables.Add(dtb)
    End Sub
    Private Function GetLogoFn() As String
        Return $"{LogoId}.jpg"
    End Function
    Public Function SetLogo(filename As String) As Bitmap
        Dim fn As String = GetLogoFn()
        Dim bm As Bitmap = Nothing
        Using origBm As New Bitmap(filename)
            ' The stored logo is never larger than 1000x750. The returned bitmap belongs to the
            ' caller.
            bm = ConstrainBitmap(origBm, 1000, 750)
            Dim sOutFile As String = DAL.FileUtils.GetSpecialDir(DAL.FileUtils.SpecialDirs.FixedFiles, fn)
            bm.Save(sOutFile)
            DAL.FileUtils.AddFileToCache(sOutFile, True, DAL.FileUtils.KeyRoots.FixedIds, fn)
        End Using
        Return bm
    End Function

    Public Function GetSchematicFilename() As String
        Dim sFullFn As String = DAL.FileUtils.GetSpecialDir(DAL.FileUtils.SpecialDirs.FixedFiles, SchematicFn)
        ' The download happens only when the file is absent. Download errors reach the caller.
        If Not IO.File.Exists(sFullFn) Then
            Using wc As New Net.WebClient
                Dim uri As String = $"https://downloads.example/install/{SchematicFn}"
                wc.DownloadFile(uri, sFullFn)
            End Using
        End If
        Return sFullFn
    End Function

    Public Function GetArrivalsBackgroundFilename() As String
        Return DAL.FileUtils.GetSpecialDir(DAL.FileUtils.SpecialDirs.FixedFiles, "AdjustingBackground.jpg")
    End Function

    Private NotInheritable Class BitmapMemoryPressure
        Private ReadOnly _bytes As Long
        ' Interlocked guard prevents a double release.
        Private _released As Integer
        Public Sub New(bytes As Long)
            _bytes = bytes
            GC.AddMemoryPressure(bytes)
        End Sub
        Public Sub Release()
            ' Exchange returns the previous flag, so only the first caller sees 0 and removes the
            ' pressure. Later calls do nothing.
            If Threading.Interlocked.Exchange(_released, 1) = 0 Then
                GC.RemoveMemoryPressure(_bytes)
                GC.SuppressFinalize(Me)
            End If
        End Sub
        ' A bitmap collected without DisposeBitmap drops its table entry, and this then releases
        ' its pressure.
        Protected Overrides Sub Finalize()
            Release()
        End Sub
    End Class
End Module
