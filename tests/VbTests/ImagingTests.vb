Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports DAL.Models
Imports Imaging
Imports Xunit

<Collection("WinForms")>
Public Class ImagingTests

    ''' <summary>
    ''' A patient with a "Lateral DPA" image (1200 x 1600, grey 100 on the left half and 150 on the
    ''' right) whose ankle, greater trochanter, acromion and ear are registered.
    ''' </summary>
    Private Shared Function NewLateralDpaImage(pt As Patient, it As ImageType, taken As Date) As PatientImage
        Dim img As PatientImage
        Using bm = TwoTone(1200, 1600, 100, 150)
            img = AddImage(pt.PatientID, it.ImageTypeID, bm, taken)
        End Using
        Dim ordinal As Byte = 0
        For Each p In {("Ankle", 600, 1500), ("Greater Trochanter", 640, 1000), ("Acromion", 600, 480), ("Ear", 620, 240)}
            ordinal += 1
            Call New ImageRegistrationPoint With {.ImageRegistrationPointID = Guid.NewGuid(), .ImageID = img.ImageID, .ImageTypeID = it.ImageTypeID,
                .Name = p.Item1, .Ordinal = ordinal, .Registered = True, .x = p.Item2, .y = p.Item3}.Save()
        Next
        Return img
    End Function

    Private Shared Function ShowViewer(f As Form) As ClinicalImageViewer
        Dim v As New ClinicalImageViewer With {.Dock = DockStyle.Fill}
        f.ClientSize = New Size(700, 700)
        f.Controls.Add(v)
        f.Show()
        Return v
    End Function

    ''' <summary>Shows the patient's images of the type and waits until the image is painted.</summary>
    Private Shared Function ShowAndWait(v As ClinicalImageViewer, img As PatientImage) As Boolean
        Dim rendered = False
        AddHandler v.RenderComplete, Sub() rendered = True
        v.ShowImage(img.PatientID, img.ImageTypeID)
        Return WaitReady(v, img.ImageID) AndAlso PumpUntil(Function() rendered)
    End Function

    ''' <summary>Ready: the load finished and the navigation buttons are enabled.</summary>
    Private Shared Function WaitReady(v As ClinicalImageViewer, imageId As Guid) As Boolean
        Return PumpUntil(Function() v.GetCurrentImageId() = imageId AndAlso FindControl(Of Button)(v, "btnPrevious").Enabled)
    End Function

    <Fact>
    Public Sub ViewerLoadsAPatientsImagesAndStepsThroughThem()
        Dim pt = NewPatient("Vera", "Viewer")
        Dim it = NewImageType("Lateral DPA")
        Dim older = NewLateralDpaImage(pt, it, Now.AddDays(-40))
        Dim newer = NewLateralDpaImage(pt, it, Now.AddDays(-2))
        Using f As New Form
            Dim v = ShowViewer(f)
            Dim changes As New List(Of Integer)
            AddHandler v.ImageChanged, Sub(i) changes.Add(i)
            v.ShowImage(pt.PatientID, it.ImageTypeID)

            ' The newest image comes first.
            Assert.True(WaitReady(v, newer.ImageID))
            Dim info = FindControl(Of Label)(v, "lblImageInfo")
            Assert.StartsWith("2 of 2", info.Text)
            Assert.Equal(ClinicalImageViewer.NeedsReviewColor, info.BackColor)

            FindControl(Of Button)(v, "btnPrevious").PerformClick()
            Assert.True(WaitReady(v, older.ImageID))
            Assert.StartsWith("1 of 2", info.Text)
            ' Previous on the first image stays there; Last goes back to the newest.
            FindControl(Of Button)(v, "btnPrevious").PerformClick()
            FindControl(Of Button)(v, "btnLast").PerformClick()
            Assert.True(WaitReady(v, newer.ImageID))
            Assert.Equal({1, 0, 1}, changes.ToArray())
        End Using
    End Sub

    Private Shared Sub Mouse(v As ClinicalImageViewer, method As String, x As Integer, y As Integer)
        GetType(Control).GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).
            Invoke(v, {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
    End Sub

    ''' <summary>Grey level at bitmap pixel (x, y) as the viewer paints it in a 700 x 700 area.</summary>
    Private Shared Function PaintedGrey(v As ClinicalImageViewer, x As Integer, y As Integer) As Integer
        Using canvas As New Bitmap(700, 700)
            Using g = Graphics.FromImage(canvas)
                v.RenderImage(g, True)
            End Using
            ' The 1200 x 1600 image is drawn 525 x 700, centred: 0.4375 screen pixels a bitmap pixel.
            Return canvas.GetPixel(CInt(87.5 + x * 0.4375), CInt(y * 0.4375)).R
        End Using
    End Function

    <Fact>
    Public Sub ViewerSavesAnRoiContrastAndAppliesItAfterReload()
        Dim pt = NewPatient("Rory", "Roi")
        Dim it = NewImageType("Lateral DPA")
        Dim img = NewLateralDpaImage(pt, it, Now.AddDays(-1))
        Using f As New Form
            Dim v = ShowViewer(f)
            Assert.True(ShowAndWait(v, img))
            Assert.InRange(PaintedGrey(v, 300, 800), 90, 110)

            ' A box across both halves: its darkest grey (100) becomes black, its lightest (150) white.
            FindControl(Of Button)(v, "btnROIContrast").PerformClick()
            Mouse(v, "OnMouseDown", 175, 175)
            Mouse(v, "OnMouseMove", 525, 525)
            Mouse(v, "OnMouseUp", 525, 525)
            Assert.InRange(PaintedGrey(v, 300, 800), 0, 10)
        End Using

        Dim saved = ObjectCrud(Of ImageContrasting).GetOne($"ImageID='{img.ImageID}'")
        Assert.NotNull(saved)
        Assert.NotEqual(Guid.Empty, saved.ImageContrastID)

        Using f As New Form
            Dim v = ShowViewer(f)
            Assert.True(ShowAndWait(v, img))
            Assert.InRange(PaintedGrey(v, 300, 800), 0, 10)
            Assert.InRange(PaintedGrey(v, 900, 800), 245, 255)
        End Using
    End Sub

    <Fact>
    Public Sub RenderSingleImageToFileWritesAJpegWithTheLines()
        Dim pt = NewPatient("Lena", "Lines")
        Dim it = NewImageType("Lateral DPA")
        Dim img = NewLateralDpaImage(pt, it, Now.AddDays(-3))
        Dim fn = Path.Combine(Path.GetTempPath(), $"{Guid.NewGuid()}.jpg")

        ClinicalImageViewer.RenderSingleImageToFile(img.ImageID, fn)
        Using jpg As New Bitmap(fn)
            Assert.Equal(New Size(1200, 1600), jpg.Size)
            ' The patient line (red) runs from the ankle (600,1500) to the greater trochanter
            ' (640,1000); the optimal plumb line (blue) rises straight up from the ankle.
            Dim onPatientLine = jpg.GetPixel(620, 1250)
            Assert.True(onPatientLine.R > 150 AndAlso onPatientLine.B < 100, $"patient line pixel {onPatientLine}")
            Dim onPlumbLine = jpg.GetPixel(600, 700)
            Assert.True(onPlumbLine.B > 150 AndAlso onPlumbLine.R < 100, $"plumb line pixel {onPlumbLine}")
            Dim away = jpg.GetPixel(300, 700)
            Assert.InRange(CInt(away.R), 90, 110)
        End Using

        Assert.Throws(Of InvalidDataException)(Sub() ClinicalImageViewer.RenderSingleImageToFile(Guid.NewGuid(), fn))
    End Sub

    <Fact>
    Public Sub ImageUtilResizesAndConstrainsBitmaps()
        Using wide As New Bitmap(2000, 1000)
            Using c = ImageUtil.ConstrainBitmap(wide, 1000, 750)
                Assert.Equal(New Size(1000, 500), c.Size)
            End Using
            ' The side kept is the one that makes the result fit the target.
            Using r = ImageUtil.ResizeBitmap(wide, New Size(300, 600))
                Assert.Equal(New Size(300, 150), r.Size)
            End Using
            Using tall As New Bitmap(1000, 2000), r = ImageUtil.ResizeBitmap(tall, New Size(600, 300))
                Assert.Equal(New Size(150, 300), r.Size)
            End Using
            Assert.Null(ImageUtil.ResizeBitmap(wide, New Size(0, 600)))
        End Using
        Using small As New Bitmap(50, 40)
            Using c = ImageUtil.ConstrainBitmap(small, 1000, 750)
                Assert.Equal(small.Size, c.Size)
                Assert.NotSame(small, c)
            End Using
        End Using

        ' The downsampling decode needs WPF; without it (Mono) the full-size decode is returned.
        Dim fn = Path.Combine(Path.GetTempPath(), $"{Guid.NewGuid()}.png")
        Using bm = TwoTone(400, 300, 0, 255)
            bm.Save(fn, System.Drawing.Imaging.ImageFormat.Png)
        End Using
        Using loaded = ImageUtil.GetBitmapFromFile(fn, 100)
            Assert.NotNull(loaded)
            Assert.True(loaded.Width <= 400 AndAlso loaded.Width * 3 = loaded.Height * 4)
        End Using
        File.Delete(fn)
    End Sub

    <Fact>
    Public Sub ImageUtilMakesAQrCode()
        Using qr = ImageUtil.CreateQrImage("https://clinic.example/book?id=42", 4)
            Assert.Equal(qr.Width, qr.Height)
            Assert.Equal(0, qr.Width Mod 4)
            ' A quiet zone of four modules, then the dark top-left finder pattern.
            Assert.Equal(Color.White.ToArgb(), qr.GetPixel(1, 1).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), qr.GetPixel(17, 17).ToArgb())
        End Using
    End Sub
End Class
