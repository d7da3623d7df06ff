Imports DAL.Models
Imports Imaging

Partial Public Class PatientPic
    ''' <summary>
    ''' The photo turned to the nearest quarter of its stored rotation and resized to fit destSize;
    ''' Size.Empty keeps its own size. With no photo, or no file for it, the placeholder (or
    ''' Nothing when showPlaceholderIfNone is False).
    ''' </summary>
    Public Shared Function GetPatientImage(patientImg As PatientImage, destSize As Size, showPlaceholderIfNone As Boolean) As Bitmap
        If patientImg Is Nothing Then Return Placeholder(showPlaceholderIfNone)
        Dim bm = ImageUtil.GetBitmapFromFile(patientImg.GetFileName())
        If bm Is Nothing Then Return Placeholder(showPlaceholderIfNone)
        bm.RotateFlip(GetRotateFlip(patientImg.Rotation))
        If destSize.IsEmpty Then Return bm
        Dim resized = ImageUtil.ResizeBitmap(bm, destSize)
        ImageUtil.DisposeBitmap(bm)
        Return resized
    End Function
End Class
