Partial Public Class AOVPN_Client
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AOVPN_Client))
        Me.Notify = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.picUserCertificate = New System.Windows.Forms.PictureBox()
        Me.picUserTrust = New System.Windows.Forms.PictureBox()
        Me.picVPNExisit = New System.Windows.Forms.PictureBox()
        Me.picVPNRunning = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblUserCertificate = New System.Windows.Forms.Label()
        Me.lblUserTrust = New System.Windows.Forms.Label()
        Me.lblVPNExisit = New System.Windows.Forms.Label()
        Me.lblVPNRunning = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.tmrSjekk = New System.Windows.Forms.Timer(Me.components)
        Me.TT = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnStartVPN = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblNoSleepOnOff = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblVpnUpToDate = New System.Windows.Forms.Label()
        Me.picVpnUpToDate = New System.Windows.Forms.PictureBox()
        Me.txtLogg = New System.Windows.Forms.TextBox()
        Me.tmrVPNRunning = New System.Windows.Forms.Timer(Me.components)
        Me.lblInterval = New System.Windows.Forms.Label()
        Me.picOID = New System.Windows.Forms.PictureBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnAutoOnOff = New System.Windows.Forms.Button()
        Me.tmrAutoStart = New System.Windows.Forms.Timer(Me.components)
        Me.pnlLogg = New System.Windows.Forms.Panel()
        Me.btnNoSleepOnOff = New System.Windows.Forms.Button()
        Me.btnTestDnsAlert = New System.Windows.Forms.Button()
        Me.btnOverlayTest = New System.Windows.Forms.Button()
        Me.btnVarsleLinjeBrudd = New System.Windows.Forms.Button()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picUserCertificate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picUserTrust, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picVPNExisit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picVPNRunning, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picVpnUpToDate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picOID, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlLogg.SuspendLayout()
        Me.SuspendLayout()
        '
        'Notify
        '
        Me.Notify.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.Notify.Icon = CType(resources.GetObject("Notify.Icon"), System.Drawing.Icon)
        Me.Notify.Text = "LORRIRA VPN configurator"
        Me.Notify.Visible = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Logo_blå_liten
        Me.PictureBox1.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(143, 71)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnClose.Location = New System.Drawing.Point(182, 0)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 1
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'picUserCertificate
        '
        Me.picUserCertificate.ErrorImage = My.Resources.Grey_16
        Me.picUserCertificate.Image = My.Resources.Grey_16
        Me.picUserCertificate.Location = New System.Drawing.Point(15, 114)
        Me.picUserCertificate.Name = "picUserCertificate"
        Me.picUserCertificate.Size = New System.Drawing.Size(16, 16)
        Me.picUserCertificate.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picUserCertificate.TabIndex = 2
        Me.picUserCertificate.TabStop = False
        '
        'picUserTrust
        '
        Me.picUserTrust.ErrorImage = My.Resources.Grey_16
        Me.picUserTrust.Image = My.Resources.Grey_16
        Me.picUserTrust.Location = New System.Drawing.Point(15, 136)
        Me.picUserTrust.Name = "picUserTrust"
        Me.picUserTrust.Size = New System.Drawing.Size(16, 16)
        Me.picUserTrust.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picUserTrust.TabIndex = 3
        Me.picUserTrust.TabStop = False
        '
        'picVPNExisit
        '
        Me.picVPNExisit.ErrorImage = My.Resources.Grey_16
        Me.picVPNExisit.Image = My.Resources.Grey_16
        Me.picVPNExisit.Location = New System.Drawing.Point(15, 201)
        Me.picVPNExisit.Name = "picVPNExisit"
        Me.picVPNExisit.Size = New System.Drawing.Size(16, 16)
        Me.picVPNExisit.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picVPNExisit.TabIndex = 6
        Me.picVPNExisit.TabStop = False
        '
        'picVPNRunning
        '
        Me.picVPNRunning.ErrorImage = My.Resources.Grey_16
        Me.picVPNRunning.Image = My.Resources.Grey_16
        Me.picVPNRunning.Location = New System.Drawing.Point(15, 249)
        Me.picVPNRunning.Name = "picVPNRunning"
        Me.picVPNRunning.Size = New System.Drawing.Size(16, 16)
        Me.picVPNRunning.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picVPNRunning.TabIndex = 7
        Me.picVPNRunning.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(39, 13)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Label1"
        '
        'lblUserCertificate
        '
        Me.lblUserCertificate.AutoSize = True
        Me.lblUserCertificate.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUserCertificate.ForeColor = System.Drawing.Color.FromArgb(69, 253, 153)
        Me.lblUserCertificate.Location = New System.Drawing.Point(47, 113)
        Me.lblUserCertificate.Name = "lblUserCertificate"
        Me.lblUserCertificate.Size = New System.Drawing.Size(95, 17)
        Me.lblUserCertificate.TabIndex = 9
        Me.lblUserCertificate.Text = "User certificate"
        '
        'lblUserTrust
        '
        Me.lblUserTrust.AutoSize = True
        Me.lblUserTrust.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUserTrust.ForeColor = System.Drawing.Color.FromArgb(69, 253, 153)
        Me.lblUserTrust.Location = New System.Drawing.Point(47, 135)
        Me.lblUserTrust.Name = "lblUserTrust"
        Me.lblUserTrust.Size = New System.Drawing.Size(65, 17)
        Me.lblUserTrust.TabIndex = 10
        Me.lblUserTrust.Text = "User trust"
        '
        'lblVPNExisit
        '
        Me.lblVPNExisit.AutoSize = True
        Me.lblVPNExisit.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVPNExisit.ForeColor = System.Drawing.Color.FromArgb(69, 253, 153)
        Me.lblVPNExisit.Location = New System.Drawing.Point(47, 199)
        Me.lblVPNExisit.Name = "lblVPNExisit"
        Me.lblVPNExisit.Size = New System.Drawing.Size(66, 17)
        Me.lblVPNExisit.TabIndex = 13
        Me.lblVPNExisit.Text = "VPN exisit"
        '
        'lblVPNRunning
        '
        Me.lblVPNRunning.AutoSize = True
        Me.lblVPNRunning.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVPNRunning.ForeColor = System.Drawing.Color.FromArgb(69, 253, 153)
        Me.lblVPNRunning.Location = New System.Drawing.Point(47, 248)
        Me.lblVPNRunning.Name = "lblVPNRunning"
        Me.lblVPNRunning.Size = New System.Drawing.Size(84, 17)
        Me.lblVPNRunning.TabIndex = 14
        Me.lblVPNRunning.Text = "VPN Running"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.FromArgb(69, 253, 153)
        Me.Label7.Location = New System.Drawing.Point(12, 382)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(227, 13)
        Me.Label7.TabIndex = 15
        Me.Label7.Text = "Ctrl+R to run, Ctrl+C to hide, Ctrl+X to exit"
        '
        'tmrSjekk
        '
        Me.tmrSjekk.Interval = 120000
        '
        'btnStartVPN
        '
        Me.btnStartVPN.BackColor = System.Drawing.Color.FromArgb(1, 24, 45)
        Me.btnStartVPN.BackgroundImage = My.Resources.Button_Turn_On_icon
        Me.btnStartVPN.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnStartVPN.FlatAppearance.BorderSize = 0
        Me.btnStartVPN.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnStartVPN.Location = New System.Drawing.Point(142, 245)
        Me.btnStartVPN.Name = "btnStartVPN"
        Me.btnStartVPN.Size = New System.Drawing.Size(25, 25)
        Me.btnStartVPN.TabIndex = 20
        Me.TT.SetToolTip(Me.btnStartVPN, "Click to start VPN connection")
        Me.btnStartVPN.UseVisualStyleBackColor = False
        Me.btnStartVPN.Visible = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.FromArgb(69, 253, 153)
        Me.Label3.Location = New System.Drawing.Point(47, 284)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(90, 17)
        Me.Label3.TabIndex = 25
        Me.Label3.Text = "Autostart VPN"
        Me.TT.SetToolTip(Me.Label3, "Bestemmer om VPN-klienten skal koble seg opp autmatisk")
        '
        'lblNoSleepOnOff
        '
        Me.lblNoSleepOnOff.AutoSize = True
        Me.lblNoSleepOnOff.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNoSleepOnOff.ForeColor = System.Drawing.Color.FromArgb(69, 253, 153)
        Me.lblNoSleepOnOff.Location = New System.Drawing.Point(47, 312)
        Me.lblNoSleepOnOff.Name = "lblNoSleepOnOff"
        Me.lblNoSleepOnOff.Size = New System.Drawing.Size(91, 17)
        Me.lblNoSleepOnOff.TabIndex = 28
        Me.lblNoSleepOnOff.Text = "Ikke gå i dvale"
        Me.TT.SetToolTip(Me.lblNoSleepOnOff, "Motvirker maskinens sleep/dvale")
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.FromArgb(69, 253, 153)
        Me.Label4.Location = New System.Drawing.Point(47, 340)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(106, 17)
        Me.Label4.TabIndex = 32
        Me.Label4.Text = "Varsle linjebrudd"
        Me.TT.SetToolTip(Me.Label4, "Varsler linje brudd og switching med en popup")
        '
        'lblVpnUpToDate
        '
        Me.lblVpnUpToDate.AutoSize = True
        Me.lblVpnUpToDate.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVpnUpToDate.ForeColor = System.Drawing.Color.FromArgb(69, 253, 153)
        Me.lblVpnUpToDate.Location = New System.Drawing.Point(47, 225)
        Me.lblVpnUpToDate.Name = "lblVpnUpToDate"
        Me.lblVpnUpToDate.Size = New System.Drawing.Size(98, 17)
        Me.lblVpnUpToDate.TabIndex = 17
        Me.lblVpnUpToDate.Text = "VPN up to date"
        '
        'picVpnUpToDate
        '
        Me.picVpnUpToDate.ErrorImage = My.Resources.Grey_16
        Me.picVpnUpToDate.Image = My.Resources.Grey_16
        Me.picVpnUpToDate.Location = New System.Drawing.Point(15, 226)
        Me.picVpnUpToDate.Name = "picVpnUpToDate"
        Me.picVpnUpToDate.Size = New System.Drawing.Size(16, 16)
        Me.picVpnUpToDate.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picVpnUpToDate.TabIndex = 16
        Me.picVpnUpToDate.TabStop = False
        '
        'txtLogg
        '
        Me.txtLogg.BackColor = System.Drawing.Color.WhiteSmoke
        Me.txtLogg.ForeColor = System.Drawing.Color.Black
        Me.txtLogg.Location = New System.Drawing.Point(6, 19)
        Me.txtLogg.Multiline = True
        Me.txtLogg.Name = "txtLogg"
        Me.txtLogg.ReadOnly = True
        Me.txtLogg.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLogg.Size = New System.Drawing.Size(438, 314)
        Me.txtLogg.TabIndex = 18
        Me.txtLogg.WordWrap = False
        '
        'tmrVPNRunning
        '
        Me.tmrVPNRunning.Enabled = True
        Me.tmrVPNRunning.Interval = 2000
        '
        'lblInterval
        '
        Me.lblInterval.AutoSize = True
        Me.lblInterval.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInterval.ForeColor = System.Drawing.Color.FromArgb(69, 253, 153)
        Me.lblInterval.Location = New System.Drawing.Point(12, 86)
        Me.lblInterval.Name = "lblInterval"
        Me.lblInterval.Size = New System.Drawing.Size(48, 13)
        Me.lblInterval.TabIndex = 19
        Me.lblInterval.Text = "Intervall"
        '
        'picOID
        '
        Me.picOID.ErrorImage = My.Resources.Grey_16
        Me.picOID.Image = My.Resources.Grey_16
        Me.picOID.Location = New System.Drawing.Point(15, 160)
        Me.picOID.Name = "picOID"
        Me.picOID.Size = New System.Drawing.Size(16, 16)
        Me.picOID.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picOID.TabIndex = 22
        Me.picOID.TabStop = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.FromArgb(69, 253, 153)
        Me.Label2.Location = New System.Drawing.Point(47, 158)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(135, 17)
        Me.Label2.TabIndex = 23
        Me.Label2.Text = "SID Security Extension"
        '
        'btnAutoOnOff
        '
        Me.btnAutoOnOff.BackColor = System.Drawing.Color.Transparent
        Me.btnAutoOnOff.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnAutoOnOff.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAutoOnOff.Image = My.Resources.on_24
        Me.btnAutoOnOff.Location = New System.Drawing.Point(8, 281)
        Me.btnAutoOnOff.Name = "btnAutoOnOff"
        Me.btnAutoOnOff.Size = New System.Drawing.Size(31, 24)
        Me.btnAutoOnOff.TabIndex = 24
        Me.btnAutoOnOff.UseVisualStyleBackColor = False
        '
        'tmrAutoStart
        '
        Me.tmrAutoStart.Enabled = True
        Me.tmrAutoStart.Interval = 3000
        '
        'pnlLogg
        '
        Me.pnlLogg.BackColor = System.Drawing.Color.White
        Me.pnlLogg.Controls.Add(Me.txtLogg)
        Me.pnlLogg.ForeColor = System.Drawing.Color.Black
        Me.pnlLogg.Location = New System.Drawing.Point(188, 62)
        Me.pnlLogg.Name = "pnlLogg"
        Me.pnlLogg.Size = New System.Drawing.Size(192, 291)
        Me.pnlLogg.TabIndex = 26
        Me.pnlLogg.Visible = False
        '
        'btnNoSleepOnOff
        '
        Me.btnNoSleepOnOff.BackColor = System.Drawing.Color.Transparent
        Me.btnNoSleepOnOff.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnNoSleepOnOff.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnNoSleepOnOff.Image = My.Resources.on_24
        Me.btnNoSleepOnOff.Location = New System.Drawing.Point(8, 309)
        Me.btnNoSleepOnOff.Name = "btnNoSleepOnOff"
        Me.btnNoSleepOnOff.Size = New System.Drawing.Size(31, 24)
        Me.btnNoSleepOnOff.TabIndex = 27
        Me.btnNoSleepOnOff.UseVisualStyleBackColor = False
        '
        'btnTestDnsAlert
        '
        Me.btnTestDnsAlert.Location = New System.Drawing.Point(3, -1)
        Me.btnTestDnsAlert.Name = "btnTestDnsAlert"
        Me.btnTestDnsAlert.Size = New System.Drawing.Size(80, 23)
        Me.btnTestDnsAlert.TabIndex = 29
        Me.btnTestDnsAlert.Text = "Hent melding"
        Me.btnTestDnsAlert.UseVisualStyleBackColor = True
        '
        'btnOverlayTest
        '
        Me.btnOverlayTest.Location = New System.Drawing.Point(142, -1)
        Me.btnOverlayTest.Name = "btnOverlayTest"
        Me.btnOverlayTest.Size = New System.Drawing.Size(80, 24)
        Me.btnOverlayTest.TabIndex = 30
        Me.btnOverlayTest.Text = "Test melding"
        Me.btnOverlayTest.UseVisualStyleBackColor = True
        '
        'btnVarsleLinjeBrudd
        '
        Me.btnVarsleLinjeBrudd.BackColor = System.Drawing.Color.Transparent
        Me.btnVarsleLinjeBrudd.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnVarsleLinjeBrudd.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnVarsleLinjeBrudd.Image = My.Resources.off_24
        Me.btnVarsleLinjeBrudd.Location = New System.Drawing.Point(8, 337)
        Me.btnVarsleLinjeBrudd.Name = "btnVarsleLinjeBrudd"
        Me.btnVarsleLinjeBrudd.Size = New System.Drawing.Size(31, 24)
        Me.btnVarsleLinjeBrudd.TabIndex = 31
        Me.btnVarsleLinjeBrudd.UseVisualStyleBackColor = False
        '
        'AOVPN_Client
        '
        Me.AcceptButton = Me.btnClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(1, 24, 45)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(264, 405)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.btnVarsleLinjeBrudd)
        Me.Controls.Add(Me.btnOverlayTest)
        Me.Controls.Add(Me.btnTestDnsAlert)
        Me.Controls.Add(Me.lblNoSleepOnOff)
        Me.Controls.Add(Me.btnNoSleepOnOff)
        Me.Controls.Add(Me.pnlLogg)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnAutoOnOff)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.picOID)
        Me.Controls.Add(Me.lblInterval)
        Me.Controls.Add(Me.lblVpnUpToDate)
        Me.Controls.Add(Me.picVpnUpToDate)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.lblVPNRunning)
        Me.Controls.Add(Me.lblVPNExisit)
        Me.Controls.Add(Me.lblUserTrust)
        Me.Controls.Add(Me.lblUserCertificate)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.picVPNRunning)
        Me.Controls.Add(Me.picVPNExisit)
        Me.Controls.Add(Me.picUserTrust)
        Me.Controls.Add(Me.picUserCertificate)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.btnStartVPN)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "AOVPN_Client"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "VPN & Certificate"
        Me.TopMost = True
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picUserCertificate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picUserTrust, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picVPNExisit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picVPNRunning, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picVpnUpToDate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picOID, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlLogg.ResumeLayout(False)
        Me.pnlLogg.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
