Option Strict On

Imports System.Runtime.InteropServices
Imports DAL
Imports System.IO
Imports System.Security.AccessControl
Imports QRCoder

Partial Public Class ClinicalImageViewer
    Inherits System.Windows.Forms.UserControl


#Region " Component Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ContextMenu1 = New System.Windows.Forms.ContextMenu
        Me.mnuShowOptimalLines = New System.Windows.Forms.MenuItem
        Me.mnuShowPatientLines = New System.Windows.Forms.MenuItem
        Me.mnuShowMeasurements = New System.Windows.Forms.MenuItem
        Me.mnuShowAnnotation = New System.Windows.Forms.MenuItem
        Me.mnuShowPointLabels = New System.Windows.Forms.MenuItem
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.mnuReAssign = New System.Windows.Forms.MenuItem
        Me.mnuReAnalyse = New System.Windows.Forms.MenuItem
        Me.mnuDetail = New System.Windows.Forms.MenuItem
        Me.mnuImageReviewed = New System.Windows.Forms.MenuItem
        Me.mnuDisplayWhenAdjust = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.mnuDicomViewer = New System.Windows.Forms.MenuItem
        Me.mnu_saveImage = New System.Windows.Forms.MenuItem
        Me.mnu_resetImage = New System.Windows.Forms.MenuItem
        Me.mnu_ResetContrastBrightness = New System.Windows.Forms.MenuItem
        Me.mnu_ResetROIContrast = New System.Windows.Forms.MenuItem
        Me.mnuEdit = New System.Windows.Forms.MenuItem
        Me.lblNoSubsequentImages = New System.Windows.Forms.Label
        Me.noTypeErrordumb = New System.Windows.Forms.Label
        Me.lblImageInfo = New System.Windows.Forms.Label
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnContrastBrightness = New System.Windows.Forms.Button
        Me.btnROIContrast = New System.Windows.Forms.Button
        Me.btnPan = New System.Windows.Forms.Button
        Me.btnPrevious = New System.Windows.Forms.Button
        Me.btnLast = New System.Windows.Forms.Button
        Me.btnNext = New System.Windows.Forms.Button
        Me.btnFirst = New System.Windows.Forms.Button
        Me.AdjustLabel = New System.Windows.Forms.Label
        Me.noSubsequent = New System.Windows.Forms.Label
        Me.noTypeError = New System.Windows.Forms.Label
        Me.mouser = New System.Windows.Forms.Label
        Me.OptimalButton = New System.Windows.Forms.Label
        Me.PatientButton = New System.Windows.Forms.Label
        Me.dlgSaveFile = New System.Windows.Forms.SaveFileDialog
        Me.noFile = New System.Windows.Forms.Label
        Me.trkbarContrast = New System.Windows.Forms.TrackBar
        Me.trkbarBrightness = New System.Windows.Forms.TrackBar
        Me.tmrChangeCursor = New System.Windows.Forms.Timer(Me.components)
        Me.picProcessing = New System.Windows.Forms.PictureBox
        Me.picMissingImage = New System.Windows.Forms.PictureBox
        CType(Me.trkbarContrast, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.trkbarBrightness, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picProcessing, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMissingImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ContextMenu1
        '
        Me.ContextMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuShowOptimalLines, Me.mnuShowPatientLines, Me.mnuShowMeasurements, Me.mnuShowAnnotation, Me.mnuShowPointLabels, Me.MenuItem1, Me.mnuReAssign, Me.mnuReAnalyse, Me.mnuDetail, Me.mnuImageReviewed, Me.mnuDisplayWhenAdjust, Me.MenuItem2, Me.mnuDicomViewer, Me.mnu_saveImage, Me.mnu_resetImage, Me.mnu_ResetContrastBrightness, Me.mnu_ResetROIContrast, Me.mnuEdit})
        '
        'mnuShowOptimalLines
        '
        Me.mnuShowOptimalLines.Index = 0
        Me.mnuShowOptimalLines.Text = "Show Optimal Lines"
        '
        'mnuShowPatientLines
        '
        Me.mnuShowPatientLines.Index = 1
        Me.mnuShowPatientLines.Text = "Show Patient Lines"
        '
        'mnuShowMeasurements
        '
        Me.mnuShowMeasurements.Index = 2
        Me.mnuShowMeasurements.Text = "Show Measurements"
        '
        'mnuShowAnnotation
        '
        Me.mnuShowAnnotation.Enabled = False
        Me.mnuShowAnnotation.Index = 3
        Me.mnuShowAnnotation.Text = "Show Annotation"
        Me.mnuShowAnnotation.Visible = False
        '
        'mnuShowPointLabels
        '
        Me.mnuShowPointLabels.Enabled = False
        Me.mnuShowPointLabels.Index = 4
        Me.mnuShowPointLabels.Text = "Show Point Labels"
        Me.mnuShowPointLabels.Visible = False
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 5
        Me.MenuItem1.Text = "-"
        '
        'mnuReAssign
        '
        Me.mnuReAssign.Index = 6
        Me.mnuReAssign.Text = "Re-Assign"
        '
        'mnuReAnalyse
        '
        Me.mnuReAnalyse.Index = 7
        Me.mnuReAnalyse.Text = "Re-Analyse"
        '
        'mnuDetail
        '
        Me.mnuDetail.Index = 8
        Me.mnuDetail.Text = "View Detail"
        '
        'mnuImageReviewed
        '
        Me.mnuImageReviewed.Index = 9
        Me.mnuImageReviewed.Text = "Reviewed"
        '
        'mnuDisplayWhenAdjust
        '
        Me.mnuDisplayWhenAdjust.Index = 10
        Me.mnuDisplayWhenAdjust.Text = "Display When Adjusting"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 11
        Me.MenuItem2.Text = "-"
        '
        'mnuDicomViewer
        '
        Me.mnuDicomViewer.Index = 12
        Me.mnuDicomViewer.Text = "View DICOM"
        '
        'mnu_saveImage
        '
        Me.mnu_saveImage.Index = 13
        Me.mnu_saveImage.Text = "Export"
        '
        'mnu_resetImage
        '
        Me.mnu_resetImage.Index = 14
        Me.mnu_resetImage.Text = "Reset Image"
        '
        'mnu_ResetContrastBrightness
        '
        Me.mnu_ResetContrastBrightness.Index = 15
        Me.mnu_ResetContrastBrightness.Text = "Reset Contrast / Brightness"
        '
        'mnu_ResetROIContrast
        '
        Me.mnu_ResetROIContrast.Index = 16
        Me.mnu_ResetROIContrast.Text = "Reset ROI Contrast"
        '
        'mnuEdit
        '
        Me.mnuEdit.Enabled = False
        Me.mnuEdit.Index = 17
        Me.mnuEdit.Text = "Edit"
        '
        'lblNoSubsequentImages
        '
        Me.lblNoSubsequentImages.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNoSubsequentImages.ForeColor = System.Drawing.Color.Red
        Me.lblNoSubsequentImages.Location = New System.Drawing.Point(20, 20)
        Me.lblNoSubsequentImages.Name = "lblNoSubsequentImages"
        Me.lblNoSubsequentImages.Size = New System.Drawing.Size(40, 40)
        Me.lblNoSubsequentImages.TabIndex = 1
        Me.lblNoSubsequentImages.Text = "No subsequent images were found of this type for this patient"
        '
        'noTypeErrordumb
        '
        Me.noTypeErrordumb.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.noTypeErrordumb.ForeColor = System.Drawing.Color.Red
        Me.noTypeErrordumb.Location = New System.Drawing.Point(20, 20)
        Me.noTypeErrordumb.Name = "noTypeErrordumb"
        Me.noTypeErrordumb.Size = New System.Drawing.Size(40, 40)
        Me.noTypeErrordumb.TabIndex = 0
        Me.noTypeErrordumb.Text = "No images of this type were found for this patient"
        '
        'lblImageInfo
        '
        Me.lblImageInfo.Location = New System.Drawing.Point(48, 420)
        Me.lblImageInfo.Name = "lblImageInfo"
        Me.lblImageInfo.Size = New System.Drawing.Size(147, 24)
        Me.lblImageInfo.TabIndex = 5
        Me.lblImageInfo.Text = "1 of 5 - 2/5/05"
        Me.lblImageInfo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnContrastBrightness
        '
        Me.btnContrastBrightness.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnContrastBrightness.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.btnContrastBrightness.Location = New System.Drawing.Point(157, 393)
        Me.btnContrastBrightness.Name = "btnContrastBrightness"
        Me.btnContrastBrightness.Size = New System.Drawing.Size(24, 24)
        Me.btnContrastBrightness.TabIndex = 16
        Me.ToolTip1.SetToolTip(Me.btnContrastBrightness, "Contrast / Brightness")
        '
        'btnROIContrast
        '
        Me.btnROIContrast.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnROIContrast.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.btnROIContrast.Location = New System.Drawing.Point(127, 393)
        Me.btnROIContrast.Name = "btnROIContrast"
        Me.btnROIContrast.Size = New System.Drawing.Size(24, 24)
        Me.btnROIContrast.TabIndex = 15
        Me.ToolTip1.SetToolTip(Me.btnROIContrast, "ROI Contrast")
        '
        'btnPan
        '
        Me.btnPan.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnPan.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.btnPan.Location = New System.Drawing.Point(97, 393)
        Me.btnPan.Name = "btnPan"
        Me.btnPan.Size = New System.Drawing.Size(24, 24)
        Me.btnPan.TabIndex = 14
        Me.ToolTip1.SetToolTip(Me.btnPan, "Pan")
        '
        'btnPrevious
        '
        Me.btnPrevious.BackColor = System.Drawing.SystemColors.Control
        Me.btnPrevious.FlatAppearance.BorderSize = 0
        Me.btnPrevious.Location = New System.Drawing.Point(24, 416)
        Me.btnPrevious.Name = "btnPrevious"
        Me.btnPrevious.Size = New System.Drawing.Size(25, 25)
        Me.btnPrevious.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.btnPrevious, "Previous Image")
        Me.btnPrevious.UseVisualStyleBackColor = False
        '
        'btnLast
        '
        Me.btnLast.BackColor = System.Drawing.SystemColors.Control
        Me.btnLast.Location = New System.Drawing.Point(252, 416)
        Me.btnLast.Name = "btnLast"
        Me.btnLast.Size = New System.Drawing.Size(25, 25)
        Me.btnLast.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.btnLast, "Last Image")
        Me.btnLast.UseVisualStyleBackColor = False
        '
        'btnNext
        '
        Me.btnNext.BackColor = System.Drawing.SystemColors.Control
        Me.btnNext.Location = New System.Drawing.Point(227, 416)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(25, 25)
        Me.btnNext.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.btnNext, "Next Image")
        Me.btnNext.UseVisualStyleBackColor = False
        '
        'btnFirst
        '
        Me.btnFirst.BackColor = System.Drawing.SystemColors.Control
        Me.btnFirst.Location = New System.Drawing.Point(0, 416)
        Me.btnFirst.Name = "btnFirst"
        Me.btnFirst.Size = New System.Drawing.Size(25, 25)
        Me.btnFirst.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.btnFirst, "First Image")
        Me.btnFirst.UseVisualStyleBackColor = False
        '
        'AdjustLabel
        '
        Me.AdjustLabel.BackColor = System.Drawing.SystemColors.Control
        Me.AdjustLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AdjustLabel.ForeColor = System.Drawing.Color.DimGray
        Me.AdjustLabel.Location = New System.Drawing.Point(201, 420)
        Me.AdjustLabel.Name = "AdjustLabel"
        Me.AdjustLabel.Size = New System.Drawing.Size(12, 24)
        Me.AdjustLabel.TabIndex = 2
        Me.AdjustLabel.Text = "A"
        Me.AdjustLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'noSubsequent
        '
        Me.noSubsequent.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.noSubsequent.ForeColor = System.Drawing.Color.Red
        Me.noSubsequent.Location = New System.Drawing.Point(32, 64)
        Me.noSubsequent.Name = "noSubsequent"
        Me.noSubsequent.Size = New System.Drawing.Size(152, 56)
        Me.noSubsequent.TabIndex = 6
        Me.noSubsequent.Text = "No subsequent images were found of this type for this patient"
        Me.noSubsequent.Visible = False
        '
        'noTypeError
        '
        Me.noTypeError.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.noTypeError.ForeColor = System.Drawing.Color.Red
        Me.noTypeError.Location = New System.Drawing.Point(32, 120)
        Me.noTypeError.Name = "noTypeError"
        Me.noTypeError.Size = New System.Drawing.Size(152, 56)
        Me.noTypeError.TabIndex = 7
        Me.noTypeError.Text = "No images of this type were found for this patient"
        Me.noTypeError.Visible = False
        '
        'mouser
        '
        Me.mouser.Location = New System.Drawing.Point(0, 0)
        Me.mouser.Name = "mouser"
        Me.mouser.Size = New System.Drawing.Size(400, 16)
        Me.mouser.TabIndex = 8
        Me.mouser.Text = "mouser"
        '
        'OptimalButton
        '
        Me.OptimalButton.BackColor = System.Drawing.SystemColors.Control
        Me.OptimalButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OptimalButton.ForeColor = System.Drawing.Color.Blue
        Me.OptimalButton.Location = New System.Drawing.Point(213, 420)
        Me.OptimalButton.Name = "OptimalButton"
        Me.OptimalButton.Size = New System.Drawing.Size(12, 12)
        Me.OptimalButton.TabIndex = 9
        Me.OptimalButton.Text = "O"
        Me.OptimalButton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PatientButton
        '
        Me.PatientButton.BackColor = System.Drawing.SystemColors.Control
        Me.PatientButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PatientButton.ForeColor = System.Drawing.Color.Red
        Me.PatientButton.Location = New System.Drawing.Point(213, 432)
        Me.PatientButton.Name = "PatientButton"
        Me.PatientButton.Size = New System.Drawing.Size(12, 12)
        Me.PatientButton.TabIndex = 10
        Me.PatientButton.Text = "P"
        Me.PatientButton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'noFile
        '
        Me.noFile.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.noFile.ForeColor = System.Drawing.Color.Red
        Me.noFile.Location = New System.Drawing.Point(32, 176)
        Me.noFile.Name = "noFile"
        Me.noFile.Size = New System.Drawing.Size(152, 56)
        Me.noFile.TabIndex = 11
        Me.noFile.Text = "This image file appears to be missing"
        Me.noFile.Visible = False
        '
        'trkbarContrast
        '
        Me.trkbarContrast.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.trkbarContrast.Enabled = False
        Me.trkbarContrast.Location = New System.Drawing.Point(227, 112)
        Me.trkbarContrast.Maximum = 100
        Me.trkbarContrast.Minimum = -100
        Me.trkbarContrast.Name = "trkbarContrast"
        Me.trkbarContrast.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.trkbarContrast.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.trkbarContrast.RightToLeftLayout = True
        Me.trkbarContrast.Size = New System.Drawing.Size(45, 220)
        Me.trkbarContrast.TabIndex = 12
        Me.trkbarContrast.TickStyle = System.Windows.Forms.TickStyle.None
        Me.trkbarContrast.Visible = False
        '
        'trkbarBrightness
        '
        Me.trkbarBrightness.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.trkbarBrightness.Enabled = False
        Me.trkbarBrightness.Location = New System.Drawing.Point(29, 3)
        Me.trkbarBrightness.Maximum = 150
        Me.trkbarBrightness.Minimum = -150
        Me.trkbarBrightness.Name = "trkbarBrightness"
        Me.trkbarBrightness.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.trkbarBrightness.Size = New System.Drawing.Size(220, 45)
        Me.trkbarBrightness.TabIndex = 13
        Me.trkbarBrightness.TickStyle = System.Windows.Forms.TickStyle.None
        Me.trkbarBrightness.Visible = False
        '
        'tmrChangeCursor
        '
        Me.tmrChangeCursor.Interval = 1000
        '
        'picProcessing
        '
        Me.picProcessing.Location = New System.Drawing.Point(181, 120)
        Me.picProcessing.Name = "picProcessing"
        Me.picProcessing.Size = New System.Drawing.Size(32, 32)
        Me.picProcessing.TabIndex = 17
        Me.picProcessing.TabStop = False
        '
        'picMissingImage
        '
        Me.picMissingImage.Location = New System.Drawing.Point(141, 191)
        Me.picMissingImage.Name = "picMissingImage"
        Me.picMissingImage.Size = New System.Drawing.Size(72, 72)
        Me.picMissingImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picMissingImage.TabIndex = 18
        Me.picMissingImage.TabStop = False
        Me.picMissingImage.Visible = False
        '
        'ClinicalImageViewer
        '
        Me.BackColor = System.Drawing.Color.Transparent
        Me.ContextMenu = Me.ContextMenu1
        Me.Controls.Add(Me.picMissingImage)
        Me.Controls.Add(Me.picProcessing)
        Me.Controls.Add(Me.btnContrastBrightness)
        Me.Controls.Add(Me.btnROIContrast)
        Me.Controls.Add(Me.btnPan)
        Me.Controls.Add(Me.trkbarBrightness)
        Me.Controls.Add(Me.trkbarContrast)
        Me.Controls.Add(Me.noFile)
        Me.Controls.Add(Me.PatientButton)
        Me.Controls.Add(Me.OptimalButton)
        Me.Controls.Add(Me.mouser)
        Me.Controls.Add(Me.noTypeError)
        Me.Controls.Add(Me.noSubsequent)
        Me.Controls.Add(Me.lblImageInfo)
        Me.Controls.Add(Me.btnPrevious)
        Me.Controls.Add(Me.btnLast)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.btnFirst)
        Me.Controls.Add(Me.AdjustLabel)
        Me.Name = "ClinicalImageViewer"
        Me.Size = New System.Drawing.Size(279, 444)
        CType(Me.trkbarContrast, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.trkbarBrightness, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picProcessing, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMissingImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

    ''' <summary>
    ''' Backing field for ImageReviewState. The setter below stores any value as given; it does no
    ''' check and raises no event.
    ''' </summary>
    Private _ImageReviewState As ImageReviewStatuses
    Public Property ImageReviewState As ImageReviewStatuses
        Get
            Return _ImageReviewState
        End Get
        Set(ByVal value As ImageReviewStatuses)
            _ImageReviewState = value
        End Set
    End Property


#Region "Public Events"
#End Region

#Region "Private Members"
#End Region

#Region " Private Shared Functions "
    ''' <summary>
    ''' Returns the bounding box of an origWidth x origHeight rectangle rotated about its centre. A
    ''' to D are the x coordinates of the four rotated corners and E to H their y coordinates, so
    ''' each span is max minus min. Example: 100 x 50 at 90 degrees gives 50 x 100; 100 x 100 at 45
    ''' degrees gives 141 x 141.
    ''' </summary>
    Private Shared Function GetRotatedSize(ByVal origWidth As Integer, ByVal origHeight As Integer, ByVal rotationDegrees As Single) As Size

        Dim theta As Double

        ' Converts degrees to radians.
        theta = (rotationDegrees / 180.0F) * System.Math.PI

        Dim A As Double
        Dim B As Double
        Dim C As Double
        Dim D As Double

        Dim E As Double
        Dim F As Double
        Dim G As Double
        Dim H As Double

        Dim d_left As Double
        Dim d_top As Double

        Dim w As Double
        Dim height As Double

        ' Each corner (x, y) is rotated with x' = x·cos − y·sin and y' = x·sin + y·cos. A and E
        ' use the corner (−w/2, h/2), B and F use (w/2, h/2), C and G use (w/2, −h/2), and D and H
        ' use (−w/2, −h/2). At 0 degrees, A is −w/2 and B is w/2, so the span is the original
        ' width.
        A = (CType(-origWidth, Double) / 2.0) * System.Math.Cos(theta) - (CType(origHeight, Double) / 2.0) * System.Math.Sin(theta)
        B = (CType(origWidth, Double) / 2.0) * System.Math.Cos(theta) - (CType(origHeight, Double) / 2.0) * System.Math.Sin(theta)
        C = (CType(origWidth, Double) / 2.0) * System.Math.Cos(theta) + (CType(origHeight, Double) / 2.0) * System.Math.Sin(theta)
        D = (CType(-origWidth, Double) / 2.0) * System.Math.Cos(theta) + (CType(origHeight, Double) / 2.0) * System.Math.Sin(theta)

        E = (CType(-origWidth, Double) / 2.0) * System.Math.Sin(theta) + (CType(origHeight, Double) / 2.0) * System.Math.Cos(theta)
        F = (CType(origWidth, Double) / 2.0) * System.Math.Sin(theta) + (CType(origHeight, Double) / 2.0) * System.Math.Cos(theta)
        G = (CType(origWidth, Double) / 2.0) * System.Math.Sin(theta) - (CType(origHeight, Double) / 2.0) * System.Math.Cos(theta)
        H = (CType(-origWidth, Double) / 2.0) * System.Math.Sin(theta) - (CType(origHeight, Double) / 2.0) * System.Math.Cos(theta)

        ' The corners are symmetric about the centre, so each span is twice the largest absolute
        ' coordinate. Negating the angle only swaps which corner holds that coordinate, so −30 and
        ' 30 degrees give the same size.
        d_left = System.Math.Max(A, System.Math.Max(B, System.Math.Max(C, D))) - System.Math.Min(A, System.Math.Min(B, System.Math.Min(C, D)))
        d_top = System.Math.Max(E, System.Math.Max(F, System.Math.Max(G, H))) - System.Math.Min(E, System.Math.Min(F, System.Math.Min(G, H)))

        ' CType to Integer rounds to the nearest whole number, with halves going to the even one,
        ' rather than truncating, so a span of 141.42 becomes 141.
        w = CType(d_left, Integer)
        ' theta comes from a Single division before being widened. At 90 degrees, cos(theta) is
        ' therefore a tiny nonzero value rather than exactly zero, and the rounding above absorbs
        ' it.
        height = CType(d_top, Integer)

        ' w and height already hold whole numbers, so this second conversion does not change them.
        Return New Size(CType(w, Integer), CType(height, Integer))

    End Function
#End Region

#Region "Raised Events"


    ''' <summary>
    ''' Every invalidation of the control runs ChangeCursor, including the one ClearViewer requests.
    ''' </summary>
    Private Sub ClinicalImageViewer_Invalidated(ByVal sender As Object, ByVal e As System.Windows.Forms.InvalidateEventArgs) Handles Me.Invalidated
        ChangeCursor()
    End Sub

    Private Sub ClinicalImageViewer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The designer leaves mouser visible, so it is hidden here at load.
        Me.mouser.Visible = False
        ' The control starts Busy, so navigation and the context menu stay disabled until another
        ' status is set.
        SetUiStatus(UiStatuses.Busy)
    End Sub


#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Returns the TypeId of the image type currently being viewed (or last viewed). This is used when a user selects a new type from a picture or menu option.
    ''' </summary>
    Public ReadOnly Property ImageTypeId As Guid
        Get
            ' If DataManager, its current item or that item's image is Nothing, the chain yields
            ' Nothing. That Nothing goes to Clean.CleanGuid, so the value for an empty viewer is
            ' whatever that helper returns.
            Return Clean.CleanGuid(DataManager?.CurrentDto?.Image?.ImageTypeID)
        End Get
    End Property

#Region " IsAdjusting "

    ''' <summary>
    ''' This is a plain flag. Setting it does not redraw the control or change any other state.
    ''' </summary>
    Public Property IsAdjusting() As Boolean
        Get
            Return _IsAdjusting
        End Get
        Set(ByVal Value As Boolean)
            _IsAdjusting = Value
        End Set
    End Property

#End Region

#End Region

#Region "Public Methods"
    Public Function GetCurrentImageId() As Guid
        ' This uses the same null-safe lookup as ImageTypeId, but returns the image's own ID
        ' instead of its type.
        Return Clean.CleanGuid(DataManager?.CurrentDto?.Image?.ImageID)
    End Function

    ''' <summary>
    ''' This method, when called, simply returns the previously loaded image to the control (if available)
    ''' </summary>
    Public Sub Finished()
        ' Does nothing unless the manager, its current item and that item's image all exist.
        If DataManager Is Nothing = False AndAlso DataManager.CurrentDto Is Nothing = False AndAlso DataManager.CurrentDto.Image Is Nothing = False Then
            ' This passes True for both trailing arguments. RefreshViewer differs only in saving
            ' first and in letting its caller choose the last argument.
            ShowImage(DataManager.CurrentDto.Image.PatientID, DataManager.CurrentDto.Image.ImageTypeID, True, True)
        End If
    End Sub

    ''' <summary>
    ''' This method, when called, simply returns the previously loaded image to the control (if available)
    ''' </summary>
    Public Sub RefreshViewer(Optional showToolButtons As Boolean = True)
        ' Pending changes are saved before the image is shown again.
        SaveChanges()
        If DataManager Is Nothing = False AndAlso DataManager.CurrentDto Is Nothing = False AndAlso DataManager.CurrentDto.Image Is Nothing = False Then
            ShowImage(DataManager.CurrentDto.Image.PatientID, DataManager.CurrentDto.Image.ImageTypeID, True, showToolButtons)
        End If
    End Sub

    ''' <summary>
    ''' RefreshViewer calls this before redrawing. A Nothing DataManager makes it do nothing.
    ''' </summary>
    Public Sub SaveChanges()
        Try
            ' Save failures are not passed to the caller, so RefreshViewer still redisplays the
            ' image when saving throws.
            If DataManager Is Nothing = False Then DataManager.Save()
        Catch ex As Exception
            ErrorSender.SendError("ClinicalImageViewer - SaveChanges", ex)
            ' Dispose also saves, so the message shows only on the control's own thread.
            If IsHandleCreated AndAlso Not InvokeRequired Then MsgBox("The image changes could not be saved: " & ex.Message, MsgBoxStyle.Exclamation, "Ixmenex : Save Image")
        End Try
    End Sub

    ''' <summary>
    ''' Marks every loaded image as reviewed.
    ''' </summary>
    Public Sub MarkAsReviewed()
        ' The lambda dereferences dto.Image without a check, so every item in Dtos must have an
        ' Image set.
        If DataManager Is Nothing = False AndAlso DataManager.Dtos Is Nothing = False Then
            ' This only sets the flag on each loaded image. It neither saves nor raises
            ' ImageReviewStateChanged.
            DataManager.Dtos.ForEach(Sub(ByVal dto As ImageDto)
                                         dto.Image.Reviewed = True
                                     End Sub)

            ' The label is rebuilt once, after all flags are set, rather than once per image.
            SetImageInfoLabel()
        End If
    End Sub

    ''' <summary>
    ''' The steps run in order: reset the data, then repaint, then rebuild the label from the
    ''' now-empty manager.
    ''' </summary>
    Public Sub ClearViewer()
        ' Unlike the other public methods, this does not check DataManager for Nothing, so it must
        ' be set before this is called.
        DataManager.Reset()
        ' Invalidate fires the Invalidated handler, which also runs ChangeCursor.
        Invalidate()
        SetImageInfoLabel()
    End Sub

#End Region

#Region "Private Methods"


    Private Sub SetUiStatus(ByVal status As UiStatuses)
        ' The status is recorded before any control changes, so later code reading _uiStatus sees
        ' the requested value.
        _uiStatus = status
        ' The spinner and the no-images message are hidden first, so only Busy shows the spinner
        ' and no earlier state is left on screen.
        picProcessing.Visible = False
        ShowNoImagesOfThisTypeMessage(False)

        ' A value other than these three only records the status. The spinner and message stay
        ' hidden, and the buttons and menu keep whatever state they had.
        Select Case status
            Case UiStatuses.Busy
                ' The context menu and the navigation controls are disabled together, so nothing
                ' can move to another image while the spinner shows.
                DisableContextMenu()
                EnableButtons(False)
                picProcessing.Visible = True
            Case UiStatuses.Ready
                EnableContextMenu()
                ' The navigation controls are re-enabled only in Ready. mnuEdit is then set on its
                ' own because it is not part of the general menu enabling.
                EnableButtons(True)
                ' Ready reads DataManager.IsSchematic, so DataManager must be set before this
                ' status is requested.
                mnuEdit.Enabled = DataManager.IsSchematic
            ' NoImages disables the same things as Busy but shows no spinner. The message was
            ' hidden above, so this case does not display it.
            Case UiStatuses.NoImages
                DisableContextMenu()
                EnableButtons(False)
        End Select

    End Sub

#Region " EnableButtons "
    ''' <summary>
    ''' Only the navigation buttons and the A, O and P labels are covered. The pan and contrast
    ''' buttons are left as they are.
    ''' </summary>
    Private Sub EnableButtons(ByVal status As Boolean)

        ' Create a new list of controls
        Dim listOfButtonsAndLabels As List(Of Control) = New List(Of Control)
        ' The buttons and labels are gathered as Control so that one lambda can set Enabled on
        ' both kinds.
        listOfButtonsAndLabels.Add(btnFirst)
        listOfButtonsAndLabels.Add(btnNext)
        listOfButtonsAndLabels.Add(btnLast)
        listOfButtonsAndLabels.Add(btnPrevious)
        ' AdjustLabel, OptimalButton and PatientButton are Labels, yet they are enabled and
        ' disabled alongside the real buttons.
        listOfButtonsAndLabels.Add(AdjustLabel)
        listOfButtonsAndLabels.Add(OptimalButton)
        listOfButtonsAndLabels.Add(PatientButton)

        ' Call the ForEach method with a lambda expression
        ' The lambda expression sets each button / label to the given enabled state
        listOfButtonsAndLabels.ForEach(Sub(ctl) ctl.Enabled = status)

    End Sub
#End Region

#End Region

End Class
