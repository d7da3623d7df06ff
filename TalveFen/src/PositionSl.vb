' Places application forms on a chosen monitor according to the form's runtime type name, and adds
' helpers for an A4-shaped side window, a visibility check and centring a child on its owner.
' PositionMe and A4ToRight use the secondary screen when the machine name matches a fixed
' development name, otherwise the primary screen. They then pass the form to SetFormLocation,
' which switches it to manual start position and offsets it from that screen's working area. No
' state is kept between calls.
Imports System.Drawing
Imports System.Windows.Forms

Public Module PositionSl

#Region "Private Functions - helpers"

    ''' <summary>
    ''' Offsets are added to the working area's origin, so they are relative to the screen's usable
    ''' area and not to the virtual desktop. With showFullScreen the form is sized to that area
    ''' rather than maximised.
    ''' </summary>
    Private Sub SetFormLocation(f As Form, s As Screen, Optional offsetX As Integer = 0, Optional offsetY As Integer = 0, Optional showFullScreen As Boolean = False)
        f.StartPosition = FormStartPosition.Manual

        Dim wa = s.WorkingArea
        f.Location = New Point(wa.X + offsetX, wa.Y + offsetY)
        If showFullScreen Then f.Size = s.WorkingArea.Size
    End Sub

#End Region

#Region "Utility"

    ''' <summary>
    ''' Only moves the form when the working area is under 1500 pixels tall, for example 1440 but
    ''' not 2100. On taller screens the form keeps whatever start position it already had.
    ''' </summary>
    Private Sub SetFormLocationIfShortScreen(f As Form, s As Screen, x As Integer, y As Integer)
        If Not IsShortScreen(s) Then Return

        SetFormLocation(f, s, x, y, False)
    End Sub

    Private Function IsShortScreen(s As Screen) As Boolean
        Return s.WorkingArea.Height < 1500
    End Function

    Private Function IsDev() As Boolean
        Return Environment.MachineName = "R-DEV-2024"
    End Function

    Private Function GetPrimaryScreen() As Screen
        Return Screen.PrimaryScreen
    End Function

    ''' <summary>
    ''' Returns the first non-primary screen in AllScreens order and falls back to the primary
    ''' screen, so callers never get Nothing.
    ''' </summary>
    Private Function GetSecondaryScreen() As Screen
        If Screen.AllScreens.Count = 1 Then Return GetPrimaryScreen()

        For Each s In Screen.AllScreens
            If Not s.Primary Then Return s
        Next

        Return GetPrimaryScreen()
    End Function

#End Region

#Region "Public Function"

    Public Function PositionMe(f As Form) As Screen
        Dim SecondaryScreen = GetSecondaryScreen()
        Dim PrimaryScreen = GetPrimaryScreen()

        ' Matching uses the exact, case-sensitive type name, so an unlisted form falls through
        ' untouched.
        Select Case f.GetType().Name
            Case "frmHomepage"
                SetFormLocation(f, PrimaryScreen)
            Case "frmTableLogin"
                SetFormLocation(f, If(IsDev, SecondaryScreen, PrimaryScreen), showFullScreen:=True)
            Case "frmPatientsAdmin"
                SetFormLocationIfShortScreen(f, If(IsDev, SecondaryScreen, PrimaryScreen), 20, 0)
            Case "frmPatientsClinical"
                SetFormLocationIfShortScreen(f, If(IsDev, SecondaryScreen, PrimaryScreen), 40, 0)
            Case "frmReports"
                SetFormLocationIfShortScreen(f, If(IsDev, SecondaryScreen, PrimaryScreen), 60, 0)
            Case "frmClinicalImageCapture"
                SetFormLocationIfShortScreen(f, If(IsDev, SecondaryScreen, PrimaryScreen), 20, 0)
            Case "frmAppointmentBook", "frmCheckInventory"
                SetFormLocationIfShortScreen(f, If(IsDev, SecondaryScreen, PrimaryScreen), 20, 20)
            Case "frmPurchaseOrders", "frmSettingsAppHours"
                SetFormLocationIfShortScreen(f, If(IsDev, SecondaryScreen, PrimaryScreen), 40, 20)
            Case "frmClinicalCases"
                SetFormLocationIfShortScreen(f, If(IsDev, SecondaryScreen, PrimaryScreen), 40, 0)
            Case "frmReconcile", "frmSettingsClinicalDocuments", "frmSettingsClinicalPrograms", "frmSettingsClinicalExam", "frmEmailSMSTemplateEditor"
                SetFormLocationIfShortScreen(f, If(IsDev, SecondaryScreen, PrimaryScreen), 60, 40)
            Case "FrmAdjust"
                SetFormLocation(f, If(IsDev, SecondaryScreen, PrimaryScreen), showFullScreen:=True)
            Case "frmTextViewer"
                SetFormLocation(f, If(IsDev, SecondaryScreen, PrimaryScreen), showFullScreen:=True)
        End Select

        ' The secondary screen, or the primary one on a single monitor, is returned whatever the
        ' form type, not necessarily the screen the form was placed on.
        Return SecondaryScreen
    End Function

    Public Function A4ToRight(f As Form) As Screen
        Dim MaxHeightMm As Integer = 1300
        Dim PaddingMm As Integer = 20

        Dim targetScreen = If(IsDev, GetSecondaryScreen(), GetPrimaryScreen())
        Dim wa = targetScreen.WorkingArea

        Dim idealHeightMm = Math.Min(wa.Height, MaxHeightMm)
        ' Width is height divided by sqrt(2), widened by 20% and capped at 80% of the screen
        ' width. For example, a 1920x1040 working area gives height 1040 and width min(1536, 882)
        ' = 882.
        Dim idealWidthMm = Math.Min(wa.Width * 0.8, CType(idealHeightMm / Math.Sqrt(2) * (1 + (PaddingMm / 100)), Integer)) ' ≈ sqrt(2)

        With f
            .StartPosition = FormStartPosition.Manual
            ' The left offset is the working width minus the form width, so the form's right edge
            ' meets the screen's: 1920 - 882 = 1038 in the example.
            SetFormLocation(f, targetScreen, CType(wa.Width - idealWidthMm, Integer), 0)
            .Width = CType(idealWidthMm, Integer)
            .Height = idealHeightMm
        End With

        Return targetScreen
    End Function

    Public Function IsLocationVisible(bounds As Rectangle) As Boolean
        ' Tests a point centred horizontally and 15 pixels below the top, near the title bar,
        ' against every screen's working area. For example, bounds (100, 50, 800, 600) test the
        ' point (500, 65).
        Dim windowCenter As New Point(bounds.Left + bounds.Width \ 2, bounds.Top + 15)
        Return Screen.AllScreens.Any(Function(s) s.WorkingArea.Contains(windowCenter))
    End Function

    Public Sub ShowCenteredOnOwner(child As Form, owner As Form)
        ' With no usable owner, the child is shown unowned at its own start position.
        If owner Is Nothing OrElse owner.IsDisposed OrElse owner.Disposing Then
            child.Show()
            Return
        End If

        child.StartPosition = FormStartPosition.Manual
        ' Integer division centres the child, so an owner at (100,100) sized 1000x800 and a
        ' 400x300 child give (400, 350). A child larger than its owner lands above or to the left
        ' of it.
        child.Location = New Point(owner.Left + (owner.Width - child.Width) \ 2, owner.Top + (owner.Height - child.Height) \ 2)

        child.Show(owner)
    End Sub

#End Region

End Module
