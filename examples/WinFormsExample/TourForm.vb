Imports System.Drawing.Printing
Imports System.Reflection
Imports DAL
Imports DAL.Models
Imports Imaging
Imports TalveFen

''' <summary>
''' One window holding the example's controls. Once shown it goes through each control and dialog
''' in turn, answering the dialogs itself, writes what each returned to the log and the console,
''' and closes.
''' </summary>
Public Class TourForm
    Inherits Form

    ''' <summary>
    ''' Supplies the group, patient, appointment and image type that every query and step of the
    ''' tour uses.
    ''' </summary>
    Private ReadOnly _data As ExampleData
    ''' <summary>
    ''' Folder where the PDF printer's output is looked for after printing; Nothing skips that wait.
    ''' </summary>
    Private ReadOnly _pdfFolder As String
    Private ReadOnly _log As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .ReadOnly = True, .Dock = DockStyle.Bottom, .Height = 170}
    Private ReadOnly _left As New FlowLayoutPanel With {.Dock = DockStyle.Left, .Width = 760, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True}
    Private ReadOnly _viewer As New ClinicalImageViewer With {.Dock = DockStyle.Fill}
    Private ReadOnly _progress As New ProgressBarSl With {.Width = 400, .Height = 22, .ForeColor = Color.ForestGreen}
    Private ReadOnly _help As New ctrlHelp With {.Size = New Size(48, 48), .HelpWebLink = "https://clinic.example/help/patients"}
    Private ReadOnly _experts As New ComboBoxWithFilter With {.Width = 300, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly _search As New SearchLink With {.Text = "Choose a patient...", .AutoSize = True}
    Private ReadOnly _patientLabel As New Label With {.AutoSize = True, .Font = New Font(SystemFonts.DefaultFont.FontFamily, 11, FontStyle.Bold)}
    Private ReadOnly _pic As New PatientPic With {.Size = New Size(120, 150), .BorderStyle = BorderStyle.FixedSingle}
    Private ReadOnly _grid As New DgvSafe With {.Width = 740, .Height = 150}
    ''' <summary>
    ''' Created in Tour rather than here, and attached to the patient label only then.
    ''' </summary>
    Private _menu As PatientCtxMenu

    Public Sub New(data As ExampleData, pdfFolder As String)
        _data = data
        _pdfFolder = pdfFolder
        Text = "TalveFen and Imaging example"
        StartPosition = FormStartPosition.Manual
        Location = New Point(0, 0)
        Size = New Size(1500, 960)
        ' The docked controls are laid out from the last added to the first, so the log takes the
        ' bottom strip, the panel takes the left of what remains, and the viewer, added first,
        ' fills the rest; changing the order of these three lines changes that layout.
        Controls.Add(_viewer)
        Controls.Add(_left)
        Controls.Add(_log)

        _progress.ApplyDefaultThresholds()
        AddRow("ProgressBarSl", _progress)
        AddRow("ctrlHelp", _help)
        AddRow("ComboBoxWithFilter", _experts)
        AddRow("SearchLink", _search)
        ' The label stands in for the menu's row because the tour later hangs the menu on it.
        AddRow("PatientCtxMenu", _patientLabel)
        AddRow("PatientPic", _pic)
        _left.Controls.Add(New Label With {.Text = "DgvSafe with a date column and a filtered expert column", .AutoSize = True})
        _left.Controls.Add(_grid)
        ' The queries run in the constructor, so the database has to be reachable before the form
        ' is shown.
        BindData()
    End Sub

    ''' <summary>
    ''' Puts a 150-wide caption and the control side by side in an auto-sized panel, and stacks that
    ''' panel top-down in the left panel.
    ''' </summary>
    Private Sub AddRow(caption As String, ctrl As Control)
        Dim p As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
        p.Controls.Add(New Label With {.Text = caption, .Width = 150, .TextAlign = ContentAlignment.MiddleLeft, .Height = 24})
        p.Controls.Add(ctrl)
        _left.Controls.Add(p)
    End Sub

    ''' <summary>
    ''' Touches a control, so it must run on the UI thread; the tour's awaits resume there through
    ''' the WinForms synchronization context.
    ''' </summary>
    Private Sub Log(msg As String)
        Console.WriteLine(msg)
        _log.AppendText(msg & Environment.NewLine)
    End Sub

    Private Function Query(sql As String, ParamArray nameValues() As Object) As DataTable
        Dim cmd As New SqlClient.SqlCommand(sql)
        For i = 0 To nameValues.Length - 1 Step 2
            cmd.Parameters.AddWithValue(CStr(nameValues(i)), nameValues(i + 1))
        Next
        Return DatabaseUtils.GetDataTable(cmd)
    End Function

    Private Sub BindData()
        Dim experts = Query("SELECT ExpertID, ExpertName, Inactive FROM Experts WHERE GroupID = @g ORDER BY ExpertName", "@g", _data.GroupId)
        _experts.DisplayMember = "ExpertName"
        _experts.ValueMember = "ExpertID"
        _experts.DataSource = experts
        ' The filter refers to the Inactive column selected above, so that column has to stay in
        ' the query.
        _experts.DropDownFilter = "Inactive = false"

        Dim patients = Query("SELECT PatientID, FirstName + ' ' + LastName AS Name FROM Patients WHERE LastName = @ln ORDER BY FirstName", "@ln", _data.Patient.LastName)
        _search.BindingSource = New BindingSource(patients, Nothing)
        _search.DisplayMember = "Name"
        ' The handler ignores selections that come with no item.
        AddHandler _search.ItemSelected, Sub(s, e) If e.SelectedItem IsNot Nothing Then Log($"SearchLink picked {DirectCast(e.SelectedItem, DataRowView)("Name")}")

        _patientLabel.Text = $"{_data.Patient.FullName()} (right-click)"

        ' The patient's appointments, with a date column and an expert column whose list hides
        ' inactive experts while it is open.
        Dim appts = Query("SELECT pa.PatientsAppointmentID, pa.Date, at.AppointmentName FROM PatientsAppointments pa " &
                          "INNER JOIN AppointmentTypes at ON at.AppointmentTypeID = pa.AppointmentTypeID WHERE pa.PatientID = @p ORDER BY pa.Date", "@p", _data.Patient.PatientID)
        ' Which expert sees the patient at each appointment; none is chosen yet.
        appts.Columns.Add("ExpertID", GetType(Guid))
        _grid.DataTable = appts
        _grid.AddTbCol("AppointmentName", isReadOnly:=True)
        Dim dateCol As New DataGridViewDateTimeColumn With {.HeaderText = "Date", .DataPropertyName = "Date", .Width = 160}
        dateCol.DefaultCellStyle.Format = "yyyy-MM-dd HH:mm"
        _grid.Columns.Add(dateCol)
        ' The column binds a copy of the experts table, so its list and filtering stay apart from
        ' the top combo box, which binds the original table.
        Dim expertCol As New DataGridViewComboBoxWithFilterColumn With {
            .HeaderText = "Expert", .DataPropertyName = "ExpertID", .Width = 200, .DropDownFilter = "Inactive = false",
            .DataSource = New BindingSource(experts.Copy(), Nothing), .DisplayMember = "ExpertName", .ValueMember = "ExpertID"}
        _grid.Columns.Add(expertCol)
        ' This is set last, after the three columns exist. The tour relies on their order: the
        ' appointment name at index 0, the date at 1 and the expert at 2.
        _grid.DataSource = appts
    End Sub

    ''' <summary>Runs act on the first visible form with this title, as a person answering it would.</summary>
    Private Sub Answer(title As String, act As Action(Of Form))
        ' Polls every 800 ms for a visible form with this title. Because ticks keep running while
        ' a modal dialog pumps messages, the answer must be armed before the call that opens the
        ' dialog. The timer is stopped only once a match is found.
        Dim t As New Timer With {.Interval = 800}
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso x.Text = title)
                               If f Is Nothing Then Return
                               ' Stopping before act keeps it to one run, even if act takes longer
                               ' than a tick.
                               t.Stop()
                               t.Dispose()
                               act(f)
                           End Sub
        t.Start()
    End Sub

    Private Shared Function Find(Of T As Control)(parent As Control, name As String) As T
        ' Searches all descendants by name. Single throws on zero or several matches, and
        ' DirectCast throws on a control of another type.
        Return DirectCast(parent.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>
    ''' Awaiting instead of sleeping keeps the message loop running, so the form repaints and the
    ''' Answer timers tick.
    ''' </summary>
    Private Async Function Pause(Optional ms As Integer = 1500) As Task
        Await Task.Delay(ms)
    End Function

    ''' <summary>
    ''' The tour starts only once the window is visible. Any exception is logged rather than left to
    ''' escape the Async Sub, so the form still closes two seconds later.
    ''' </summary>
    Protected Overrides Async Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Try
            Await Tour()
        Catch ex As Exception
            Log($"The tour stopped: {ex}")
        End Try
        Await Pause(2000)
        Close()
    End Sub

    Private Async Function Tour() As Task
        ' The splash, first with a message, then with its progress bar.
        Splash.SplashShow("Preparing the example...")
        Log($"Splash showing: {Splash.SplashIsShowing()}")
        Await Pause()
        Splash.SplashHide()
        Using s As New FrmActionSplashScreen
            s.SetMessage("Loading images")
            s.Show()
            ' p goes 0, 25, 50, 75 and 100, five steps of 400 ms each, about two seconds in all.
            For p = 0 To 100 Step 25
                s.SetProgress(p)
                Await Pause(400)
            Next
        End Using

        _progress.Value = 95
        Log("ProgressBarSl at 95 with the yellow (80) and red (90) bands")
        ToastSl.ToastShow($"Saved {_data.Patient.FullName()}")
        Log($"ctrlHelp opens {_help.HelpWebLink}")
        Await Pause()

        ' The dialogs, answered the way a person would.
        Answer("New Expert", Sub(f)
                                 Find(Of TextBox)(f, "txtAdd").Text = "Dr Eve Evans"
                                 Find(Of Button)(f, "btnOK").PerformClick()
                             End Sub)
        Dim add As New dlgAdd
        add.ShowLink("Naming experts", "https://clinic.example/help/experts")
        Log($"dlgAdd returned: {add.newItem("Expert")}")

        Dim patients = Query("SELECT PatientID, FirstName + ' ' + LastName AS Name FROM Patients WHERE LastName = @ln ORDER BY FirstName", "@ln", _data.Patient.LastName)
        Answer("Select patient", Sub(f)
                                     ' Index 1 is the second patient with the example patient's
                                     ' last name, so at least two such patients must exist.
                                     Find(Of ComboBox)(f, "cboItems").SelectedIndex = 1
                                     Find(Of Button)(f, "btnOK").PerformClick()
                                 End Sub)
        Dim chosen = New dlgSelect().SelectItem(Of DataRowView)("patient", patients.DefaultView, "Name", "PatientID")
        ' If dlgSelect gives Nothing, the ?( call yields Nothing and the log shows an empty name.
        Log($"dlgSelect returned: {chosen?("Name")}")

        Answer("Reason", Sub(f)
                             ' The form's direct children must hold exactly one text box and
                             ' exactly one button captioned OK, or Single throws.
                             f.Controls.OfType(Of TextBox)().Single().Text = "Lower back check-up"
                             f.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
                         End Sub)
        ' The title "Reason" is the one the answer above waits for; the typed text replaces the
        ' default "Check-up".
        Log($"InputBoxSl returned: {InputBoxSl.ShowInputBox(Me, "Reason for the visit?", "Reason", "Check-up")}")

        ' The expert list shows only active experts while it is open.
        _experts.DroppedDown = True
        ' The counts taken open and closed show the filter applying only while the list is dropped
        ' down.
        Log($"ComboBoxWithFilter open: {_experts.Items.Count} experts")
        Await Pause()
        _experts.DroppedDown = False
        Log($"ComboBoxWithFilter closed: {_experts.Items.Count} experts")

        ' Editing the date cell opens the date picker; the expert cell's list is filtered too.
        _grid.CurrentCell = _grid.Rows(0).Cells(1)
        _grid.BeginEdit(True)
        ' The cast fails if the date column hands out any other editor.
        Dim picker = DirectCast(_grid.EditingControl, CalendarEditingControl)
        ' Adds one day and keeps the time, so 09:30 on one day becomes 09:30 on the next.
        picker.Value = picker.Value.AddDays(1)
        Await Pause()
        ' EndEdit commits the picker's value to the cell, which is what the next line reads.
        _grid.EndEdit()
        Log($"DgvSafe date column: the first appointment moved to {_grid.Rows(0).Cells(1).Value:yyyy-MM-dd HH:mm}")
        _grid.CurrentCell = _grid.Rows(0).Cells(2)
        _grid.BeginEdit(True)
        Dim expertBox = DirectCast(_grid.EditingControl, ComboBox)
        expertBox.DroppedDown = True
        Log($"Expert column open: {expertBox.Items.Count} active experts")
        Await Pause()
        expertBox.DroppedDown = False
        Log($"Expert column closed: {expertBox.Items.Count} experts")
        ' The expert edit is cancelled, so the row keeps no expert.
        _grid.CancelEdit()

        ' The search link's list, filtered by typing.
        _search.OpenPopup()
        Await Pause(500)
        ' Treats the most recently opened form as the popup, which the 500 ms pause gives time to
        ' appear.
        Dim popup = Application.OpenForms.Cast(Of Form)().Last()
        FindTextBox(popup).Text = "jo"
        Await Pause()
        Dim list = FindListBox(popup)
        Log($"SearchLink shows {list.Items.Count} patient(s) for ""jo""")
        ' A click on the first patient of the list, as the mouse would make it.
        list.SelectedIndex = 0
        ' Setting SelectedIndex raises no MouseClick, so the protected handler is called directly
        ' to deliver what a real click would.
        Click(list, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Await Pause()

        ' The patient's menu with the appointment as context.
        _menu = New PatientCtxMenu(includeView:=True, includeMakeFulfilled:=True, includeRegisterArrival:=True)
        AddHandler _menu.xContextSelected, Sub(a) Log($"PatientCtxMenu chose ""{a.Name}"" for the patient {a.PatientId}")
        _patientLabel.ContextMenuStrip = _menu
        ' Gives the menu the example appointment, passing Guid.Empty as its second id.
        _menu.SetAppointmentContext(_data.Appointment.PatientsAppointmentID, Guid.Empty)
        _menu.SetPatient(_data.Patient.PatientID)
        ' The point is in label coordinates, so the menu opens just below the label.
        _menu.Show(_patientLabel, New Point(0, _patientLabel.Height))
        Await Pause()
        ' Items looked up by a name that is missing give Nothing, and the NullReferenceException
        ' that follows ends the tour through the catch in OnShown.
        Log($"PatientCtxMenu title: {_menu.Items(0).Text}; next appointment: {CType(_menu.Items("Appointment"), ToolStripMenuItem).DropDownItems("AppDesc").Text}")
        CType(_menu.Items("Appointment"), ToolStripMenuItem).ShowDropDown()
        Await Pause()
        CType(_menu.Items("Contact"), ToolStripMenuItem).DropDownItems("Email").PerformClick()
        _menu.Close()

        ' The patient's photo.
        _pic.SetPatient(_data.Patient.PatientID)
        Await Pause()
        ' If no photo was loaded, Image is Nothing and both sizes print empty.
        Log($"PatientPic shows a {_pic.Image?.Width}x{_pic.Image?.Height} photo")

        ' The posture images: the newest first, with the patient (red) and optimal (blue) lines.
        Dim rendered = False
        ' The handler is attached before ShowImage so that a render finishing at once is not
        ' missed. It stays attached, so the wait after Previous reuses it once the flag is reset.
        ' These loops have no time limit.
        AddHandler _viewer.RenderComplete, Sub() rendered = True
        _viewer.ShowImage(_data.Patient.PatientID, _data.DpaType.ImageTypeID)
        While Not rendered
            Await Pause(100)
        End While
        Dim info = Find(Of Label)(_viewer, "lblImageInfo")
        Log($"ClinicalImageViewer: {info.Text.Replace(vbCrLf, " ")}")
        Await Pause()
        rendered = False
        Find(Of Button)(_viewer, "btnPrevious").PerformClick()
        While Not rendered
            Await Pause(100)
        End While
        Log($"ClinicalImageViewer after Previous: {info.Text.Replace(vbCrLf, " ")}")
        Await Pause()
        ' Two wheel notches in, as the mouse would turn them.
        Click(_viewer, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 300, 300, 240))
        Log("ClinicalImageViewer zoomed in two notches")
        Await Pause()
        Find(Of Button)(_viewer, "btnContrastBrightness").PerformClick()
        Find(Of TrackBar)(_viewer, "trkbarContrast").Value = 40
        Find(Of TrackBar)(_viewer, "trkbarBrightness").Value = 30
        Log("ClinicalImageViewer contrast 40, brightness 30")
        Await Pause(2000)
        _viewer.ResetImage()
        Await Pause()

        ' The report: previewed, then printed to the PDF printer, whose PDF is printed again
        ' through PdfPrinting.
        Dim ds As New DataSet
        Dim pts = Query("SELECT FirstName, LastName, Email, MobilePhone FROM Patients WHERE LastName = @ln ORDER BY FirstName", "@ln", _data.Patient.LastName)
        pts.TableName = "Patients"
        ds.Tables.Add(pts)
        Dim appts = Query("SELECT pa.Date, at.AppointmentName, pa.Status FROM PatientsAppointments pa INNER JOIN AppointmentTypes at ON at.AppointmentTypeID = pa.AppointmentTypeID WHERE pa.PatientID = @p ORDER BY pa.Date", "@p", _data.Patient.PatientID)
        appts.TableName = "Appointments"
        ds.Tables.Add(appts)
        Dim report = Misc.RenderReport("PatientList", ds, Misc.ReportAction.Preview, Nothing, Misc.ReportPreviewMode.Show)
        Log($"Report {report.ReportName} rendered and shown in the preview")
        Await Pause(2500)
        ' Lists the PDFs that already exist before printing, so the new file can be found by set
        ' difference.
        Dim before = If(_pdfFolder Is Nothing, {}, IO.Directory.GetFiles(_pdfFolder, "*.pdf"))
        Misc.RenderReport("PatientList", ds, Misc.ReportAction.Print, New PrinterSettings With {.PrinterName = "PDF"}, showSplash:=False)
        Log("Report printed to the PDF printer")
        If _pdfFolder IsNot Nothing Then
            Dim printed As String = Nothing
            ' Polls up to 60 times, 500 ms apart, so the wait lasts at most about 30 seconds.
            For i = 1 To 60
                printed = IO.Directory.GetFiles(_pdfFolder, "*.pdf").Except(before).FirstOrDefault()
                If printed IsNot Nothing Then Exit For
                Await Pause(500)
            Next
            If printed Is Nothing Then
                Log($"No PDF appeared in {_pdfFolder}")
            Else
                ' Gives the printer a moment to finish writing before the file is opened.
                Await Pause(1000)
                Log($"The printer wrote {printed}; PdfPrinting prints it again: {PdfPrinting.PrintPdfFile(printed, "PDF")}")
            End If
        End If
        ' ToList copies the list first, because closing a form removes it from OpenForms while the
        ' loop is running.
        For Each f In Application.OpenForms.OfType(Of Misc.CustomPreviewForm)().ToList()
            f.Close()
        Next

        ' PayPal's pre-approval dialog, answered with Email.
        Answer("Ixmenex : Paypal Approval", Sub(f) Find(Of Button)(f, "btnEmail").PerformClick())
        Log($"dlgNewPreApproval returned: {New PayPal.dlgNewPreApproval().GetSelection()}")
        Log("Done.")
    End Function

    ''' <summary>Raises a mouse event on the control, as X would deliver it.</summary>
    Private Shared Sub Click(c As Control, onEvent As String, e As MouseEventArgs)
        GetType(Control).GetMethod(onEvent, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {e})
    End Sub

    Private Shared Function FindTextBox(c As Control) As TextBox
        ' First throws if the tree holds no text box.
        Return GetAll(c).OfType(Of TextBox)().First()
    End Function

    Private Shared Function FindListBox(c As Control) As ListBox
        Return GetAll(c).OfType(Of ListBox)().First()
    End Function

    Private Shared Function GetAll(c As Control) As IEnumerable(Of Control)
        Return Misc.GetControlTree(c)
    End Function
End Class
