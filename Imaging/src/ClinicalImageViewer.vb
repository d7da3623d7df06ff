' Declares the state, child controls, events and lifetime of a partial user control for viewing
' clinical images, with navigation buttons, context-menu toggles, contrast and brightness track
' bars and status labels. The constructor builds the designer controls and then switches the
' control to self-painted, double-buffered drawing. Disposal first saves changes, then releases
' the images held by the DtoManager, and only after that disposes the designer components and the
' base control. The remaining fields hold overlay display switches, mouse drag and pan state, and
' two background workers, one for showing images and one for loading bitmaps.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

<CLSCompliant(False)> _
Partial Public Class ClinicalImageViewer
    Inherits System.Windows.Forms.UserControl

    ' Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnFirst As System.Windows.Forms.Button
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents btnLast As System.Windows.Forms.Button
    Friend WithEvents btnPrevious As System.Windows.Forms.Button
    Friend WithEvents lblImageInfo As System.Windows.Forms.Label
    Friend WithEvents ContextMenu1 As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuShowOptimalLines As System.Windows.Forms.MenuItem
    Friend WithEvents mnuShowPatientLines As System.Windows.Forms.MenuItem
    Friend WithEvents mnuShowAnnotation As System.Windows.Forms.MenuItem
    Friend WithEvents mnuShowPointLabels As System.Windows.Forms.MenuItem
    Friend WithEvents mnuImageReviewed As System.Windows.Forms.MenuItem
    Friend WithEvents mnuReAssign As System.Windows.Forms.MenuItem
    Friend WithEvents mnuReAnalyse As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDetail As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDisplayWhenAdjust As System.Windows.Forms.MenuItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents AdjustLabel As System.Windows.Forms.Label
    Friend WithEvents mnuDicomViewer As System.Windows.Forms.MenuItem
    Friend WithEvents mnu_saveImage As System.Windows.Forms.MenuItem
    Friend WithEvents lblNoSubsequentImages As System.Windows.Forms.Label
    Friend WithEvents noTypeErrordumb As System.Windows.Forms.Label
    Friend WithEvents noSubsequent As System.Windows.Forms.Label
    Friend WithEvents noTypeError As System.Windows.Forms.Label
    Friend WithEvents mouser As System.Windows.Forms.Label
    Friend WithEvents OptimalButton As System.Windows.Forms.Label
    Friend WithEvents PatientButton As System.Windows.Forms.Label
    Friend WithEvents mnu_resetImage As System.Windows.Forms.MenuItem
    Friend WithEvents dlgSaveFile As System.Windows.Forms.SaveFileDialog
    Friend WithEvents noFile As System.Windows.Forms.Label
    Friend WithEvents mnuShowMeasurements As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEdit As System.Windows.Forms.MenuItem
    Friend WithEvents mnu_ResetROIContrast As System.Windows.Forms.MenuItem
    Friend WithEvents trkbarContrast As System.Windows.Forms.TrackBar
    Friend WithEvents trkbarBrightness As System.Windows.Forms.TrackBar
    Friend WithEvents btnPan As System.Windows.Forms.Button
    Friend WithEvents btnROIContrast As System.Windows.Forms.Button
    Friend WithEvents btnContrastBrightness As System.Windows.Forms.Button
    Friend WithEvents mnu_ResetContrastBrightness As System.Windows.Forms.MenuItem
    Friend WithEvents tmrChangeCursor As System.Windows.Forms.Timer
    Friend WithEvents picProcessing As System.Windows.Forms.PictureBox
    Friend WithEvents picMissingImage As System.Windows.Forms.PictureBox
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem

    ' ********************************************** debugging
    Private Const Debugging As Boolean = False

#Region "http://msdn.microsoft.com/en-us/library/ms171728(VS.80).aspx"

    ' ***************** DEFINITION of the events ********************************
    Public Event ImageReviewStateChanged As ImageReviewStateChangedEventHandler

    ' This event is fired just before the image repaint
    Public Event ImageChanged As ImageChangedEventHandler

    Public Event RenderComplete As RenderCompleteEventHandler

    ' Windows Inactive - win 7 kluge
    Public Event AnalysisDone As AnalysisDoneEventHandler

    ''' <summary>
    ''' The designer controls are created first, and only after that are the painting styles
    ''' applied.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows form designer.
        InitializeComponent()
        InitNew()
    End Sub

    ''' <summary>
    ''' UserPaint together with AllPaintingInWmPaint makes the control draw all of itself during
    ''' WM_PAINT and skip the separate background erase. DoubleBuffer draws into an off-screen
    ''' buffer first, so the image does not flicker while it repaints.
    ''' </summary>
    Private Sub InitNew()
        ' added for flicker and speed improvement  '
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
    End Sub

    ' UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' This save runs on every Dispose call, whether disposing is True or False, and it runs
        ' while the images are still loaded.
        Call SaveChanges()
        ' The data manager's images are released only after the save, so SaveChanges can still use
        ' them.
        If DataManager IsNot Nothing Then DataManager.DisposeImages()
        ' Managed designer components are released only on the explicit disposing path; the
        ' finalizer path skips them.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)

    End Sub

#End Region

#Region "ClinicalImageViewer Vars"

    ''' <summary>
    ''' The four arguments are days, hours, minutes and seconds. Because the field is typed as
    ''' Object, it holds a boxed TimeSpan that must be cast back before any date comparison.
    ''' </summary>
    Private ReadOnly _newImageLimit As Object = (New TimeSpan(30, 0, 0, 0)) '(30 Days)

    ''' <summary>
    ''' By default both the optimal and the actual line overlays are drawn, and display while
    ''' adjusting starts off.
    ''' </summary>
    Private _showOptimalLine As Boolean = True
    Private _showActualLine As Boolean = True
    Private _displayWhenAdjust As Boolean = False

    ''' <summary>
    ''' All three overlay pens share a width of 2.
    ''' </summary>
    Const OptimalLineWidth As Single = 2
    Const ActualLineWidth As Single = 2
    Const SpecialColourWidth As Single = 2

    ' Data transfer object manager, loads current patients images
    Private WithEvents DataManager As New DtoManager(Me)

    ''' <summary>
    ''' These fields record a mouse drag: whether one is active, whether the pointer moved, whether
    ''' Shift was held, the corners of the selection box, and the start points of the drag and of
    ''' the image.
    ''' </summary>
    Private _dragging As Boolean
    Private _moved As Boolean
    Private _shiftClicked As Boolean
    Private _boxStart As System.Drawing.Point
    Private _boxEnd As System.Drawing.Point
    Private _ptDragStart As System.Drawing.Point
    Private _ptImageStart As System.Drawing.Point
    Private _adjustFlag As Boolean
    Private _measurementsText As String

    Private _isFinishedContrasting As Boolean = False
    ''' <summary>
    ''' A mouse drag pans the image until another action is chosen.
    ''' </summary>
    Private _mouseAction As MouseActions = MouseActions.Panning
    Private _mouseMoveTickerX As Integer
    Private _mouseMoveTickerY As Integer
    Private _blnCursorSwitch As Boolean = False

#End Region


#Region "UI vars"

    ' being adjusting timer stuff
    Private _showToolButtons As Boolean

    Private _IsAdjusting As Boolean
    Private _uiStatus As UiStatuses

    ''' <summary>
    ''' Holds a pending request to reload images.
    ''' </summary>
    Private _reLoadImagesReq As ShowImageReq

    Private WithEvents _bwShowImage As New BackgroundWorker

    ''' <summary>
    ''' Typed as Object, so it holds a boxed Boolean; the arrow flags below work the same way.
    ''' </summary>
    Private _reRunLoadBitmap As Object = False
    Private WithEvents _bwLoadBitmap As New BackgroundWorker

    Private _leftArrow As Object = False
    Private _rightArrow As Object = False

#End Region

    ''' <summary>
    ''' The optimal overlay is drawn in blue, the actual overlay in red, and the special highlight
    ''' in yellow.
    ''' </summary>
    Private Shared ReadOnly OptimalLineColour As Color = Color.Blue
    Private Shared ReadOnly ActualLineColour As Color = Color.Red
    Private Shared ReadOnly SpecialColour As Color = Color.Yellow

    Public Shared ReadOnly NeedsReviewColor As Color = Color.Plum


    ''' <summary>
    ''' Unlike the other colours, this one is Shared but not ReadOnly, so a change made at run time
    ''' affects every viewer instance.
    ''' </summary>
    Public Shared NewImageColor As Color = Color.CornflowerBlue

End Class
