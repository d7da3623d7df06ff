' Builds a patient context menu with a fixed set of items, then loads patient and appointment
' details on a background worker each time SetPatient is called, and enables items from the
' results. SetPatient copies the current appointment and arrival ids into the worker arguments, so
' SetAppointmentContext must be called first for them to count. Clicks on items wired to TsmiClick
' or ExpertClick become a CtxArgs raised through xContextSelected. The Experts submenu is built
' from the database at construction and rebuilt whenever the shared event service reports an
' ExpertSettings event. Both that subscription and the click handlers are released when the menu
' is disposed.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports DAL
Imports DAL.Models
Imports Udp


Public Class PatientCtxMenu
	Inherits ContextMenuStrip

#Region "Properties"

	''' <summary>
	''' Raised once per click on a wired item; Name carries the item's caption or "Expert".
	''' </summary>
	Public Event xContextSelected(args As CtxArgs)

	''' <summary>
	''' Recorded by SetPatient and copied into every CtxArgs.
	''' </summary>
	Private _patientId As Guid

	''' <summary>
	''' The title label at index 0; SetCmsTitle replaces it rather than editing it.
	''' </summary>
	Private _cmsTitle As ToolStripLabel

	Private _boldTitleFont As Font

	''' <summary>
	''' Kept as fields because their state changes after each load; items added only under
	''' constructor flags stay Nothing otherwise, so later code null-checks them.
	''' </summary>
	Private _tsmiExpert, _tsmiEmail, _tsmiSms, _tsmiMobile,
		_tsmiAppDesc,
		_tsmiRemove, _tsmiMakeFulfilled, _tsmiRollBack, _tsmiRemoveArrival,
		_tsmiReschedule, _tsmiSwap, _tsmiCancel,
		_tsmiRegisterArrival As ToolStripMenuItem

	''' <summary>
	''' Set by SetAppointmentContext; Guid.Empty means no appointment or no arrival.
	''' </summary>
	Private _appointmentId, _arrivalId As Guid

	''' <summary>
	''' Read once here; the mobile number item needs this as well as a non-empty phone.
	''' </summary>
	Private _rendavioSyncConfigured As Boolean

#End Region

	''' <summary>
	''' The first non-null basedOn fixes the font, and later calls reuse it whatever they pass; a
	''' Nothing on the first call returns Nothing and leaves the cache empty.
	''' </summary>
	Private Function BoldTitleFont(basedOn As Font) As Font
		If _boldTitleFont Is Nothing AndAlso basedOn IsNot Nothing _
		Then _boldTitleFont = New Font(basedOn, FontStyle.Bold)
		Return _boldTitleFont
	End Function

	''' <summary>
	''' includeApptNewOnly leaves out Reschedule, Swap and Cancel, so their fields stay Nothing; the
	''' other flags add optional items.
	''' </summary>
	Public Sub New(Optional includeView As Boolean = False,
			Optional includeApptNewOnly As Boolean = False,
			Optional includeMakeFulfilled As Boolean = False,
			Optional includeFollowUp As Boolean = False,
			Optional includeRegisterArrival As Boolean = False)
		MyBase.New()

		' Adds a top-level item wired to TsmiClick; a later AddChildItem on the same item removes
		' that handler, so parents with children raise no selection.
		Dim addTsmi As _
		Func(Of String, String, ToolStripMenuItem) = _
			Function(name As String, text As String) As ToolStripMenuItem
				' .Text optional // defaults to .Name
				If text Is Nothing Then text = name
				Dim tsmi = New ToolStripMenuItem With {.Name = name, .Text = text}
				AddHandler tsmi.Click, AddressOf TsmiClick
				Items.Add(tsmi)
				Return tsmi
			End Function

		Dim addSeparator = Sub() Items.Add(New ToolStripSeparator)
		' The leading separator ends up just below the title label that SetCmsTitle inserts at
		' index 0.
		addSeparator()

		If includeView Then
			addTsmi("View", Nothing)
			addSeparator()
		End If

		Dim tsmiAdmin = addTsmi("Admin", "Admin")
		AddChildItem(tsmiAdmin, "Family")
		AddChildItem(tsmiAdmin, "Program")
		AddChildItem(tsmiAdmin, "Accounts")
		Dim tsmiClinical = addTsmi("Clinical", "Clinical")
		AddChildItem(tsmiClinical, "Documents")
		AddChildItem(tsmiClinical, "History")
		AddChildItem(tsmiClinical, "Examinations")
		AddChildItem(tsmiClinical, "Review")
		Dim tsmiImages = addTsmi("Images", Nothing)
		addSeparator()

		_tsmiExpert = addTsmi("Experts", "Experts")
		InitExpertSubMenu()
		addSeparator()

		Dim tsmiSale = addTsmi("Sale", Nothing)
		addSeparator()

		Dim tsmiAppt = addTsmi("Appointment", "Appointment")
		' Its caption is replaced after each load with the next appointment; it starts disabled as
		' a plain label.
		_tsmiAppDesc = AddChildItem(tsmiAppt, "AppDesc", "No more appointments")
		_tsmiAppDesc.Enabled = False
		AddChildItem(tsmiAppt, "New")
		If Not includeApptNewOnly Then _tsmiReschedule = AddChildItem(tsmiAppt, "Reschedule")
		If Not includeApptNewOnly Then _tsmiSwap = AddChildItem(tsmiAppt, "Swap")
		If Not includeApptNewOnly Then _tsmiCancel = AddChildItem(tsmiAppt, "Cancel")
		If includeRegisterArrival Then _tsmiRegisterArrival = addTsmi("RegisterArrival", "Register Arrival")

		If includeMakeFulfilled Then
			_tsmiRemove = addTsmi("RemoveAppointment", "Remove")
			_tsmiMakeFulfilled = AddChildItem(_tsmiRemove, "MakeFulfilled", "Make Appointment Fulfilled")
			_tsmiRollBack = AddChildItem(_tsmiRemove, "RollBack", "Roll Back")
			_tsmiRemoveArrival = AddChildItem(_tsmiRemove, "RemoveArrival", "Remove Arrival")
		End If

		addSeparator()

		addTsmi("Messages", Nothing)

		Dim tsmiContact = addTsmi("Contact", "Contact")
		_tsmiEmail = AddChildItem(tsmiContact, "Email")
		_tsmiSms = AddChildItem(tsmiContact, "SMS")
		_tsmiMobile = AddChildItem(tsmiContact, "MobileNumber", "No mobile number")

		If includeFollowUp Then addTsmi("Followup", "Follow-up")

		_rendavioSyncConfigured = DAL.DatabaseUtils.RendavioSyncConfigured()

		' The shared service holds a reference to this menu until the Disposed handler removes it.
		AddHandler SlEventsService.SharedSlEventsService.SlEventReceived, AddressOf ProcessReceivedSlEvent
	End Sub

	''' <summary>
	''' InitExpertSubMenu runs its query on whatever thread raises the event; only the menu changes
	''' are marshalled through InvokeSub.
	''' </summary>
	Private Sub ProcessReceivedSlEvent(args As SlEventArgs)
		Select Case args.Command
			Case SlEventTypes.ExpertSettings
				' rebuild Experts submenu
				InitExpertSubMenu()
		End Select
	End Sub

	''' <summary>
	''' Name keeps the key (the expert id for expert items) and Text the caption, defaulting to
	''' itemName; ExpertClick later parses Name as a guid. Removing TsmiClick from a parent that
	''' lacks it does nothing.
	''' </summary>
	Private Function AddChildItem(parentItem As ToolStripMenuItem, itemName As String,
			Optional itemText As String = Nothing,
			Optional isExpertItem As Boolean = False) _
		As ToolStripMenuItem
		If itemText Is Nothing Then itemText = itemName
		Dim tsmi As New ToolStripMenuItem With {.Name = itemName, .Text = $"{itemText}"}
		With tsmi
			If isExpertItem Then
				AddHandler .Click, AddressOf ExpertClick
			Else
				AddHandler .Click, AddressOf TsmiClick
			End If
			parentItem.DropDownItems.Add(tsmi)
			RemoveHandler parentItem.Click, AddressOf TsmiClick
			Return tsmi
		End With
	End Function

	''' <summary>
	''' Adds a non-clickable group caption with a separator beneath it.
	''' </summary>
	Private Sub AddChildHeader(parentItem As ToolStripMenuItem, itemText As String)
		Dim tsl As New ToolStripLabel(itemText)
		SetToolStripLabelBackgroundColor(tsl, Color.LightBlue)
		tsl.Font = BoldTitleFont(tsl.Font)
		parentItem.DropDownItems.Add(tsl)
		parentItem.DropDownItems.Add(New ToolStripSeparator)
	End Sub

	''' <summary>
	''' Disables contact and appointment items first so nothing stale is clickable until the load
	''' finishes. The BackgroundWorker throws if a previous load is still running.
	''' </summary>
	Public Sub SetPatient(patientId As Guid)
		EnableTsmis(False)
		SetCmsTitle("Loading...", Color.PaleGoldenrod)
		_patientId = patientId
		If HasApptContext() Then SetApptTsmis(False)
		If _tsmiRemoveArrival IsNot Nothing Then _tsmiRemoveArrival.Enabled = False
		If _tsmiRegisterArrival IsNot Nothing Then _tsmiRegisterArrival.Enabled = False
		_bwSetPatient.RunWorkerAsync(New SetPtArgs With {.PatientId = patientId, .AppointmentId = _appointmentId, .ArrivalId = _arrivalId})
	End Sub

#Region "Context tests"

	Private Function HasApptContext() As Boolean
		Return _appointmentId <> Guid.Empty
	End Function

	''' <summary>
	''' May contain Nothing for items the constructor did not create; SetApptTsmis skips those.
	''' </summary>
	Private Function GetApptTsmis() As List(Of ToolStripMenuItem)
		Return New List(Of ToolStripMenuItem) From {
			_tsmiReschedule, _tsmiSwap, _tsmiCancel, _tsmiRegisterArrival,
			_tsmiMakeFulfilled, _tsmiRollBack, _tsmiRemoveArrival}
	End Function

	Private Sub SetApptTsmis(state As Boolean)
		GetApptTsmis().ForEach(
			Sub(tsmi As ToolStripMenuItem)
				If tsmi IsNot Nothing Then tsmi.Enabled = state
			End Sub)
	End Sub

#End Region

	''' <summary>
	''' The constructor always creates all four of these items, so EnableTsmis needs no null check.
	''' </summary>
	Private Function GetPtCtrls() As List(Of ToolStripMenuItem)
		Return New List(Of ToolStripMenuItem) From {_tsmiEmail, _tsmiSms, _tsmiMobile, _tsmiAppDesc}
	End Function

	Private Sub EnableTsmis(state As Boolean)
		Dim tsmis = GetPtCtrls()
		tsmis.ForEach(Sub(btn) btn.Enabled = state)
	End Sub

	Private WithEvents _bwSetPatient As New BackgroundWorker

	''' <summary>
	''' Runs on a worker thread and only reads the database. Each lookup writes its own property of
	''' res, so the operations share no state.
	''' </summary>
	Private Sub _bwSetPatient_DoWork(sender As Object, e As DoWorkEventArgs) _
	Handles _bwSetPatient.DoWork
		Dim args = DirectCast(e.Argument, SetPtArgs)
		Dim res = New SetPtRes

		Retries.RunAllNamed(
			Retries.NamedOp(NameOf(SetPtRes.Patient), Sub() res.Patient = ObjectCrud(Of Patient).GetOneById(args.PatientId)),
			Retries.NamedOp("NextAppointment", Sub() res.ApptDesc = GetNextAppointment(args.PatientId)),
			Retries.NamedOp("AppointmentStatus", Sub() res.ApptStatus = GetApptStatus(args.AppointmentId)),
			Retries.NamedOp(NameOf(SetPtRes.ArrivalCalled), Sub() res.ArrivalCalled = GetArrivalCalled(args.AppointmentId, args.ArrivalId)),
			Retries.NamedOp(NameOf(SetPtRes.PatientInQueue), Sub() res.PatientInQueue = PatientIsInQueue(args.PatientId)))

		e.Result = res
	End Sub

	''' <summary>
	''' Worker failures are reported with suffix " 2", failures while applying results with " 1".
	''' </summary>
	Private Sub _bwSetPatient_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) _
	Handles _bwSetPatient.RunWorkerCompleted
		If e.Error Is Nothing Then

			Try
				Dim res = DirectCast(e.Result, SetPtRes)
				Dim pt = res.Patient
				If pt Is Nothing Then
					SetCmsTitle("Patient not found :(", Color.PaleVioletRed)
				Else
					SetCmsTitle(pt.FullName, Color.LightBlue)
				End If

				EnableTsmis(True)

				' With no patient, pt?. yields Nothing, so Email, SMS and the mobile item all end
				' up disabled.
				_tsmiEmail.Enabled = Not String.IsNullOrWhiteSpace(pt?.Email)
				_tsmiSms.Enabled = Not String.IsNullOrWhiteSpace(pt?.MobilePhone)
				_tsmiMobile.Enabled = _tsmiSms.Enabled AndAlso _rendavioSyncConfigured
				_tsmiMobile.Text = If(_tsmiSms.Enabled, $"Mobile number: {pt?.MobilePhone}", "No mobile number")

				With _tsmiAppDesc
					.Text = res.ApptDesc
					' Enabled only for a real appointment; the placeholder caption stays disabled.
					.Enabled = .Text <> _nma
				End With

				SetApptStates(res)

			Catch ex As Exception
				ReportError(NameOf(PatientCtxMenu) & " - " & NameOf(_bwSetPatient_RunWorkerCompleted) & " 1", ex)
			End Try

		Else
			ReportError(NameOf(PatientCtxMenu) & " - " & NameOf(_bwSetPatient_RunWorkerCompleted) & " 2", e.Error)
		End If

	End Sub

	''' <summary>
	''' Queue and arrival items are set regardless of context. With an appointment, status "Missed"
	''' enables Reschedule, Swap, Cancel and MakeFulfilled but not RollBack. "Fulfilled" enables
	''' only RollBack. An empty status enables none.
	''' </summary>
	Private Sub SetApptStates(res As SetPtRes)

		If _tsmiRegisterArrival IsNot Nothing Then _tsmiRegisterArrival.Enabled = Not res.PatientInQueue
		If _tsmiRemoveArrival IsNot Nothing Then _tsmiRemoveArrival.Enabled = Not res.ArrivalCalled

		' the appointment-related TSMIs require appointment context
		' in some cases can be no appointment at all just the queue
		If Not HasApptContext() Then Return

		Dim status = res.ApptStatus
		Dim isPendingOrMissed = status = "Pending" OrElse status = "Missed"
		Dim isArrived = status = "Arrived"

		' Reschedule, Swap and Cancel allowed for Pending, Missed and Arrived
		If _tsmiReschedule IsNot Nothing Then _tsmiReschedule.Enabled = If(isPendingOrMissed, True, isArrived)
		If _tsmiSwap IsNot Nothing Then _tsmiSwap.Enabled = If(isPendingOrMissed, True, isArrived)
		If _tsmiCancel IsNot Nothing Then _tsmiCancel.Enabled = If(isPendingOrMissed, True, isArrived)

		If _tsmiMakeFulfilled IsNot Nothing Then _tsmiMakeFulfilled.Enabled = If(isPendingOrMissed, True, isArrived)
		If _tsmiRollBack IsNot Nothing Then _tsmiRollBack.Enabled = isArrived OrElse status = "Fulfilled"

	End Sub

#Region "Class-level status retrieval"

	''' <summary>
	''' Returns "" for an empty id or a missing appointment, which matches no status tested in
	''' SetApptStates.
	''' </summary>
	Private Shared Function GetApptStatus(appointmentId As Guid) As String
		If appointmentId = Guid.Empty Then Return ""
		Dim appt = ObjectCrud(Of Appointment).GetOneById(appointmentId)
		If appt Is Nothing Then Return ""
		Return appt.GetStatusAsString()
	End Function

	''' <summary>
	''' The patient counts as queued when any Arrival row with Unloaded = 0 matches their id.
	''' </summary>
	Private Shared Function PatientIsInQueue(patientId As Guid) As Boolean
		If patientId = Guid.Empty Then Return False
		Return ObjectCrud(Of Arrival).GetOne($"Unloaded = 0 AND PatientID = '{patientId}'") IsNot Nothing
	End Function

	''' <summary>
	''' Only an arrival-only context reads the Called flag, matching SetAppointmentContext, which
	''' shows Remove Arrival only in that case.
	''' </summary>
	Private Shared Function GetArrivalCalled(appointmentId As Guid, arrivalId As Guid) As Boolean
		' disable remove arrival when the patient IS actually already called and in deliberation with an expert
		If arrivalId = Guid.Empty OrElse appointmentId <> Guid.Empty Then Return False
		Dim arrival = ObjectCrud(Of Arrival).GetOneById(arrivalId)
		Return arrival IsNot Nothing AndAlso arrival.Called
	End Function

#End Region

	''' <summary>
	''' Removes and reinserts at index 0 so the title always sits above the leading separator.
	''' </summary>
	Private Sub SetCmsTitle(txt As String, c As Color)
		If Me.Items.Contains(_cmsTitle) Then Me.Items.Remove(_cmsTitle)
		_cmsTitle = New ToolStripLabel(txt)
		SetToolStripLabelBackgroundColor(_cmsTitle, c)
		_cmsTitle.Font = BoldTitleFont(_cmsTitle.Font)
		Me.Items.Insert(0, _cmsTitle)
	End Sub

	''' <summary>
	''' Picks the earliest future Pending appointment that is not a system entry, formatted as full
	''' date, short time, then the appointment name; with no row it returns the placeholder.
	''' </summary>
	Private Function GetNextAppointment(patientId As Guid) As String
		If patientId = Guid.Empty Then Return _nma
		Dim sql = $"select top(1) Date, AppointmentName from patientsappointments as pa 
inner join appointmenttypes as at on at.appointmenttypeid=pa.appointmenttypeid 
where pa.patientid = '{patientId}' 
and status = 'Pending' 
and date > getdate() 
and systementry = 0 
order by date"
		Dim res = DatabaseUtils.GetDataRow(sql)
		If res Is Nothing Then Return _nma
		Return $"{Clean.CleanDate(res("Date")):f} {res("AppointmentName")}"
	End Function

	''' <summary>
	''' Only sets visibility; enabling waits for SetApptStates after the next load. Appointment plus
	''' arrival shows Remove, MakeFulfilled and RollBack but hides Remove Arrival; arrival alone
	''' shows only Remove and Remove Arrival.
	''' </summary>
	Public Sub SetAppointmentContext(appointmentId As Guid, arrivalId As Guid)
		_appointmentId = appointmentId
		_arrivalId = arrivalId

		If _tsmiRemove Is Nothing Then Return

		Dim isAppt = appointmentId <> Guid.Empty
		Dim isArrival = arrivalId <> Guid.Empty

		_tsmiRemove.Visible = If(isAppt, True, isArrival)
		_tsmiMakeFulfilled.Visible = isAppt
		_tsmiRollBack.Visible = isAppt
		_tsmiRemoveArrival.Visible = isArrival AndAlso Not isAppt

	End Sub

	''' <summary>
	''' Compared by text in the completion handler, so it must match the caption given to AppDesc in
	''' the constructor.
	''' </summary>
	Private _nma = "No more appointments"

	''' <summary>
	''' Snapshot of the ids taken when SetPatient starts the worker.
	''' </summary>
	Private Class SetPtArgs
		Property PatientId As Guid
		Property AppointmentId As Guid
		Property ArrivalId As Guid
	End Class

	Private Class SetPtRes
		Property Patient As Patient
		Property ApptDesc As String
		Property ApptStatus As String
		Property ArrivalCalled As Boolean
		Property PatientInQueue As Boolean
	End Class

	''' <summary>
	''' IsExpert is true only for results from ExpertClick, the one place that sets ExpertId.
	''' </summary>
	Public Class CtxArgs
		Property Name As String
		Property ExpertId As Guid
		Property PatientId As Guid
		Property AppointmentId As Guid
		Property ArrivalId As Guid

		Public Function IsExpert() As Boolean
			Return ExpertId <> Guid.Empty
		End Function
	End Class

	Private Class GroupExpert
		Property GroupId As Guid
		Property GroupName As String
		Property ExpertId As Guid
		Property ExpertName As String
		Public Sub New(dr As DataRow)
			Me.GroupId = Clean.CleanGuid(dr("GroupID"))
			Me.GroupName = Clean.CleanString(dr("GroupName"))
			Me.ExpertId = Clean.CleanGuid(dr("ExpertID"))
			Me.ExpertName = Clean.CleanString(dr("ExpertName"))
		End Sub

		''' <summary>
		''' Returns active, patient-linked experts in the user's groups, sorted by group then name;
		''' GroupBy keeps that order in the menu.
		''' </summary>
		Public Shared Function GetList(userId As Guid) As List(Of GroupExpert)
			Dim sql = $"SELECT e.GroupID, GroupName, ExpertID, ExpertName FROM Experts e
INNER JOIN Groups g on g.GroupID = e.GroupID
where e.GroupID in (Select GroupID from GroupUsers where UserID = '{userId}')
AND e.LinkedToPatient = 1 AND e.Inactive = 0
ORDER BY GroupName, ExpertName"
			Dim dt = DatabaseUtils.GetDataTable(sql)
			Return DatabaseUtils.TableToList(Of GroupExpert)(dt)
		End Function
	End Class

	''' <summary>
	''' The item's Name holds the expert id; appointment and arrival ids are not passed along.
	''' </summary>
	Private Sub ExpertClick(sender As Object, e As EventArgs)
		Dim tsmi As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
		Dim exId = Clean.CleanGuid(tsmi.Name)
		Dim result As New CtxArgs With {.PatientId = _patientId, .ExpertId = exId, .Name = "Expert"}
		RaiseEvent xContextSelected(result)
	End Sub

	''' <summary>
	''' Reports the caption, not Name, so for example "Register Arrival" and "Follow-up" arrive with
	''' their spaces and hyphen.
	''' </summary>
	Private Sub TsmiClick(sender As Object, e As EventArgs)

		Dim tsmiName = Clean.CleanString(sender.text)
		' reduce the compound "Mobile number: (000) 000 0000" to simply "Mobile number"
		If tsmiName.StartsWith("Mobile number") Then tsmiName = "Mobile number"
		Dim result As New CtxArgs With {
			.PatientId = _patientId,
			.AppointmentId = _appointmentId,
			.ArrivalId = _arrivalId,
			.Name = tsmiName
		}
		RaiseEvent xContextSelected(result)
	End Sub

	''' <summary>
	''' When more than ten experts exist across all groups, each group's experts are split by the
	''' first word of their names. Names "W X" and "W Y" go into a submenu "W" with items "X" and
	''' "Y", while a unique first word stays a direct item. Group submenus themselves have no click
	''' handler.
	''' </summary>
	Private Sub InitExpertSubMenu()
		Dim expertTsmis = GroupExpert.GetList(Properties.CurrentUserId)
		Dim groupedExpertTsmis = expertTsmis.GroupBy(Function(ge) ge.GroupName).ToList()

		InvokeSub(Me, Sub()
						  ' before clearing the list need to remove all the oneClick handlers recursively
						  For Each tsmi In _tsmiExpert.DropDownItems
							  RemoveTsmiHandlerRecursive(tsmi)
						  Next
						  _tsmiExpert.DropDownItems.Clear()
						  For Each exGroup In groupedExpertTsmis
							  AddChildHeader(_tsmiExpert, exGroup.Key)
							  If expertTsmis.Count > 10 Then
								  Dim groupedByInitial = exGroup.
								  GroupBy(Function(ge) ge.ExpertName.Split(" ")(0)).
								  ToList()
								  For Each group In groupedByInitial
									  If group.Count = 1 Then
										  Dim ge = group.First()
										  AddChildItem(_tsmiExpert, ge.ExpertId.ToString, ge.ExpertName, True)
									  Else
										  Dim tsmiGroup = New ToolStripMenuItem(group.Key)
										  _tsmiExpert.DropDownItems.Add(tsmiGroup)
										  For Each ge In group
											  Dim text = ge.ExpertName.Substring(group.Key.Length).Trim()
											  AddChildItem(tsmiGroup, ge.ExpertId.ToString, text, True)
										  Next
									  End If
								  Next
							  Else
								  For Each ge In exGroup
									  AddChildItem(_tsmiExpert, ge.ExpertId.ToString, ge.ExpertName, True)
								  Next
							  End If
						  Next
					  End Sub)
	End Sub

	''' <summary>
	''' Detaches from the shared service and from every item so none of them keeps this menu
	''' referenced.
	''' </summary>
	Private Sub PatientCtxMenu_Disposed(sender As Object, e As EventArgs) _
	Handles Me.Disposed
		RemoveHandler SlEventsService.SharedSlEventsService.SlEventReceived, AddressOf ProcessReceivedSlEvent

		' release all the oneClick handlers from this object;
		' handlers are very bad for circular memory references
		For Each o In Items
			RemoveTsmiHandlerRecursive(o)
		Next
	End Sub

	''' <summary>
	''' Labels and separators are skipped; removing both handlers is harmless when only one is
	''' attached.
	''' </summary>
	Private Sub RemoveTsmiHandlerRecursive(item As Object)
		Dim tsmi As ToolStripMenuItem = TryCast(item, ToolStripMenuItem)
		If tsmi Is Nothing Then Exit Sub
		RemoveHandler tsmi.Click, AddressOf ExpertClick
		RemoveHandler tsmi.Click, AddressOf TsmiClick
		For Each o In tsmi.DropDownItems
			RemoveTsmiHandlerRecursive(o)
		Next
	End Sub

End Class
