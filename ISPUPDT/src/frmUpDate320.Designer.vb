Partial Class frmUpDate320
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents Timer1 As System.Windows.Forms.Timer
    Public MainMenu1 As System.Windows.Forms.MainMenu
    Public WithEvents btnStartUpdate As System.Windows.Forms.Button
    Public WithEvents lblIndicator As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents version_ch As System.Windows.Forms.Button
    Public WithEvents ispNowVersion As System.Windows.Forms.Label
    Public WithEvents ispNowRev As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents ofdUpdtF As System.Windows.Forms.OpenFileDialog
    Friend WithEvents attend1 As System.Windows.Forms.Label
    Friend WithEvents chkLegacy As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As New System.ComponentModel.ComponentResourceManager(GetType(frmUpDate320))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.MainMenu1 = New System.Windows.Forms.MainMenu(Me.components)
        Me.lblIndicator = New System.Windows.Forms.Label()
        Me.btnStartUpdate = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.version_ch = New System.Windows.Forms.Button()
        Me.ispNowVersion = New System.Windows.Forms.Label()
        Me.ispNowRev = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.ofdUpdtF = New System.Windows.Forms.OpenFileDialog()
        Me.attend1 = New System.Windows.Forms.Label()
        Me.chkLegacy = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 1
        '
        'lblIndicator
        '
        Me.lblIndicator.BackColor = System.Drawing.SystemColors.Control
        Me.lblIndicator.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblIndicator.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIndicator.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblIndicator.Location = New System.Drawing.Point(21, 190)
        Me.lblIndicator.Name = "lblIndicator"
        Me.lblIndicator.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblIndicator.Size = New System.Drawing.Size(174, 15)
        Me.lblIndicator.TabIndex = 20
        Me.lblIndicator.Text = "progress"
        Me.lblIndicator.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'btnStartUpdate
        '
        Me.btnStartUpdate.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnStartUpdate.Font = New System.Drawing.Font("Arial", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStartUpdate.ForeColor = System.Drawing.Color.White
        Me.btnStartUpdate.Location = New System.Drawing.Point(20, 208)
        Me.btnStartUpdate.Name = "btnStartUpdate"
        Me.btnStartUpdate.Size = New System.Drawing.Size(296, 41)
        Me.btnStartUpdate.TabIndex = 18
        Me.btnStartUpdate.Text = "Start Update"
        Me.btnStartUpdate.UseVisualStyleBackColor = False
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Gray
        Me.Label3.Location = New System.Drawing.Point(50, 268)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(266, 17)
        Me.Label3.TabIndex = 23
        Me.Label3.Text = "obmeDex SYMETEC  Co., Ltd. All rights reserved."
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.SystemColors.Control
        Me.Label7.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.Label7.Location = New System.Drawing.Point(20, 9)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(235, 29)
        Me.Label7.TabIndex = 70
        Me.Label7.Text = "I.S.P-320 Updater"
        '
        'version_ch
        '
        Me.version_ch.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.version_ch.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.version_ch.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.version_ch.Location = New System.Drawing.Point(20, 53)
        Me.version_ch.Name = "version_ch"
        Me.version_ch.Size = New System.Drawing.Size(175, 30)
        Me.version_ch.TabIndex = 17
        Me.version_ch.Text = "Check Version and Revision"
        Me.version_ch.UseVisualStyleBackColor = False
        '
        'ispNowVersion
        '
        Me.ispNowVersion.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.ispNowVersion.Cursor = System.Windows.Forms.Cursors.Default
        Me.ispNowVersion.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ispNowVersion.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.ispNowVersion.Location = New System.Drawing.Point(201, 53)
        Me.ispNowVersion.Name = "ispNowVersion"
        Me.ispNowVersion.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ispNowVersion.Size = New System.Drawing.Size(115, 14)
        Me.ispNowVersion.TabIndex = 20
        Me.ispNowVersion.Text = "I.S.P-version"
        Me.ispNowVersion.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ispNowRev
        '
        Me.ispNowRev.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.ispNowRev.Cursor = System.Windows.Forms.Cursors.Default
        Me.ispNowRev.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ispNowRev.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.ispNowRev.Location = New System.Drawing.Point(201, 69)
        Me.ispNowRev.Name = "ispNowRev"
        Me.ispNowRev.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ispNowRev.Size = New System.Drawing.Size(115, 14)
        Me.ispNowRev.TabIndex = 20
        Me.ispNowRev.Text = "REV: --------"
        Me.ispNowRev.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ProgressBar1
        '
        Me.ProgressBar1.BackColor = System.Drawing.Color.White
        Me.ProgressBar1.ForeColor = System.Drawing.Color.Navy
        Me.ProgressBar1.Location = New System.Drawing.Point(21, 255)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(295, 10)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.ProgressBar1.TabIndex = 71
        Me.ProgressBar1.Visible = False
        '
        'ofdUpdtF
        '
        Me.ofdUpdtF.CheckFileExists = False
        Me.ofdUpdtF.FileName = "OpenFileDialog1"
        '
        'attend1
        '
        Me.attend1.BackColor = System.Drawing.SystemColors.Control
        Me.attend1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.attend1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.attend1.Location = New System.Drawing.Point(18, 112)
        Me.attend1.Name = "attend1"
        Me.attend1.Size = New System.Drawing.Size(298, 63)
        Me.attend1.TabIndex = 23
        Me.attend1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkLegacy
        '
        Me.chkLegacy.Enabled = False
        Me.chkLegacy.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.chkLegacy.Location = New System.Drawing.Point(24, 89)
        Me.chkLegacy.Name = "chkLegacy"
        Me.chkLegacy.Size = New System.Drawing.Size(223, 23)
        Me.chkLegacy.TabIndex = 90
        Me.chkLegacy.Text = """Update"" to Legacy-software."
        Me.chkLegacy.Visible = False
        '
        'frmUpDate320
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(333, 291)
        Me.Controls.Add(Me.chkLegacy)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.ispNowRev)
        Me.Controls.Add(Me.ispNowVersion)
        Me.Controls.Add(Me.lblIndicator)
        Me.Controls.Add(Me.version_ch)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.attend1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnStartUpdate)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(10, 48)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Name = "frmUpDate320"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "I.S.P-320 Updater"
        Me.ResumeLayout(False)

    End Sub
End Class
