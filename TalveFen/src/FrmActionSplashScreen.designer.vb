Partial Class FrmActionSplashScreen
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents btnHide As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents PbSplash As ProgressBarSl
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmActionSplashScreen))
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.PbSplash = New TalveFen.ProgressBarSl()
        Me.btnHide = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblMessage
        '
        Me.lblMessage.BackColor = System.Drawing.Color.Transparent
        Me.lblMessage.Font = New System.Drawing.Font("Tahoma", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessage.ForeColor = System.Drawing.Color.Brown
        Me.lblMessage.Location = New System.Drawing.Point(0, 136)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(1016, 52)
        Me.lblMessage.TabIndex = 1
        Me.lblMessage.Text = "Ixmenex"
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PbSplash
        '
        Me.PbSplash.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.PbSplash.Location = New System.Drawing.Point(245, 192)
        Me.PbSplash.Name = "PbSplash"
        Me.PbSplash.Size = New System.Drawing.Size(539, 23)
        Me.PbSplash.TabIndex = 2
        '
        'btnHide
        '
        Me.btnHide.BackColor = System.Drawing.Color.Transparent
        Me.btnHide.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnHide.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnHide.ForeColor = System.Drawing.Color.Firebrick
        Me.btnHide.Location = New System.Drawing.Point(8, 8)
        Me.btnHide.Name = "btnHide"
        Me.btnHide.Size = New System.Drawing.Size(28, 24)
        Me.btnHide.TabIndex = 3
        Me.btnHide.Text = "X"
        Me.btnHide.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FrmActionSplashScreen
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.BackgroundImage = My.Resources.Resources.ixmenex_straight
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.ClientSize = New System.Drawing.Size(1029, 230)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnHide)
        Me.Controls.Add(Me.PbSplash)
        Me.Controls.Add(Me.lblMessage)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FrmActionSplashScreen"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Splash"
        Me.TransparencyKey = System.Drawing.Color.LightSkyBlue
        Me.ResumeLayout(False)

    End Sub
End Class
