Imports System.Drawing.Drawing2D

Namespace Coordinates
    ''' <summary>
    ''' Maps points on the viewer to pixels of the bitmap it shows, through the inverse of the
    ''' transform the bitmap is drawn with (rotation about its centre, zoom and offset).
    ''' </summary>
    Public Class Conversion
        Private ReadOnly _bm As Bitmap
        Private ReadOnly _inverse As Matrix
        Public ReadOnly Property Rotation As Double

        Public Sub New(bm As Bitmap, transform As Matrix, rotation As Double)
            _bm = bm
            Me.Rotation = rotation
            _inverse = transform.Clone()
            _inverse.Invert()
        End Sub

        ''' <summary>
        ''' Points outside the bitmap are moved to its nearest edge pixel.
        ''' </summary>
        Public Function ConvertMouseCoordsToBitmapCoords(p As Point) As Point
            Dim pts = {New PointF(p.X, p.Y)}
            _inverse.TransformPoints(pts)
            Dim x = CInt(Math.Round(pts(0).X))
            Dim y = CInt(Math.Round(pts(0).Y))
            Return New Point(Math.Max(0, Math.Min(_bm.Width - 1, x)), Math.Max(0, Math.Min(_bm.Height - 1, y)))
        End Function
    End Class
End Namespace
