Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
Imports DAL
Imports DAL.Models

''' <summary>
''' Starts as the desktop program does (database, file cache, error reporter, event bus, signed-in
''' user), puts an example patient with appointments, a photo and two posture images into the
''' database, and shows the tour.
''' Usage: WinFormsExample.exe [folder where the PDF printer writes its files]
''' </summary>
Module Program
    ''' <summary>
    ''' The main thread of Windows Forms needs a single-threaded apartment, because the clipboard
    ''' and common dialogs use COM.
    ''' </summary>
    <STAThread>
    Sub Main(args As String())
        ' These start-up steps run before ExampleData.Create, which saves rows and image files
        ' through them.
        SqlUsers.Connection.InitializeMasterConnection()
        FileUtils.InitDsp()
        ErrorReporter.ErrorReporterSingleton.Initialize("WinFormsExample", "1.0")
        Udp.SlEvents.InitSlEventsSrvc()
        Application.EnableVisualStyles()

        Dim data = ExampleData.Create()
        Console.WriteLine($"Patient {data.Patient.FullName()} with {data.Images.Count} posture images")
        ' The optional argument is the PDF printer's output folder, or Nothing when absent. The
        ' form is disposed once Run returns.
        Using tour As New TourForm(data, If(args.Length > 0, args(0), Nothing))
            Application.Run(tour)
        End Using
        ' The event service is closed only after the tour window is gone.
        Udp.SlEventsService.SharedSlEventsService.Close()
    End Sub
End Module

''' <summary>
''' The rows the example puts in the database; every run adds its own.
''' </summary>
Public Class ExampleData
    Public Property User As User
    Public Property GroupId As Guid
    Public Property Patient As Patient
    Public Property OtherPatients As New List(Of Patient)
    Public Property Appointment As Appointment
    Public Property DpaType As ImageType
    Public Property Images As New List(Of PatientImage)

    Private Shared Sub Execute(sql As String, ParamArray nameValues() As Object)
        Dim cmd As New SqlCommand(sql)
        For i = 0 To nameValues.Length - 1 Step 2
            cmd.Parameters.AddWithValue(CStr(nameValues(i)), nameValues(i + 1))
        Next
        DatabaseUtils.ExecuteNonQuery(cmd)
    End Sub

    Public Shared Function Create() As ExampleData
        Dim d As New ExampleData
        ' Names carry the time of day to the second, so runs in different seconds add distinct
        ' names, though runs at the same second on different days share them.
        Dim stamp = Now.ToString("HHmmss")

        ' The signed-in user, in a group with four experts (one inactive) linked to patients.
        d.User = New User With {.UserID = Guid.NewGuid(), .Username = $"reception{stamp}", .GivenName = "Rita", .FamilyName = "Reception"}
        d.User.Save(True)
        ' The new user becomes the signed-in user before any other row is saved.
        Properties.CurrentUserId = d.User.UserID
        d.GroupId = Guid.NewGuid()
        Execute("INSERT INTO Groups (GroupID, GroupName) VALUES (@id, @name)", "@id", d.GroupId, "@name", $"Clinic team {stamp}")
        Execute("INSERT INTO GroupUsers (GroupUsersID, GroupID, UserID) VALUES (@id, @g, @u)", "@id", Guid.NewGuid(), "@g", d.GroupId, "@u", d.User.UserID)
        ' Each tuple is (name, inactive), so the third expert is the inactive one. All four are
        ' linked to patients and belong to the new group.
        For Each ex In {("Dr Ann Adams", False), ("Dr Ben Brown", False), ("Dr Cara Cole", True), ("Dr Dan Doyle", False)}
            Call New Expert With {.ExpertID = Guid.NewGuid(), .ExpertName = ex.Item1, .GroupID = d.GroupId, .LinkedToPatient = True,
                                  .Inactive = ex.Item2, .DateCreated = Now}.Save(True)
        Next

        ' The patient, with a future appointment, and two more patients to choose from.
        d.Patient = New Patient With {.FirstName = "Sam", .LastName = $"Example {stamp}", .Email = "sam@example.org", .MobilePhone = "0400 111 222"}
        d.Patient.Save(True)
        For Each n In {"Alex", "Jo"}
            Dim p As New Patient With {.FirstName = n, .LastName = $"Example {stamp}"}
            p.Save(True)
            d.OtherPatients.Add(p)
        Next
        Dim apptType As New AppointmentType With {.AppointmentName = "Adjustment"}
        apptType.Save(True)
        ' Both appointments lie ahead, both Pending: one at 10:00 three days from now and one at
        ' 15:00 ten days from now.
        d.Appointment = New Appointment With {.PatientID = d.Patient.PatientID, .AppointmentTypeID = apptType.AppointmentTypeID,
                                              .Date = Now.Date.AddDays(3).AddHours(10), .Status = "Pending"}
        d.Appointment.Save(True)
        Call New Appointment With {.PatientID = d.Patient.PatientID, .AppointmentTypeID = apptType.AppointmentTypeID,
                                   .Date = Now.Date.AddDays(10).AddHours(15), .Status = "Pending"}.Save(True)

        ' The patient's photo.
        Dim photoTypeId = DatabaseUtils.ExecuteScalarAsGuid("SELECT ImageTypeID FROM ImageTypes WHERE Name = 'Patient Photo'")
        Using photo = DrawPhoto()
            AddImage(d.Patient.PatientID, photoTypeId, photo, Now)
        End Using

        ' Two side-on posture images of a type with registration points, a month apart.
        d.DpaType = New ImageType With {.ImageTypeID = Guid.NewGuid(), .Name = "Lateral DPA"}
        d.DpaType.Save(True)
        ' Each tuple is (date taken, ear, acromion), for 30 days ago and 1 day ago. Ankle and
        ' greater trochanter are the same in both, so only the upper body moves between the two
        ' images.
        For Each posture In {(Now.AddDays(-30), New Point(360, 150), New Point(320, 250)), (Now.AddDays(-1), New Point(318, 140), New Point(305, 245))}
            ' The points run from ankle up to ear, the order in which DrawPosture reads them by
            ' index.
            Dim points = {("Ankle", New Point(300, 740)), ("Greater Trochanter", New Point(318, 440)), ("Acromion", posture.Item3), ("Ear", posture.Item2)}
            Using bm = DrawPosture(points.Select(Function(p) p.Item2).ToArray())
                Dim img = AddImage(d.Patient.PatientID, d.DpaType.ImageTypeID, bm, posture.Item1)
                d.Images.Add(img)
                ' ordinal is incremented before use, so the four points are saved as 1 to 4.
                Dim ordinal As Byte = 0
                For Each p In points
                    ordinal += 1
                    ' x and y are pixel positions in the 600 by 800 posture bitmap.
                    Call New ImageRegistrationPoint With {.ImageRegistrationPointID = Guid.NewGuid(), .ImageID = img.ImageID, .ImageTypeID = d.DpaType.ImageTypeID,
                                                          .Name = p.Item1, .Ordinal = ordinal, .Registered = True, .x = p.Item2.X, .y = p.Item2.Y}.Save(True)
                Next
            End Using
        Next
        Return d
    End Function

    Private Shared Function AddImage(patientId As Guid, imageTypeId As Guid, bm As Bitmap, taken As Date) As PatientImage
        ' The bitmap is written to a JPEG with a fresh GUID name in the temp folder, which is then
        ' passed to MoveFileIn before the row is saved.
        Dim src = IO.Path.Combine(IO.Path.GetTempPath(), $"{Guid.NewGuid()}.jpg")
        bm.Save(src, System.Drawing.Imaging.ImageFormat.Jpeg)
        Dim img As New PatientImage With {.PatientID = patientId, .ImageTypeID = imageTypeId, .Date = taken, .LiftSide = "None"}
        img.MoveFileIn(src, True)
        img.Save(True)
        Return img
    End Function

    Private Shared Function DrawPhoto() As Bitmap
        ' Draws a 240 by 300 face on a blue background: head, shoulders, two eyes and a mouth arc.
        Dim bm As New Bitmap(240, 300)
        Using g = Graphics.FromImage(bm)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.LightSteelBlue)
            g.FillEllipse(Brushes.PeachPuff, 70, 50, 100, 120)
            g.FillEllipse(Brushes.SteelBlue, 30, 190, 180, 160)
            g.FillEllipse(Brushes.Black, 97, 95, 10, 10)
            g.FillEllipse(Brushes.Black, 133, 95, 10, 10)
            g.DrawArc(Pens.Brown, 100, 115, 40, 25, 20, 140)
        End Using
        Return bm
    End Function

    ''' <summary>A side-on figure through ankle, hip, shoulder and ear, light on dark as an X-ray.</summary>
    Private Shared Function DrawPosture(pts As Point()) As Bitmap
        ' The function needs at least four points. pts(0) to pts(2) form the leg and trunk line.
        ' The neck runs from the shoulder to a point halfway in x toward the ear and 40 below it:
        ' shoulder (320,250) and ear (360,150) give (340,190). The head is a 90 by 100 ellipse
        ' around the ear, and the foot a 70 by 20 bar starting 20 left of the ankle.
        Dim bm As New Bitmap(600, 800)
        ' The 90 degree gradient runs from top to bottom, from gray 40 to gray 90.
        Using g = Graphics.FromImage(bm), bg As New LinearGradientBrush(New Rectangle(0, 0, 600, 800), Color.FromArgb(40, 40, 40), Color.FromArgb(90, 90, 90), 90.0F),
              body As New Pen(Color.FromArgb(200, 200, 200), 28) With {.StartCap = LineCap.Round, .EndCap = LineCap.Round, .LineJoin = LineJoin.Round}
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.FillRectangle(bg, 0, 0, 600, 800)
            g.DrawLines(body, pts.Take(3).ToArray())
            g.DrawLine(body, pts(2), New Point((pts(2).X + pts(3).X) \ 2, pts(3).Y + 40))
            g.FillEllipse(Brushes.Gainsboro, pts(3).X - 45, pts(3).Y - 55, 90, 100)
            g.FillRectangle(Brushes.Gainsboro, pts(0).X - 20, pts(0).Y, 70, 20)
        End Using
        Return bm
    End Function
End Class
