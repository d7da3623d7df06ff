Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports DAL

''' <summary>
''' Contains all public methods in TalveFen namespace
''' </summary>
''' <remarks></remarks>
Public Module Misc
    Public Const EmptyMarker As String = "--"
    Public Class DgvCellInfo(Of T)
        Public Property ColumnIndex As Integer
        Public Property RowIndex As Integer
        Public Property Cell As DataGridViewCell
        Public Property HeaderText As String
        Public Property DataPropertyName As String
        Public Property Column As DataGridViewColumn
        Public Property Item As T
        Public Property Dgv As DataGridView
        Public Sub SelectRow()
            Dim row As DataGridViewRow = Dgv.Rows(RowIndex)
            ' Making the first visible cell current moves the grid's selection to the row.
            Dgv.CurrentCell = row.Cells(If(Dgv.Columns.GetFirstColumn(DataGridViewElementStates.Visible)?.Index, 0))
        End Sub
    End Class

    ''' <summary>
    ''' Draws a listbox item, highlighting it when the given field is true.
    ''' </summary>
    Public Sub HighlightRowsInListbox(e As DrawItemEventArgs, lb As ListBox, highlightIfTrueField As String, Optional myHighlightColor As Brush = Nothing)
        Try
            If e.Index = -1 Then Exit Sub
            Dim item = lb.Items(e.Index)
            If item Is Nothing Then Exit Sub
            Dim highlight As Boolean
            Dim txt As String
            ' Items are matched by type name. A DataRowView is read by column. Any other item is
            ' read by property through CallByName, and its field must be Boolean and its display
            ' member a String.
            If item.GetType.Name = "DataRowView" Then
                Dim drv As DataRowView = CType(lb.Items(e.Index), DataRowView)
                ' Rows that RowIsInValid rejects are not drawn at all.
                If DatabaseUtils.RowIsInValid(drv.Row) Then Exit Sub
                ' A row already drawn as selected (back colour "Highlight") keeps the selection
                ' colour instead of the highlight.
                highlight = Clean.CleanBoolean(drv(highlightIfTrueField), False) AndAlso e.BackColor.Name <> "Highlight"
                txt = Clean.CleanString(drv(lb.DisplayMember))
            Else
                highlight = DirectCast(CallByName(item, highlightIfTrueField, CallType.Get), Boolean)
                txt = DirectCast(CallByName(item, lb.DisplayMember, CallType.Get), String)
            End If

            If highlight Then
                e.Graphics.FillRectangle(If(myHighlightColor, Brushes.LightGray), e.Bounds)
            Else
                Using backBrush As New SolidBrush(e.BackColor)
                    e.Graphics.FillRectangle(backBrush, e.Bounds)
                End Using
            End If
            Using foreBrush As New SolidBrush(e.ForeColor)
                e.Graphics.DrawString(txt, e.Font, foreBrush, e.Bounds.Location)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Selects the combobox item whose field matches the value.
    ''' </summary>
    Public Sub SelectCboItem(cbo As ComboBox, field As String, value As Object)
        If value Is Nothing Then Exit Sub
        Try
            For n = 0 To cbo.Items.Count - 1
                Dim item = cbo.Items(n)
                Dim itemVal As String
                Select Case item.GetType.Name
                    Case "DataRowView"
                        itemVal = item(field).ToString
                    Case Else
                        itemVal = CallByName(item, field, CallType.Get).ToString
                End Select
                ' Items are compared by string form, and the first match is selected. A Nothing
                ' value selects nothing.
                If itemVal = value.ToString Then
                    cbo.SelectedIndex = n
                    Exit Sub
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Selects the combobox item whose text matches the value.
    ''' </summary>
    Public Sub SelectCboItem(cbo As ComboBox, value As String)
        For n = 0 To cbo.Items.Count - 1
            ' The first item whose ToString equals value is selected. With no match the selection
            ' is unchanged.
            If cbo.Items(n).ToString = value Then
                cbo.SelectedIndex = n
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Centres the child control within the parent control.
    ''' </summary>
    ''' <param name="ctrlChild">The child Control</param>
    ''' <param name="ctrlParent">The parent form</param>
    ''' <remarks></remarks>
    Public Sub CentreControlInControl(ctrlChild As Control, ctrlParent As Control)
        ' The division gives a Double, which is rounded to Integer for the Point. For example,
        ' (200 - 50) / 2 = 75. A child larger than the parent gets a negative offset.
        Dim center = New Point((ctrlParent.Width - ctrlChild.Width) / 2,
                               (ctrlParent.Height - ctrlChild.Height) / 2)
        ctrlChild.Location = center
    End Sub

    ''' <summary>
    ''' Sets pb.Visible=true and Value=0
    ''' </summary>
    ''' <param name="pb"></param>
    ''' <remarks></remarks>
    Public Sub InitProgressBar(pb As ProgressBar)
        With pb
            .Visible = True
            .Value = 0
        End With
    End Sub

    Public Function GetDefaultMessageBox(title As String) As Func(Of String, MsgBoxStyle, MsgBoxResult)
        Return Function(msg, mbs) MsgBox(msg, mbs, $"Ixmenex : {title}")
    End Function

    Public Sub CloseOnEsc(frm As Form, keyData As Keys)
        If keyData = Keys.Escape Then frm.Close()
    End Sub

    Public Sub CloseAndDispose(frm As Form)
        If frm Is Nothing OrElse frm.IsDisposed Then Exit Sub
        ' Close is only called when a handle exists. Dispose runs either way.
        If frm.IsHandleCreated Then frm.Close()
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' Enables ctrls according to the value of enable parameter
    ''' </summary>
    ''' <param name="ctrl"></param>
    ''' <param name="state"></param>
    Public Sub EnableCtrls(ctrl As Control, Optional state As Boolean = True)
        EnableCtrls(New List(Of Control) From {ctrl}, state)
    End Sub

    Public Sub EnableCtrls(state As Boolean, ParamArray ctrls() As Control)
        EnableCtrls(ctrls.ToList, state)
    End Sub

    Public Sub EnableCtrls(ctrls As List(Of Control), Optional state As Boolean = True)
        ' Null entries are skipped. The value is only set when it differs, so controls already in
        ' that state raise no EnabledChanged.
        ctrls.ForEach(Sub(ctrl) If ctrl IsNot Nothing AndAlso ctrl.Enabled <> state Then ctrl.Enabled = state)
    End Sub
    Public Sub ShowCtrls(ctrl As Control, state As Boolean)
        Dim ctrls As New List(Of Control) From {ctrl}
        ShowCtrls(ctrls, state)
    End Sub

    Public Sub ShowCtrls(state As Boolean, ParamArray ctrls() As Control)
        ShowCtrls(ctrls.ToList(), state)
    End Sub

    ''' <summary>
    ''' Shows ctrls according to the value of enable parameter
    ''' </summary>
    ''' <param name="state"></param>
    Public Sub ShowCtrls(ctrls As List(Of Control), state As Boolean)
        ' The value is only set when it differs, so VisibleChanged is raised only for real
        ' changes.
        ctrls.ForEach(Sub(ctrl As Control) If ctrl.Visible <> state Then ctrl.Visible = state)
    End Sub

    Public Sub EnableDataGridViewDoubleBuffer(dgv As DataGridView, setting As Boolean)
        Dim dgvType = dgv.GetType()
        Dim pi = dgvType.GetProperty("DoubleBuffered",
                                 BindingFlags.Instance Or BindingFlags.NonPublic)
        ' DoubleBuffered is not public on DataGridView, so it is set through reflection.
        pi.SetValue(dgv, setting, Nothing)
    End Sub

    Public Function InfoFromDataGridViewEvent(Of T)(sender As Object, e As DataGridViewCellEventArgs) As DgvCellInfo(Of T)
        If e Is Nothing Then Return Nothing
        Return InfoFromDataGridViewEvent(Of T)(sender, e.RowIndex, e.ColumnIndex)
    End Function

    Public Function InfoFromDataGridViewEvent(Of T)(sender As Object, e As DataGridViewCellFormattingEventArgs) As DgvCellInfo(Of T)
        If e Is Nothing Then Return Nothing
        Return InfoFromDataGridViewEvent(Of T)(sender, e.RowIndex, e.ColumnIndex)
    End Function

    Public Function InfoFromDataGridViewEvent(Of T)(dgv As DataGridView, e As MouseEventArgs) As DgvCellInfo(Of T)
        If e Is Nothing Then Return Nothing
        Return InfoFromDataGridViewEvent(Of T)(dgv, e.Location)
    End Function

    Public Function InfoFromDataGridViewEvent(Of T)(sender As Object, rowIndex As Integer, columnIndex As Integer) As DgvCellInfo(Of T)
        Dim dgv As DataGridView = CType(sender, DataGridView)
        Return InfoFromDataGridViewEvent(Of T)(dgv, rowIndex, columnIndex)
    End Function

    Private Function InfoFromDataGridViewEvent(Of T)(sender As Object, clickedPoint As Point) As DgvCellInfo(Of T)
        Dim dgv As DataGridView = CType(sender, DataGridView)
        ' HitTest gives -1 for the row or column when the point is outside the cells, and that
        ' falls into the Nothing or -1 cases below.
        Dim hit = dgv.HitTest(clickedPoint.X, clickedPoint.Y)
        Return InfoFromDataGridViewEvent(Of T)(dgv, hit.RowIndex, hit.ColumnIndex)
    End Function

    ''' <summary>
    ''' Returns Nothing for the header row (-1), for a row index past the end, and for a row with no
    ''' bound item. A column index past the last column becomes -1, which leaves Column and Cell
    ''' empty and HeaderText and DataPropertyName as "".
    ''' </summary>
    Private Function InfoFromDataGridViewEvent(Of T)(dgv As DataGridView, rowIndex As Integer, columnIndex As Integer) As DgvCellInfo(Of T)
        ' Rows.Count includes the new-row placeholder when adding is allowed. That row has no
        ' bound item, so the check further down returns Nothing for it.
        If rowIndex = -1 OrElse rowIndex > dgv.Rows.Count - 1 Then Return Nothing
        Dim info As New DgvCellInfo(Of T)
        With info
            .Dgv = dgv
            .RowIndex = rowIndex
            .ColumnIndex = If(columnIndex > dgv.ColumnCount - 1, -1, columnIndex)
            .Column = If(.ColumnIndex = -1, Nothing, dgv.Columns(.ColumnIndex))
            .HeaderText = If(.Column Is Nothing, "", .Column.HeaderText)
            .DataPropertyName = If(.Column Is Nothing, "", .Column.DataPropertyName)
            .Cell = If(.Column Is Nothing, Nothing, dgv.Rows(.RowIndex).Cells(.ColumnIndex))
            Dim item = dgv.Rows(rowIndex).DataBoundItem
            If item Is Nothing Then Return Nothing
            ' A DataRowView is unwrapped to its DataRow unless T is DataRowView itself. If T
            ' matches neither, the DirectCast throws.
            Dim obj = If(item.GetType.Name = "DataRowView" AndAlso GetType(T).Name <> "DataRowView", item.row, item)
            .Item = DirectCast(obj, T)
        End With
        Return If(info.Item Is Nothing, Nothing, info)
    End Function

    Public Function GetListOfTables(ds As DataSet, ParamArray tableNames() As String) As List(Of Object)
        ' A missing table name yields a Nothing entry, which EndEdit skips.
        Return tableNames.Select(Function(tn) CObj(ds.Tables(tn))).ToList()
    End Function

    Public Sub EndAllEdits(tablesOrVuesOrBs As List(Of Object), bc As BindingContext)
        If tablesOrVuesOrBs Is Nothing Then Exit Sub
        tablesOrVuesOrBs.ForEach(Sub(obj) EndEdit(obj, bc))
    End Sub

    Public Sub EndAllEdits(bc As BindingContext, ParamArray tablesOrVuesOrBs() As Object)
        If tablesOrVuesOrBs Is Nothing Then Exit Sub
        For Each obj In tablesOrVuesOrBs
            EndEdit(obj, bc)
        Next
    End Sub


    Public Sub EndEdit(tableOrVueOrBs As Object, Optional bc As BindingContext = Nothing)
        If tableOrVueOrBs Is Nothing Then Exit Sub

        ' Dispatch is on the exact type name, so a derived type with another name is not ended.
        Select Case tableOrVueOrBs.GetType.Name
            Case "DataView", "DataTable", "DataTableWithAdapter"
                If bc Is Nothing Then Exit Sub
                ' Tables and views have no EndEdit of their own. Their pending edit is ended
                ' through the CurrencyManager that bc holds for them, so bc is required.
                Dim cm = bc(tableOrVueOrBs)
                If cm Is Nothing Then Exit Sub
                cm.EndCurrentEdit()
            Case "BindingSource"
                Dim bs As BindingSource = tableOrVueOrBs
                bs.EndEdit()
        End Select
    End Sub

    ''' <summary>
    ''' Shows the processing picturebox over the control, or removes it.
    ''' </summary>
    ''' <param name="ctrl">the control to use</param>
    ''' <param name="state">true or false</param>
    ''' <remarks>Very useful inside upateui routines</remarks>
    Public Sub SetAsProcessing(ctrl As Control, Optional state As Boolean = True)
        ' The fixed name is how later calls find the picture box again. Find searches all nested
        ' controls.
        Dim ctrlName = "pbProcessing789"
        Dim pb = ctrl.Controls.Find(ctrlName, True)

        If state AndAlso pb.Length = 0 Then
            ' create it the first time
            Dim pb2 = New PictureBox With {
                .Width = ctrl.Width,
                .Height = ctrl.Height,
                .Image = My.Resources.processing,
                .SizeMode = PictureBoxSizeMode.CenterImage,
                .Name = ctrlName
            }

            ctrl.Controls.Add(pb2)
            ' The picture box is sized to ctrl when it is created and is brought in front of
            ' ctrl's other children.
            pb2.BringToFront()
        ElseIf Not state Then
            For Each ctrl2 In pb
                Dim img = TryCast(ctrl2, PictureBox)?.Image
                ctrl2.Visible = False
                ctrl.Controls.Remove(ctrl2)
                ctrl2.Dispose()
                img?.Dispose()
            Next
        End If
    End Sub

    Public Sub BringToFrontAfterDelay(frm As Form)
        If frm Is Nothing Then Exit Sub
        ' The half-second delay lets whatever has just taken focus finish before the form is
        ' activated.
        ActionAfterDelay(Sub() MyBringToFront(frm), 500)
    End Sub

    Public Sub MyBringToFront(frm As Form)
        ' This quits early for a form that is gone or going, and the same check is made again
        ' inside InvokeSub.
        If frm Is Nothing OrElse frm.IsDisposed OrElse frm.Disposing Then Exit Sub
        InvokeSub(frm, Sub()
                           With frm
                               If .WindowState = FormWindowState.Minimized Then .WindowState = FormWindowState.Normal
                               .Activate()
                               .BringToFront()
                           End With
                       End Sub)
    End Sub

    <Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True)>
    Public Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns a new enabled timer with the given interval.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NewTimer(ByVal interval As TimeSpan) As Timer
        ' The interval goes to the timer in whole milliseconds. For example, 1.5 s gives 1500. A
        ' Windows Forms timer rejects anything below 1.
        Return New Timer With {.Interval = CInt(interval.TotalMilliseconds), .Enabled = True}
    End Function

    Public Enum ReportAction
        Design
        Deliver
        Preview
        Print
        RenderOnly
    End Enum
    Public Enum ReportPreviewMode
        DoNotShow
        Show
        ShowDialog
    End Enum

    ''' <summary>
    ''' The subs use the stimul report builder to create and load the report and then
    ''' run the specified report action on it : show it, print it, design it.
    ''' </summary>
    ''' <param name="reportFile"></param>
    ''' <param name="ds"></param>
    ''' <param name="action"></param>
    ''' <remarks></remarks>
    Public Function RenderReport(reportFile As String, ds As DataSet, action As ReportAction, ps As PrinterSettings, Optional showReport As ReportPreviewMode = ReportPreviewMode.Show, Optional showSplash As Boolean = True, Optional showProgress As Boolean = True) As Stimulsoft.Report.StiReport
        Dim showPreview = Sub(rpt As Stimulsoft.Report.StiReport, showDialog As Boolean)
                       Dim f As New CustomPreviewForm(rpt)
                       If showDialog Then
                           f.ShowDialog()
                           f.Dispose()
                       Else
                           f.Show()
                       End If
                   End Sub


        reportFile = GetReportFileName(reportFile)
        If Not File.Exists(reportFile) Then
            RaldaRix.OkoMsg($"Report file missing:{vbCrLf}{reportFile}")
            Return Nothing
        End If

        If showSplash Then Splash.SplashShow("Preparing Report...")
        Dim report As New Stimulsoft.Report.StiReport
        With report
            .RegData(ds)
            .Load(reportFile)
        End With
        Select Case action
            Case ReportAction.Design
                ' The splash is hidden before the designer opens so it does not sit over it.
                Splash.SplashHide()
                ' The designer is modal. A later write time after it closes means the file was
                ' saved there, and only then are the changes copied on.
                Dim dt1 = File.GetLastWriteTime(reportFile)
                report.Design()
                Dim dt2 = File.GetLastWriteTime(reportFile)
                If dt1 < dt2 Then SaveReportChanges(reportFile)
            Case ReportAction.Preview
                report.Render(showProgress)

                Select Case showReport
                    ' With DoNotShow the rendered report is only returned. The caller decides what
                    ' to do with it.
                    Case ReportPreviewMode.DoNotShow ' takes care of itself

                    Case ReportPreviewMode.Show
                        showPreview(report, False)
                    Case ReportPreviewMode.ShowDialog
                        showPreview(report, True)
                End Select

            Case ReportAction.Print
                report.Render(showProgress)
                ' ps is used only by Print, so the other actions can be given Nothing.
                ps.Copies = 1 ' may not be required but cheap at twice the price
                report.Print(False, ps)
            ' Deliver and RenderOnly both land here and only render.
            Case Else ' just render the report, no actions 
                report.Render(showProgress)
        End Select
        Splash.SplashHide()
        Return report
    End Function

    Public Function GetReportFileName(reportFile As String) As String
        ' Rooted paths are used as they are. Other names resolve under the base reports directory,
        ' so "Invoice" becomes "Invoice.mrt" there.
        If Path.IsPathRooted(reportFile) Then Return reportFile
        ' default to the basic reports location
        Dim filename = If(reportFile.Contains(".mrt"),
                       reportFile,
                       $"{reportFile}.mrt")
        Return FileUtils.GetSpecialDir(FileUtils.SpecialDirs.Reports, filename)
    End Function
    ''' <summary>
    ''' When run from the base reports dir, assume that we are running on the software developer's machine, so 
    ''' any changes to the report need to be backed up.  Do a simple copy of the file to the common reports depot.
    ''' </summary>
    ''' <param name="reportFile"></param>
    ''' <remarks></remarks>
    Private Sub SaveReportChanges(reportFile As String)
        ' Each iteration goes to the parent. Starting from the file, 5 iterations give the
        ' directory four levels above the file's folder. For X\p\q\r\s\t\f.mrt that is X\p.
        Dim MoveUpDirectory = Function(filename As String, iterations As Integer) As String
                                  Dim dir = filename
                                  For n = 0 To iterations - 1
                                      dir = Directory.GetParent(dir).FullName
                                  Next
                                  Return dir
                              End Function

        Dim SimpleCopy = Sub(src As String, dest As String)
                             ' A read-only destination would make File.Copy fail, so its attribute
                             ' is reset first.
                             If File.Exists(dest) AndAlso (File.GetAttributes(dest) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then File.SetAttributes(dest, FileAttributes.Normal)
                             File.Copy(src, dest, True)
                         End Sub

        Try
            ' A file already under the common reports directory is never copied onto itself.
            If Not reportFile.Contains(FileUtils.GetSpecialDir(FileUtils.SpecialDirs.CommonReports)) Then
                ' if we are running from the DEV location then copy the report file to the live location
                Dim prjectDir = MoveUpDirectory(reportFile, 5)
                Dim newFileName = Path.Combine(prjectDir,
                                   "Ixmenex.Reports",
                                   "Reports",
                                   Path.GetFileName(reportFile))

                SimpleCopy(reportFile, newFileName)
            End If

        Catch ex As Exception
            RaldaRix.OkoMsg(ex, , "Error saving report", MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub InvokeSub(src As Control, a As Action)
        If src Is Nothing OrElse src.Disposing OrElse src.IsDisposed Then Exit Sub
        ' BeginInvoke is asynchronous: the caller does not wait, and the action runs later on the
        ' control's thread. On the control's own thread the action runs at once and synchronously.
        If src.InvokeRequired Then
            Try
                ' A failure to post, for example a control with no handle, is caught and dropped.
                ' The action is then never run.
                src.BeginInvoke(New MethodInvoker(Sub() a()))
            Catch ex As Exception
                Dim msg = ex.Message
            End Try
        Else
            a()
        End If
    End Sub

    Public Function InvokeFunc(Of T)(src As Control, f As Func(Of T)) As T
        ' For a missing or disposed control the default of T is returned without calling f.
        If src Is Nothing OrElse src.Disposing OrElse src.IsDisposed Then Return Nothing
        If src.InvokeRequired Then
            Try
                ' Invoke blocks until f has run on the UI thread. Any failure gives the default of
                ' T.
                Return CType(src.Invoke(f), T)
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return f()
        End If
    End Function

    Public Function DeBounceWrapWithInvoke(src As Control, a As Action, Optional delay As Integer = 200) As Action
        ' Each call that comes through the debounce goes through InvokeSub, so it lands on src's
        ' thread or is dropped if src is gone.
        Return Retries.Debounce(Sub() InvokeSub(src, a), delay)
    End Function

    Public Function DeBounceWrap(a As Action, Optional delay As Integer = 200) As Action
        Return Retries.Debounce(a, delay)
    End Function

    Public Class CustomPreviewForm
        Inherits Form
        Public Sub New(report As Stimulsoft.Report.StiReport)
            Text = "Report Preview"
            PositionSl.A4ToRight(Me)

            Dim rpv As New Stimulsoft.Report.Render.StiPreviewControl With {
                .Dock = DockStyle.Fill,
                .Report = report
            }
            Controls.Add(rpv)
        End Sub
        ' close the preview on Esc
        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
            CloseOnEsc(Me, keyData)
            ' The key is still passed on to the base handler after Esc is checked.
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function
    End Class

    ''' <summary>
    ''' Sticks a new BindingSource around a list of T.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateBindingSource(Of T)(data As List(Of T)) As BindingSource
        ' BindingList wraps the given list rather than copying it, so adds and removes through the
        ' source change data.
        Dim bindingList = New BindingList(Of T)(data)
        Return New BindingSource(bindingList, Nothing)
    End Function

    ''' <summary>
    ''' Gets the currently selected Poco of type T from the Bs else nothing. Casts the result as a T.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="bs"></param>
    ''' <returns></returns>
    Public Function GetCurrentOfBs(Of T)(bs As BindingSource) As T
        If bs Is Nothing OrElse bs.Position = -1 OrElse bs.Current Is Nothing Then Return Nothing
        Return DirectCast(bs.Current, T)
    End Function

    ''' <summary>
    ''' Exception-safe method for returning a Strongly-Typed T from the currently selected DataRowView.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="bs">A source BindingSource.</param>
    ''' <returns>The strongly-typed DataRow.</returns>
    Public Function GetCurrentOfBsAsDr(Of T)(bs As BindingSource) As T
        Try
            ' check the source
            If bs Is Nothing Then Return Nothing
            If bs.Position = -1 Then Return Nothing

            ' try to create the drv
            Dim odrv = bs.Current
            If odrv Is Nothing Then Return Nothing

            ' now create and extract a DataRow
            Dim drvRect As DataRowView = CType(odrv, DataRowView)
            Dim drvDr As DataRow = drvRect.Row

            ' now return it as a T
            Dim box = CObj(drvDr)
            ' A DataRow that is not a T makes the DirectCast throw. The error is logged and
            ' Nothing is returned.
            Return DirectCast(box, T)
        Catch ex As Exception
            Logging.ReportError("Misc - GetCurrentOfBsAsDr(Of T)", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Get the DataRow of the currently selected DataRowView of the BindingSource bs, else nothing.
    ''' </summary>
    Public Function GetCurrentOfBsAsDr(bs As BindingSource) As DataRow
        If bs Is Nothing Then Return Nothing
        If bs.Position = -1 OrElse bs.Current Is Nothing Then Return Nothing
        ' The current item must be a DataRowView, or the cast throws.
        Return CType(bs.Current, DataRowView).Row
    End Function

    ''' <summary>
    ''' Get the currently selected DataRowView of the underlying BindingSource bs.
    ''' If an error occurs, return nothing.
    ''' </summary>
    ''' <param name="bs">The BindingSource to query.</param>
    ''' <returns>Selected Record, or Nothing</returns>
    Public Function GetCurrentOfBs(bs As BindingSource) As DataRowView
        ' get anchor
        If bs Is Nothing Then Return Nothing

        ' check if valid
        If bs.Position = -1 OrElse bs.Current Is Nothing Then Return Nothing

        ' return result
        Return CType(bs.Current, DataRowView)
    End Function

    Public Function GetCurrentOfVue(vue As DataView, bc As BindingContext) As DataRowView
        If vue Is Nothing OrElse bc Is Nothing Then Return Nothing
        Dim cm As CurrencyManager = CType(bc(vue), CurrencyManager)
        If cm.Position = -1 Then Return Nothing
        ' Pending edits are committed before the row is read, so the caller sees the edited
        ' values.
        cm.EndCurrentEdit()
        Return vue(cm.Position)
    End Function

    ''' <summary>
    ''' Select current item of the data view based on a given value for a given field.
    ''' </summary>
    ''' <param name="cm"></param>
    ''' <param name="field"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Public Function SelectDataViewItem(cm As CurrencyManager, field As String, value As Object) As Boolean
        Dim vue As DataView = CType(cm.List, DataView)
        For n = 0 To vue.Count - 1
            Dim dr As DataRow = vue(n).Row
            If DatabaseUtils.RowIsInValid(dr) Then Continue For
            ' Values are compared as strings, and the first valid match wins. value must not be
            ' Nothing.
            If vue(n)(field).ToString = value.ToString Then
                cm.Position = n
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' if item not next - then just select this item instead - ie don't move anywhere.
    ''' </summary>
    ''' <param name="cm">Currencymanager currently selected</param>
    ''' <param name="field">field to search for</param>
    ''' <param name="value">value to match</param>
    ''' <returns></returns>
    Public Function SelectNextDataViewItem(ByVal cm As CurrencyManager,
                             ByVal field As String,
                             ByVal value As Object) As Boolean

        Dim vue As DataView = CType(cm.List, DataView)
        ' The loop stops one row short because the last row has no next row. For example, a match
        ' at 3 moves Position to 4.
        For n = 0 To vue.Count - 2
            Dim dr As DataRow = vue(n).Row
            If DatabaseUtils.RowIsInValid(dr) Then Continue For
            If vue(n)(field).ToString = value.ToString Then
                cm.Position = n + 1
                Return True
            End If
        Next
        ' With no match that has a following row, the matching row itself is selected, or False is
        ' returned if there is none.
        Return SelectDataViewItem(cm, field, value)
    End Function

    ''' <summary>
    ''' Find the dr in the view - uses a binarysearch
    ''' Provided that the view is sorted on the unique index field (normal situation)
    ''' then use it to find the row in the view and convert it to a dr by using the
    ''' row property of the drv.
    ''' </summary>
    ''' <param name="vue"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks>Avoids repetitive coding for a simple function</remarks>
    Public Function GetDrFromVue(vue As DataView, value As Object) As DataRow
        Dim pos As Integer
        ' Find searches on the view's Sort key, so the view must be sorted on the key that value
        ' belongs to.
        pos = vue.Find(value)
        If pos = -1 Then Return Nothing

        Dim dr = vue(pos).Row
        If DatabaseUtils.RowIsInValid(dr) Then Return Nothing

        Return dr
    End Function

    ''' <summary>
    ''' Selects an item in the bs based on value found in field in the underlying list for a particular poco item. 
    ''' </summary>
    ''' <param name="bs">BindingSource</param>
    ''' <param name="field">Name of field to find.</param>
    ''' <param name="value">Value to search for in the search field.</param>
    ''' <returns>True or false, according as we select an item or not.</returns>
    Public Function SelectBindingSourceItem(bs As BindingSource, field As String, value As Object) As Boolean
        If bs Is Nothing Then Return False
        For n = 0 To bs.Count - 1
            Dim oo = bs(n)
            Dim targetType As String = oo.GetType.Name
            ' get the fldname from the underlying row
            Dim thisVal As String
            Select Case targetType
                Case "DataRow"
                    If DatabaseUtils.RowIsInValid(CType(oo, DataRow)) Then Continue For
                    thisVal = Clean.CleanString(oo(field))
                Case "DataRowView"
                    If DatabaseUtils.DrvIsInValid(CType(oo, DataRowView)) Then Continue For
                    thisVal = Clean.CleanString(oo(field))
                Case Else
                    thisVal = Clean.CleanString(CallByName(oo, field, CallType.Get))
            End Select

            ' compare with the input value
            If thisVal = Clean.CleanString(value) Then
                ' if found make this the current row in the bs
                bs.Position = n
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Selects the given item in the bs.
    ''' </summary>
    Public Sub SelectBindingSourceItem(Of T As Class)(bs As BindingSource, item As T)
        For n = 0 To bs.Count - 1
            Dim oo = bs(n)
            ' This is a reference comparison. An equal but separate object is not selected.
            If oo Is item Then
                bs.Position = n
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scrolls the textbox to the end and gives it the focus.
    ''' </summary>
    ''' <param name="txtBox"></param>
    ''' <remarks></remarks>
    Public Sub ScrollToEnd(txtBox As TextBox)
        If txtBox Is Nothing Then Exit Sub

        With txtBox
            .SelectionStart = .Text.Length
            ' The selection is collapsed at the end, so ScrollToCaret scrolls there without
            ' selecting text.
            .SelectionLength = 0
            .ScrollToCaret()
            .Focus()
        End With
    End Sub

    ''' <summary>
    ''' Scrolls the richtextbox to the end.
    ''' </summary>
    ''' <param name="rtb"></param>
    ''' <remarks></remarks> 
    Public Sub ScrollToEnd(rtb As RichTextBox)
        If rtb Is Nothing Then Exit Sub

        With rtb
            .SelectionStart = .Text.Length
            .ScrollToCaret()
        End With
    End Sub

    ''' <summary>
    ''' This destroys the image it is replacing
    ''' </summary>
    ''' <param name="c"></param>
    ''' <remarks></remarks>
    Public Sub SetToolStripLabelBackgroundColor(tsl As ToolStripLabel, c As Color)
        If tsl Is Nothing Then Exit Sub
        With tsl
            .BackgroundImageLayout = ImageLayout.Stretch
            Dim b As Image = .BackgroundImage
            ' The new 1x1 bitmap is set before the old image is disposed, so the label never holds
            ' a disposed image. Stretch layout fills the label with the single pixel.
            .BackgroundImage = New Bitmap(1, 1)
            If Not b Is Nothing Then b.Dispose()
            Using gr As Graphics = Graphics.FromImage(.BackgroundImage)
                gr.Clear(c)
            End Using
        End With
    End Sub

    Public Function IsShiftDown() As Boolean
        ' The flag is masked, so other modifiers held at the same time do not matter.
        Return (Control.ModifierKeys And Keys.Shift) = Keys.Shift
    End Function

    Public Function IsCtrlDown() As Boolean
        Return (Control.ModifierKeys And Keys.Control) = Keys.Control
    End Function

    Public NotInheritable Class TeardownSnapshot
        Friend ReadOnly Root As Control
        Friend ReadOnly Controls As List(Of Control)
        Friend ReadOnly Components As New List(Of Component)
        Friend Sub New(root As Control, controls As List(Of Control))
            Me.Root = root
            Me.Controls = controls
        End Sub
    End Class

    ''' <summary>
    ''' This private framework method is looked up once. It can be Nothing, and ReleaseFontHandles
    ''' then logs a MissingMethodException instead of invoking it.
    ''' </summary>
    Private ReadOnly DisposeFontHandleMethod As MethodInfo =
        GetType(Control).GetMethod("DisposeFontHandle", BindingFlags.Instance Or BindingFlags.NonPublic)

    ' Component.events lives on Component, not Control - and it is private there, hence
    ' the explicit GetField.
    Private ReadOnly ComponentEventsField As FieldInfo =
        GetType(Component).GetField("events", BindingFlags.Instance Or BindingFlags.NonPublic)

    Private ReadOnly EventFieldsByType As New Dictionary(Of Type, List(Of FieldInfo))

    ''' <summary>
    ''' Disposes each item in the way suited to its type.
    ''' </summary>
    Public Sub DisposeAll(ParamArray oo() As IDisposable)
        ' Timers, controls and binding sources each go to their own teardown. Everything else gets
        ' a plain Dispose, and errors are logged.
        For Each d In oo
            If d Is Nothing Then Continue For
            Select Case True
                Case TypeOf d Is Timer
                    DisposeTimer(CType(d, Timer))
                Case TypeOf d Is Control
                    DisposeControl(CType(d, Control))
                Case TypeOf d Is BindingSource
                    DisposeBs(CType(d, BindingSource))
                Case Else
                    Try
                        d.Dispose()
                        d = Nothing
                    Catch ex As Exception
                        Logging.ReportError("Misc - DisposeAll", ex)
                    End Try
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Clears the reference and disposes what it pointed at.
    ''' </summary>
    Public Sub ReleaseRef(Of T As Class)(ByRef o As T)
        If o Is Nothing Then Exit Sub
        Dim d = TryCast(o, IDisposable)
        ' The caller's reference is cleared before disposal, so it is Nothing even if disposal
        ' fails.
        o = Nothing
        If d IsNot Nothing Then DisposeAll(d)
    End Sub

    Public Sub DetachView(vue As DataView)
        If vue Is Nothing Then Exit Sub
        Try
            Try
                ' A failed reset of the filter or sort is ignored, so the table is still detached.
                vue.RowFilter = ""
                vue.Sort = ""
            Catch
            End Try
            vue.Table = Nothing
        Catch ex As Exception
            Logging.ReportError("Misc - DetachView", ex)
        End Try
    End Sub

    Public Sub ResetData(ByRef ds As DataSet)
        If ds Is Nothing Then Exit Sub
        Dim oldDs = ds
        ' The caller's variable gets the new DataSet before the old one is disposed, so it never
        ' points at a disposed set.
        ds = New DataSet
        Try
            oldDs.Dispose()
        Catch ex As Exception
            Logging.ReportError("Misc - ResetData", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the data bindings and data sources of the control and all its children.
    ''' </summary>
    Public Sub ReleaseBindings(ctl As Control)
        If ctl Is Nothing Then Exit Sub
        Try
            ' Children are released before the control itself. An exception part way through the
            ' child loop skips the remaining children but is logged.
            For Each child As Control In ctl.Controls
                ReleaseBindings(child)
            Next
        Catch ex As Exception
            Logging.ReportError("Misc - ReleaseBindings children", ex)
        End Try

        Try
            If ctl.DataBindings IsNot Nothing AndAlso ctl.DataBindings.Count > 0 Then ctl.DataBindings.Clear()
            Dim lc = TryCast(ctl, ListControl)
            If lc IsNot Nothing AndAlso lc.DataSource IsNot Nothing Then lc.DataSource = Nothing
            Dim dgv = TryCast(ctl, DataGridView)
            If dgv IsNot Nothing AndAlso dgv.DataSource IsNot Nothing Then dgv.DataSource = Nothing
        Catch ex As Exception
            Logging.ReportError("Misc - ReleaseBindings", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the root and every control below it.
    ''' </summary>
    Public Function GetControlTree(root As Control) As List(Of Control)
        ' Iterative depth-first walk with a stack, so deep nesting cannot overflow the call stack.
        ' The root comes first, and siblings come out in reverse order of Controls.
        Dim result As New List(Of Control)
        Dim pending As Stack(Of Control)
        Dim current As Control
        If root Is Nothing Then Return result

        pending = New Stack(Of Control)
        pending.Push(root)
        While pending.Count > 0
            current = pending.Pop()
            result.Add(current)
            For Each child As Control In current.Controls
                pending.Push(child)
            Next
        End While
        Return result
    End Function

    Public Sub ReleaseFontHandles(controls As IEnumerable(Of Control))
        If controls Is Nothing Then Exit Sub
        If DisposeFontHandleMethod Is Nothing Then
            Logging.ReportError("Misc - ReleaseFontHandles", New MissingMethodException("Control", "DisposeFontHandle"))
        Else
            For Each ctrl In controls
                Try
                    DisposeFontHandleMethod.Invoke(ctrl, Nothing)
                Catch ex As Exception
                    Logging.ReportError("Misc - ReleaseFontHandles", ex)
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Walks root and its children, keeping references to every component so a
    ''' Dispose sweep can find them again after they drop out of the container.
    ''' Captured BEFORE container.Dispose(), which destroys the child relationship
    ''' and with it the root's child list.
    ''' </summary>
    Public Function SnapshotForTeardown(root As Control, container As IContainer) As TeardownSnapshot
        ' Take the snapshot before container.Dispose(). Disposing the container breaks the
        ' parent/child links, and controls that are no longer reachable from root would then be
        ' missing from the tree.
        Dim snap As New TeardownSnapshot(root, GetControlTree(root))
        Try
            ' a Component that is not a Control is never seen by GetControlTree
            If container IsNot Nothing Then
                For Each comp As IComponent In container.Components
                    Dim c = TryCast(comp, Component)
                    If c IsNot Nothing Then snap.Components.Add(c)
                Next
            End If
            ' a ToolStrip's items live in DropDownItems, not Control.Controls
            For Each ts In snap.Controls.OfType(Of ToolStrip)().Concat(snap.Components.OfType(Of ToolStrip)()).ToList()
                AddToolStripItems(ts.Items, snap.Components)
            Next
        Catch ex As Exception
            Logging.ReportError("Misc - SnapshotForTeardown", ex)
        End Try

        Return snap
    End Function
    ''' <summary>
    ''' Recurses into every drop-down level. Each item is added before its children, so parents come
    ''' first in the list.
    ''' </summary>
    Private Sub AddToolStripItems(items As ToolStripItemCollection, into As List(Of Component))
        For Each item As ToolStripItem In items
            into.Add(item)
            Dim parent = TryCast(item, ToolStripDropDownItem)
            If parent IsNot Nothing AndAlso parent.HasDropDownItems Then AddToolStripItems(parent.DropDownItems, into)
        Next
    End Sub
    ''' <summary>
    ''' Runs after the snapshot's controls have been disposed: releases their font handles,
    ''' bindings, context menus, tags and event handlers so they no longer hold other objects.
    ''' </summary>
    Public Sub ReleaseAfterDispose(snap As TeardownSnapshot)
        If snap Is Nothing Then Exit Sub

        ReleaseFontHandles(snap.Controls)
        ReleaseUiaPins(snap)
    End Sub

    ''' <summary>
    ''' Runs after disposal. Bindings, context menus, tags and delegate fields are cleared on
    ''' controls that are already disposed, so nothing they referenced stays reachable through them.
    ''' </summary>
    Private Sub ReleaseUiaPins(snap As TeardownSnapshot)
        For Each ctrl In snap.Controls
            ' the root stays the caller's to release
            If ctrl Is snap.Root OrElse Not ctrl.IsDisposed Then Continue For
            Try
                If ctrl.DataBindings.Count > 0 Then ctrl.DataBindings.Clear()
                ctrl.ContextMenuStrip = Nothing
                ctrl.Tag = Nothing
            Catch ex As Exception
                Logging.ReportError("Misc - ReleaseUiaPins control", ex)
            End Try
            DropEventHandlers(ctrl)
        Next

        For Each comp In snap.Components
            Dim ts = TryCast(comp, ToolStripItem)
            ' A ToolStripItem that is still alive keeps its handlers. Every other component in the
            ' snapshot has its handlers dropped.
            If ts IsNot Nothing AndAlso Not ts.IsDisposed Then Continue For
            DropEventHandlers(comp)
        Next
    End Sub

    ''' <summary>
    ''' The shared EventHandlerList in Component.events is disposed and nulled first. Then every
    ''' delegate-typed field chosen by EventFields is set to Nothing. Any failure is logged and the
    ''' rest of the teardown goes on.
    ''' </summary>
    Private Sub DropEventHandlers(comp As Component)
        Try
            If ComponentEventsField IsNot Nothing Then
                Dim eventList = TryCast(ComponentEventsField.GetValue(comp), EventHandlerList)
                If eventList IsNot Nothing Then
                    eventList.Dispose()
                    ComponentEventsField.SetValue(comp, Nothing)
                End If
            End If
            ' The field walk stops at Control for controls and at Component for everything else,
            ' so fields declared on those base types are never nulled here.
            For Each fld In EventFields(comp.GetType(), If(TypeOf comp Is Control, GetType(Control), GetType(Component)))
                fld.SetValue(comp, Nothing)
            Next
        Catch ex As Exception
            Logging.ReportError("Misc - ReleaseUiaPins", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Results are cached per concrete type under a lock, so reflection runs once per type even
    ''' when several threads tear down at once.
    ''' </summary>
    Private Function EventFields(t As Type, stopAt As Type) As List(Of FieldInfo)
        SyncLock EventFieldsByType
            Dim list As List(Of FieldInfo) = Nothing
            If EventFieldsByType.TryGetValue(t, list) Then Return list

            list = New List(Of FieldInfo)
            Dim cur = t
            While cur IsNot Nothing AndAlso cur IsNot stopAt AndAlso cur IsNot GetType(Object)
                ' In the Windows Forms assembly every writable delegate field is taken. Elsewhere
                ' only fields that match an event name are taken, either "X" or "XEvent" for event
                ' X.
                Dim inFx = cur.Assembly Is GetType(Control).Assembly
                Dim raiseNames = cur.GetEvents(BindingFlags.DeclaredOnly Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Select(Function(e) e.Name).ToList()

                For Each fld In cur.GetFields(BindingFlags.DeclaredOnly Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                    ' readonly fields and fields that are not delegates are left alone
                    If fld.IsInitOnly OrElse Not GetType([Delegate]).IsAssignableFrom(fld.FieldType) Then Continue For
                    ' For example, a field "ClickedEvent" qualifies when the same type declares an
                    ' event "Clicked": 5 characters are cut to drop the "Event" suffix.
                    If inFx OrElse raiseNames.Contains(fld.Name) OrElse
                            (fld.Name.EndsWith("Event") AndAlso raiseNames.Contains(fld.Name.Substring(0, fld.Name.Length - 5))) Then list.Add(fld)
                Next
                cur = cur.BaseType
            End While

            EventFieldsByType(t) = list
            Return list
        End SyncLock
    End Function
    Private Sub DisposeBs(bs As BindingSource)
        Try
            If bs Is Nothing Then Exit Sub

            ' The underlying list is disposed first if it is disposable. Sort and filter are then
            ' cleared with change events turned off, so bound controls do not react to the reset.
            Dim l As IList = bs.List
            If l IsNot Nothing AndAlso TypeOf l Is IDisposable Then CType(l, IDisposable).Dispose()
            Try
                bs.RaiseListChangedEvents = False
                bs.Sort = Nothing
                bs.Filter = Nothing
            Catch
            End Try
            bs.DataSource = Nothing
            bs.Dispose()
            bs = Nothing
        Catch ex As ArgumentException When ex.Message.Contains("Sort string")
            ' an invalid sort string - dispose the bs but ignore the error
            Try
                bs.Dispose()
            Catch
            End Try
        Catch ex As Exception
            Logging.ReportError("Misc - DisposeBs", ex)
        End Try
    End Sub
    Private Sub DisposeTimer(tmr As Timer)
        Try
            If tmr Is Nothing Then Exit Sub
            tmr.Stop()
            tmr.Dispose()
            tmr = Nothing
        Catch ex As Exception
            Logging.ReportError("Misc - DisposeTimers", ex)
        End Try
    End Sub
    Private Sub DisposeControl(c As Control)
        Try
            If c Is Nothing Then Exit Sub
            ' A control already being disposed or already disposed is left alone, so calling this
            ' twice does no harm.
            If c.Disposing Then Exit Sub
            If c.IsDisposed Then Exit Sub

            c.Dispose()
            c = Nothing
        Catch ex As InvalidOperationException When ex.Message.Contains("while doing CreateHandle")
            ' this occurs when a control is created but its handle never gets used, then
            ' Closing the window or disposing it throws a small werid error.
            ' The object is still gone, so this can safely be ignored ie no need to log or display
            ' The error message is Possibly language-dependent
        Catch ex As Exception
            Logging.ReportError("Misc - DisposeControl", ex)
        End Try
    End Sub

    Public Sub SafeProcessStart(filename As String)
        Try
            ' Failure to open is shown to the user instead of being thrown.
            Process.Start(filename)
        Catch ex As Exception
            Dim message = $"Unable to open link :({vbCrLf}Link: {filename}"

            RaldaRix.OkoMsg(ex, ,
                                message,
                                MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Correctly adds a new entry onto existing notes, facilitating
    ''' chronological review by sticking the date stamp and user in front of the comments.
    ''' </summary>
    ''' <param name="origText">Current contents of the notes.</param> 
    ''' <param name="currentUserName">The user name as derived from the login credentials.</param>
    ''' <param name="message">The text stuff to add.</param>
    ''' <param name="insertSeparator">Insert a separator, provided that there is already text in
    ''' the note field. Defaults to true.</param>
    ''' <returns></returns>
    Public Function AddToNotes(origText As Object,
                               currentUserName As String,
                               Optional message As String = "",
                               Optional insertSeparator As Boolean = True,
                               Optional maxLength As Integer = 4999) As String
        ' allow to override the max length

        Dim sb As New StringBuilder(Clean.CleanString(origText))

        ' An empty note gets no leading newline and no separator, so the first entry starts at the
        ' top.
        Dim boolEmpty = (sb.Length = 0)

        ' insert newline only if there is already text
        If Not boolEmpty Then sb.AppendLine()

        ' Without the separator the text is appended with no stamp, but it still goes on a new
        ' line when there was text before.
        If insertSeparator Then
            ' insert --- only if there is already text
            If Not boolEmpty Then sb.AppendLine("--------------------------------")
            ' Append the new note
            Dim d As String = DAL.StringProcessing.MyTrim(currentUserName)
            ' The stamp uses Now in the current culture's format, so note text differs between
            ' machines.
            sb.AppendFormat("{0} - {1}: ", Now(), d)
        End If

        sb.Append(message)

        ' append a space because the server still doesn't save correctly
        Return Clean.TrimString(sb.ToString(), maxLength) & " "
    End Function

    ''' <summary>
    ''' Use when actions after immediate use e.g. in click events
    ''' </summary>
    ''' <param name="a"></param>
    Public Sub ActionAfterDelay(a As Action, Optional interval As Integer = 100)
        Dim t As New Timer With {.Interval = interval}
        Dim h As EventHandler = Nothing
        ' The handler stops the timer and unhooks itself after the first tick, so the action runs
        ' once. Ticks arrive on the UI thread, so this must be called from a thread with a message
        ' loop.
        h = New EventHandler(Sub(s, args)
                                 a()
                                 t.Stop()
                                 RemoveHandler t.Tick, h
                             End Sub)
        AddHandler t.Tick, h
        t.Start()
    End Sub

    ''' <summary>
    ''' Get the selected date from the dtp and (if is IsTodate) add 1 day.
    ''' Since the dtp will only have the date info.
    ''' </summary>
    ''' <param name="dtp"></param>
    ''' <returns></returns>
    Public Function GetDtpDate(dtp As DateTimePicker, Optional isToDate As Boolean = False) As Date
        Dim d = dtp.Value.Date
        ' The to-date is moved to the next midnight, so a "< to" filter covers the whole picked
        ' day. Day D becomes D+1 at 00:00.
        Return If(isToDate, d.AddDays(1), d)
    End Function

    ''' <summary>
    ''' Returns the first monospace font that can be created, else a copy of the default font.
    ''' </summary>
    ''' <param name="size"></param>
    ''' <returns></returns>
    Public Function SafeMonoFont(size As Single) As Font
        Dim names = {"Courier New", "Consolas", "Lucida Console"}

        For Each name In names
            Try
                ' The first family whose construction does not throw ArgumentException is
                ' returned.
                Return New Font(name, size)
            Catch ex As ArgumentException
                ' ignore
            End Try
        Next

        ' The system default font is cloned, so the caller can dispose the result like the fonts
        ' made above without touching the shared one.
        Return CType(SystemFonts.DefaultFont.Clone(), Font)
    End Function

End Module
