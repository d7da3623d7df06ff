Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' A region of a bitmap, given by its four corners in bitmap pixels, whose darkest and lightest
''' values set the contrast of the whole image.
''' </summary>
Public Class RegionOfInterest
    Private ReadOnly _corners As Point()

    Public Sub New(p1 As Point, p2 As Point, p3 As Point, p4 As Point)
        _corners = {p1, p2, p3, p4}
    End Sub

    ''' <summary>
    ''' Stretches the bitmap's levels in place so the region's darkest grey becomes black and its
    ''' lightest white. Returns False, leaving the bitmap as it was, when the region lies outside
    ''' the bitmap, is narrower than two pixels, or has no spread of levels.
    ''' </summary>
    Public Function ApplyContrastToImageUsingRoi(bm As Bitmap) As Boolean
        If bm Is Nothing Then Return False
        Dim left = _corners.Min(Function(p) p.X), top = _corners.Min(Function(p) p.Y)
        Dim region = Rectangle.Intersect(New Rectangle(left, top, _corners.Max(Function(p) p.X) - left + 1, _corners.Max(Function(p) p.Y) - top + 1),
                                         New Rectangle(0, 0, bm.Width, bm.Height))
        If region.Width < 2 OrElse region.Height < 2 Then Return False

        Dim data = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        Try
            Dim pixels(data.Stride * bm.Height - 1) As Byte
            Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
            ' Bytes are B, G, R, A; the grey level is the plain mean of the three colours.
            Dim lo = 255, hi = 0
            For y = region.Top To region.Bottom - 1
                For x = region.Left To region.Right - 1
                    Dim i = y * data.Stride + x * 4
                    Dim grey = (CInt(pixels(i)) + pixels(i + 1) + pixels(i + 2)) \ 3
                    lo = Math.Min(lo, grey)
                    hi = Math.Max(hi, grey)
                Next
            Next
            If hi <= lo Then Return False

            Dim map(255) As Byte
            For v = 0 To 255
                map(v) = CByte(Math.Max(0, Math.Min(255, (v - lo) * 255 \ (hi - lo))))
            Next
            For y = 0 To bm.Height - 1
                For x = 0 To bm.Width - 1
                    Dim i = y * data.Stride + x * 4
                    pixels(i) = map(pixels(i))
                    pixels(i + 1) = map(pixels(i + 1))
                    pixels(i + 2) = map(pixels(i + 2))
                Next
            Next
            Marshal.Copy(pixels, 0, data.Scan0, pixels.Length)
            Return True
        Finally
            bm.UnlockBits(data)
        End Try
    End Function
End Class
