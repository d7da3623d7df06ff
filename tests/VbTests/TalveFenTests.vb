Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports TalveFen
Imports Xunit

''' <summary>
''' Tests in one xUnit collection run one after another, so these WinForms tests never show forms at
''' the same time.
''' </summary>
<Collection("WinForms")>
Public Class TalveFenTests

    <Fact>
    Public Sub SplashShowsAndHidesFromAnotherThread()
        ' The splash belongs to this thread, whose messages are pumped below; the calls come from a
        ' pool thread, as the Word watchdog's timer makes them.
        Splash.SplashShow("Preparing Report...")
        ' The list is filled only by the pool thread and read only after calls.Wait, so the two
        ' threads never touch it at once.
        Dim seen As New List(Of Boolean)
        Dim calls = Task.Run(Sub()
                                 seen.Add(Splash.SplashIsShowing())
                                 Splash.SplashSetTopmost(False)
                                 Splash.SplashHide()
                                 seen.Add(Splash.SplashIsShowing())
                                 Splash.SplashShow("Shown again")
                                 seen.Add(Splash.SplashIsShowing())
                             End Sub)
        Try
            ' This thread pumps its messages until the pool thread finishes; waiting on the task
            ' first would block this thread, and calls that need its messages handled could not
            ' complete.
            Assert.True(PumpUntil(Function() calls.IsCompleted))
            calls.Wait()
            ' Showing, then hidden, then shown again: each call from the pool thread took effect
            ' before the next query.
            Assert.Equal({True, False, True}, seen.ToArray())
        Finally
            ' Every splash form left open is disposed, so a later test in the collection starts
            ' without one and the assertion below holds.
            For Each f In Application.OpenForms.OfType(Of FrmActionSplashScreen)().ToList()
                f.Dispose()
            Next
        End Try
        Assert.False(Splash.SplashIsShowing())
    End Sub

    ''' <summary>
    ''' Picks the item at index by the designer combo name cboItems and confirms with btnOK, closing
    ''' the dialog with a result.
    ''' </summary>
    Private Shared Sub PickAndOk(dlg As Form, index As Integer)
        FindControl(Of ComboBox)(dlg, "cboItems").SelectedIndex = index
        FindControl(Of Button)(dlg, "btnOK").PerformClick()
    End Sub

    <Fact>
    Public Sub DlgSelectReturnsTheChosenItemOfAListAndOfADataView()
        Dim colours As New List(Of KeyValuePair(Of String, Integer)) From {
            New KeyValuePair(Of String, Integer)("Red", 1), New KeyValuePair(Of String, Integer)("Green", 2)}
        ' The handler is set up before SelectItem, because SelectItem shows a modal dialog and
        ' does not return until it closes; the timer fires inside that dialog's loop. Index 1
        ' picks Green.
        WhenFormOpens("Select colour", Sub(f) PickAndOk(f, 1))
        Assert.Equal("Green", New dlgSelect().SelectItem("colour", colours, "Key", "Value").Key)

        Dim dt As New DataTable
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name", GetType(String))
        dt.Rows.Add(1, "Ann")
        dt.Rows.Add(2, "Bob")
        dt.Rows.Add(3, "Cy")
        WhenFormOpens("Select patient", Sub(f) PickAndOk(f, 2))
        ' The same dialog over a DataView: index 2 picks the row Cy, returned as its DataRowView.
        Dim drv = New dlgSelect().SelectItem(Of DataRowView)("patient", dt.DefaultView, "Name", "Id")
        Assert.Equal("Cy", drv("Name"))

        ' Cancel returns Nothing even with an item selected.
        WhenFormOpens("Select patient", Sub(f) FindControl(Of Button)(f, "btnCancel").PerformClick())
        Assert.Null(New dlgSelect().SelectItem(Of DataRowView)("patient", dt.DefaultView, "Name", "Id"))
    End Sub

    <Fact>
    Public Sub ComboBoxWithFilterFiltersWhileOpenAndRestoresTheListAfter()
        Dim dt As New DataTable
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Active", GetType(Boolean))
        ' Rows 1 to 6, with odd Ids active: 1, 3 and 5 pass the filter, so the open list has 3
        ' items.
        For i = 1 To 6
            dt.Rows.Add(i, $"Expert {i}", i Mod 2 = 1)
        Next
        Using f As New Form, cbo As New ComboBoxWithFilter With {.DropDownStyle = ComboBoxStyle.DropDownList}
            f.Controls.Add(cbo)
            f.Show()
            cbo.DisplayMember = "Name"
            cbo.ValueMember = "Id"
            cbo.DataSource = dt
            ' The filter is a DataView row filter expression, applied only while the list is
            ' dropped down.
            cbo.DropDownFilter = "Active = true"
            cbo.SelectedValue = 2

            ' Opening the list applies the filter, so only the 3 active rows remain.
            cbo.DroppedDown = True
            Assert.Equal(3, cbo.Items.Count)
            ' The current value is not among the active rows, so nothing is selected while open.
            cbo.SelectedValue = 5
            cbo.DroppedDown = False

            ' Closing restores all 6 rows and keeps 5, the value chosen while open.
            Assert.Equal(6, cbo.Items.Count)
            Assert.Equal(5, cbo.SelectedValue)
            ' The table's own view, which other controls share, is left unfiltered.
            Assert.Equal("", dt.DefaultView.RowFilter)
            Assert.Equal(6, dt.DefaultView.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DgvSafeRevertsABadEdit()
        Dim dt As New DataTable
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Visits", GetType(Integer))
        dt.Rows.Add("Ann", 5)
        Using f As New Form, dgv As New DgvSafe With {.DataTable = dt, .Dock = DockStyle.Fill}
            f.Controls.Add(dgv)
            dgv.AddTbCol("Name")
            dgv.AddTbCol("Visits")
            dgv.DataSource = dt
            f.Show()
            dgv.CurrentCell = dgv.Rows(0).Cells(1)
            Assert.True(dgv.BeginEdit(True))
            ' "lots" cannot go into the integer Visits column, so ending the edit must refuse it.
            dgv.EditingControl.Text = "lots"

            Dim warned As Boolean
            WhenFormOpens("Ixmenex", Sub(box)
                                         warned = True
                                         box.Close()
                                     End Sub)
            ' The bad edit raises a message box; the timer handler records it and closes it, after
            ' which the editor shows the old value 5 again and the second EndEdit commits 5 to the
            ' table.
            dgv.EndEdit()
            Assert.True(PumpUntil(Function() warned))
            Assert.Equal("5", dgv.EditingControl.Text)
            dgv.EndEdit()
            Assert.Equal(5, dt.Rows(0)("Visits"))
        End Using
    End Sub

    <Fact>
    Public Sub RtfSlRoundTripsTextThroughRtf()
        ' The text contains a line break, braces and a backslash, all of which RTF must escape to
        ' survive the round trip.
        Dim rtf = RtfSl.TextToRtf("First line" & vbCrLf & "Second {line} \ end")
        Assert.StartsWith("{\rtf", rtf)
        Assert.True(RtfSl.IsValid)
        ' Carriage returns are removed and a trailing line feed trimmed, so the comparison sees
        ' only the text's own line break.
        Dim text = RtfSl.RtfToText(rtf).Replace(vbCr, "").TrimEnd(ChrW(10))
        Assert.Equal("First line" & vbLf & "Second {line} \ end", text)
        ' Input that is only a space, and RTF made from Nothing, both give empty text.
        Assert.Equal("", RtfSl.RtfToText(" "))
        Assert.Equal("", RtfSl.RtfToText(RtfSl.TextToRtf(Nothing)).Trim())
    End Sub

    <Fact>
    Public Sub PatientPicLoadsThePhotoAndShowsThePlaceholderWithoutOne()
        Dim withPhoto = NewPatient("Pia", "Photo")
        Dim without = NewPatient("Nora", "Nophoto")
        Dim photoTypeId = DAL.DatabaseUtils.ExecuteScalarAsGuid("SELECT ImageTypeID FROM ImageTypes WHERE Name = 'Patient Photo'")
        ' A 200 by 100 orange image in a 100 by 100 control is scaled to 100 by 50, keeping its
        ' aspect ratio, so its centre (50, 25) is orange.
        Using photo As New Bitmap(200, 100)
            Using g = Graphics.FromImage(photo)
                g.Clear(Color.Orange)
            End Using
            AddImage(withPhoto.PatientID, photoTypeId, photo, Now)
        End Using

        Using f As New Form, pic As New PatientPic With {.Size = New Size(100, 100)}
            f.Controls.Add(pic)
            f.Show()
            ' The photo loads in the background, so the test pumps messages until the control has
            ' an image.
            pic.SetPatient(withPhoto.PatientID)
            Assert.True(PumpUntil(Function() pic.Image IsNot Nothing))
            Dim shown = DirectCast(pic.Image, Bitmap)
            Assert.Equal(New Size(100, 50), shown.Size)
            Assert.Equal(Color.Orange.ToArgb(), shown.GetPixel(50, 25).ToArgb())

            pic.SetPatient(without.PatientID)
            ' Waits for a different image than the photo, since the old one is still shown until
            ' the placeholder arrives.
            Assert.True(PumpUntil(Function() pic.Image IsNot Nothing AndAlso pic.Image IsNot shown))
            Dim placeholder = DirectCast(pic.Image, Bitmap)
            Assert.NotEqual(Color.Orange.ToArgb(), placeholder.GetPixel(placeholder.Width \ 2, placeholder.Height \ 2).ToArgb())
            ' GetPatientImage gives Nothing for a patient without a photo; the placeholder comes
            ' from the control.
            Assert.Null(PatientPic.GetPatientImage(without.PatientID, 64, False))

            ' Cleared while the photo loads: the control stays empty.
            pic.SetPatient(withPhoto.PatientID)
            pic.ClearPatient()
            ' Clearing during the load must win: with 3 seconds of pumping no image appears, and
            ' PumpUntil returns False.
            Assert.False(PumpUntil(Function() pic.Image IsNot Nothing, 3000))
        End Using
    End Sub

    <Fact>
    Public Sub PdfPrintingPrintsEveryPageToThePdfPrinter()
        Dim outDir = Path.Combine(RepoRoot, ".run", "pdf")
        ' Existing PDFs are listed first, so the printed job can be told apart as the one new
        ' file.
        Dim before = Directory.GetFiles(outDir, "*.pdf")
        Dim src = Path.Combine(TestDir, "Data", "two-pages.pdf")
        Assert.True(PdfPrinting.PrintPdfFile(src, "PDF"))

        ' cups-pdf writes the job as a new file; it can be read once it is complete.
        Dim doc As PdfiumViewer.PdfDocument = Nothing
        ' Up to 60 seconds; an IOException while loading means the file is still being written, so
        ' the check tries again on the next pump.
        Assert.True(PumpUntil(Function()
                                  Dim printed = Directory.GetFiles(outDir, "*.pdf").Except(before).FirstOrDefault()
                                  If printed Is Nothing Then Return False
                                  Try
                                      doc = PdfiumViewer.PdfDocument.Load(printed)
                                      Return True
                                  Catch ex As IOException
                                      Return False
                                  End Try
                              End Function, 60000))
        Using doc
            Assert.Equal(2, doc.PageCount)
            ' The page text came through: the first page is not blank.
            Using page = DirectCast(doc.Render(0, 300, 420, 72, 72, PdfiumViewer.PdfRotation.Rotate0, PdfiumViewer.PdfRenderFlags.Annotations), Bitmap)
                Dim dark = 0
                ' Every second pixel in each direction is sampled; one with brightness below 0.5
                ' counts as dark, and more than 20 such pixels mean the page text was printed.
                For y = 0 To page.Height - 1 Step 2
                    For x = 0 To page.Width - 1 Step 2
                        If page.GetPixel(x, y).GetBrightness() < 0.5 Then dark += 1
                    Next
                Next
                Assert.True(dark > 20, $"only {dark} dark pixels on the printed page")
            End Using
        End Using
        ' A source file that does not exist throws FileNotFoundException rather than returning
        ' False.
        Assert.Throws(Of FileNotFoundException)(Function() PdfPrinting.PrintPdfFile(Path.Combine(outDir, "missing.pdf"), "PDF"))
    End Sub
End Class
