Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports DAL.Models

''' <summary>
''' What the WinForms tests share: pumping the message loop, answering dialogs, finding designer
''' controls by name, and patients and images put into the database.
''' </summary>
Friend Module UiTestKit
    ''' <summary>Pumps this thread's messages until done() holds; False on timeout.</summary>
    Friend Function PumpUntil(done As Func(Of Boolean), Optional timeoutMs As Integer = 20000) As Boolean
        Dim sw = Stopwatch.StartNew()
        While Not done()
            If sw.ElapsedMilliseconds > timeoutMs Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return True
    End Function

    ''' <summary>
    ''' Runs act on the first visible form with this title, from a timer on this thread, so it
    ''' also fires inside a modal dialog's loop.
    ''' </summary>
    Friend Sub WhenFormOpens(title As String, act As Action(Of Form))
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso x.Text = title)
                               If f Is Nothing Then Return
                               t.Stop()
                               t.Dispose()
                               act(f)
                           End Sub
        t.Start()
    End Sub

    Friend Function FindControl(Of T As Control)(parent As Control, name As String) As T
        Return DirectCast(parent.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>The folder of the test assembly, where its data files are copied.</summary>
    Friend ReadOnly Property TestDir As String
        Get
            Return Path.GetDirectoryName(GetType(UiTestKit).Assembly.Location)
        End Get
    End Property

    Friend ReadOnly Property RepoRoot As String
        Get
            Dim dir = New DirectoryInfo(TestDir)
            While Not File.Exists(Path.Combine(dir.FullName, "Clinic.sln"))
                dir = dir.Parent
            End While
            Return dir.FullName
        End Get
    End Property

    Friend Function NewPatient(firstName As String, lastName As String) As Patient
        TestDb.Connect()
        Dim pt As New Patient With {.FirstName = firstName, .LastName = lastName}
        pt.Save()
        Return pt
    End Function

    Friend Function NewImageType(name As String) As ImageType
        Dim it As New ImageType With {.ImageTypeID = Guid.NewGuid(), .Name = name}
        it.Save()
        Return it
    End Function

    ''' <summary>Saves bm as a PNG and files it as the patient's image of that type.</summary>
    Friend Function AddImage(patientId As Guid, imageTypeId As Guid, bm As Bitmap, taken As Date) As PatientImage
        Dim src = Path.Combine(Path.GetTempPath(), $"{Guid.NewGuid()}.png")
        bm.Save(src, System.Drawing.Imaging.ImageFormat.Png)
        Dim pi As New PatientImage With {.PatientID = patientId, .ImageTypeID = imageTypeId, .Date = taken, .LiftSide = "None"}
        pi.MoveFileIn(src, True)
        pi.Save()
        Return ObjectCrud(Of PatientImage).GetOneById(pi.ImageID)
    End Function

    ''' <summary>A bitmap whose left half is grey level left and right half grey level right.</summary>
    Friend Function TwoTone(width As Integer, height As Integer, left As Integer, right As Integer) As Bitmap
        Dim bm As New Bitmap(width, height)
        Using g = Graphics.FromImage(bm), l As New SolidBrush(Color.FromArgb(left, left, left)), r As New SolidBrush(Color.FromArgb(right, right, right))
            g.FillRectangle(l, 0, 0, width \ 2, height)
            g.FillRectangle(r, width \ 2, 0, width - width \ 2, height)
        End Using
        Return bm
    End Function
End Module
