<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SmtpConfigForm
    Inherits AccVbLib.AccVbForm

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Private components As System.ComponentModel.IContainer

    Public WithEvents cbCheckServer As System.Windows.Forms.Button
    Public WithEvents rtb As AccVbLib.AccRichTextBoxEx
    Public WithEvents tbSmtpServer As System.Windows.Forms.TextBox
    Public WithEvents tbEmailFrom As System.Windows.Forms.TextBox
    Public WithEvents tbEmailTo As System.Windows.Forms.TextBox
    Public WithEvents tbSmtpPwd As AccVbLib.ctlSecurePwdEdit
    Public WithEvents labSmtpPwd As System.Windows.Forms.Label
    Public WithEvents labSmtpPort As System.Windows.Forms.Label
    Public WithEvents labSmtpServer As System.Windows.Forms.Label
    Public WithEvents labEmailFrom As System.Windows.Forms.Label
    Public WithEvents labEmailTo As System.Windows.Forms.Label
    Public WithEvents tbSmtpUsr As System.Windows.Forms.TextBox
    Public WithEvents labSmtpUsr As System.Windows.Forms.Label
    Public WithEvents NudSmtpPort As System.Windows.Forms.NumericUpDown
    Public WithEvents chbSmtpTLS As System.Windows.Forms.CheckBox
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SmtpConfigForm))
        Me.cbCheckServer = New System.Windows.Forms.Button()
        Me.rtb = New AccVbLib.AccRichTextBoxEx()
        Me.tbSmtpServer = New System.Windows.Forms.TextBox()
        Me.tbEmailFrom = New System.Windows.Forms.TextBox()
        Me.tbEmailTo = New System.Windows.Forms.TextBox()
        Me.tbSmtpUsr = New System.Windows.Forms.TextBox()
        Me.tbSmtpPwd = New AccVbLib.ctlSecurePwdEdit()
        Me.NudSmtpPort = New System.Windows.Forms.NumericUpDown()
        Me.chbSmtpTLS = New System.Windows.Forms.CheckBox()
        Me.labEmailFrom = New System.Windows.Forms.Label()
        Me.labEmailTo = New System.Windows.Forms.Label()
        Me.labSmtpServer = New System.Windows.Forms.Label()
        Me.labSmtpPort = New System.Windows.Forms.Label()
        Me.labSmtpUsr = New System.Windows.Forms.Label()
        Me.labSmtpPwd = New System.Windows.Forms.Label()
        Me.chbEnable = New System.Windows.Forms.CheckBox()
        Me.cbSendEmail = New System.Windows.Forms.Button()
        Me.progress = New AccVbLib.ctlProgressBar()
        Me.labOpenTasks = New System.Windows.Forms.Label()
        Me.SecurityProtocolTypeSelector = New Global.TelveRen.ctlSecurityProtocolTypeSelector()
        Me.chbAcceptAllServerCertificates = New System.Windows.Forms.CheckBox()
        CType(Me.NudSmtpPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cbCheckServer
        '
        Me.cbCheckServer.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbCheckServer.BackColor = System.Drawing.SystemColors.Control
        Me.cbCheckServer.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbCheckServer.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbCheckServer.Image = CType(resources.GetObject("cbCheckServer.Image"), System.Drawing.Image)
        Me.cbCheckServer.Location = New System.Drawing.Point(497, 0)
        Me.cbCheckServer.Name = "cbCheckServer"
        Me.cbCheckServer.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbCheckServer.Size = New System.Drawing.Size(111, 57)
        Me.cbCheckServer.TabIndex = 10
        Me.cbCheckServer.TabStop = False
        Me.cbCheckServer.Text = "Verbindung zum Server prüfen"
        Me.cbCheckServer.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cbCheckServer.UseVisualStyleBackColor = False
        '
        'rtb
        '
        Me.rtb.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.rtb.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.rtb.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtb.Location = New System.Drawing.Point(0, 123)
        Me.rtb.Name = "rtb"
        Me.rtb.ScrollPos = New System.Drawing.Point(0, 0)
        Me.rtb.Size = New System.Drawing.Size(608, 91)
        Me.rtb.TabIndex = 5
        Me.rtb.TabStop = False
        Me.rtb.Text = ""
        Me.rtb.WordWrap = False
        '
        'tbSmtpServer
        '
        Me.tbSmtpServer.AcceptsReturn = True
        Me.tbSmtpServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbSmtpServer.BackColor = System.Drawing.SystemColors.Window
        Me.tbSmtpServer.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbSmtpServer.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbSmtpServer.Location = New System.Drawing.Point(169, 1)
        Me.tbSmtpServer.MaxLength = 0
        Me.tbSmtpServer.Name = "tbSmtpServer"
        Me.tbSmtpServer.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbSmtpServer.Size = New System.Drawing.Size(178, 20)
        Me.tbSmtpServer.TabIndex = 0
        '
        'tbEmailFrom
        '
        Me.tbEmailFrom.AcceptsReturn = True
        Me.tbEmailFrom.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbEmailFrom.BackColor = System.Drawing.SystemColors.Window
        Me.tbEmailFrom.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbEmailFrom.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbEmailFrom.Location = New System.Drawing.Point(169, 63)
        Me.tbEmailFrom.MaxLength = 0
        Me.tbEmailFrom.Name = "tbEmailFrom"
        Me.tbEmailFrom.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbEmailFrom.Size = New System.Drawing.Size(178, 20)
        Me.tbEmailFrom.TabIndex = 3
        '
        'tbEmailTo
        '
        Me.tbEmailTo.AcceptsReturn = True
        Me.tbEmailTo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbEmailTo.BackColor = System.Drawing.SystemColors.Window
        Me.tbEmailTo.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbEmailTo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbEmailTo.Location = New System.Drawing.Point(169, 82)
        Me.tbEmailTo.MaxLength = 0
        Me.tbEmailTo.Name = "tbEmailTo"
        Me.tbEmailTo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbEmailTo.Size = New System.Drawing.Size(178, 20)
        Me.tbEmailTo.TabIndex = 4
        '
        'tbSmtpUsr
        '
        Me.tbSmtpUsr.AcceptsReturn = True
        Me.tbSmtpUsr.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbSmtpUsr.BackColor = System.Drawing.SystemColors.Window
        Me.tbSmtpUsr.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbSmtpUsr.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbSmtpUsr.Location = New System.Drawing.Point(169, 20)
        Me.tbSmtpUsr.MaxLength = 0
        Me.tbSmtpUsr.Name = "tbSmtpUsr"
        Me.tbSmtpUsr.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbSmtpUsr.Size = New System.Drawing.Size(178, 20)
        Me.tbSmtpUsr.TabIndex = 1
        '
        'tbSmtpPwd
        '
        Me.tbSmtpPwd.AllowShow = True
        Me.tbSmtpPwd.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbSmtpPwd.Location = New System.Drawing.Point(169, 39)
        Me.tbSmtpPwd.MaxLength = 0
        Me.tbSmtpPwd.Name = "tbSmtpPwd"
        Me.tbSmtpPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbSmtpPwd.Size = New System.Drawing.Size(178, 20)
        Me.tbSmtpPwd.TabIndex = 2
        Me.tbSmtpPwd.ToolTipText = ""
        '
        'NudSmtpPort
        '
        Me.NudSmtpPort.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NudSmtpPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NudSmtpPort.Location = New System.Drawing.Point(396, 1)
        Me.NudSmtpPort.Maximum = New Decimal(New Integer() {56000, 0, 0, 0})
        Me.NudSmtpPort.Name = "NudSmtpPort"
        Me.NudSmtpPort.Size = New System.Drawing.Size(56, 20)
        Me.NudSmtpPort.TabIndex = 5
        Me.NudSmtpPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NudSmtpPort.Value = New Decimal(New Integer() {587, 0, 0, 0})
        '
        'chbSmtpTLS
        '
        Me.chbSmtpTLS.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chbSmtpTLS.Checked = True
        Me.chbSmtpTLS.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chbSmtpTLS.Location = New System.Drawing.Point(353, 22)
        Me.chbSmtpTLS.Name = "chbSmtpTLS"
        Me.chbSmtpTLS.Size = New System.Drawing.Size(141, 17)
        Me.chbSmtpTLS.TabIndex = 4
        Me.chbSmtpTLS.TabStop = False
        Me.chbSmtpTLS.Text = "SSL/TLS"
        Me.chbSmtpTLS.UseVisualStyleBackColor = True
        '
        'labEmailFrom
        '
        Me.labEmailFrom.BackColor = System.Drawing.SystemColors.Control
        Me.labEmailFrom.Cursor = System.Windows.Forms.Cursors.Default
        Me.labEmailFrom.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labEmailFrom.Location = New System.Drawing.Point(-10, 66)
        Me.labEmailFrom.Name = "labEmailFrom"
        Me.labEmailFrom.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labEmailFrom.Size = New System.Drawing.Size(180, 18)
        Me.labEmailFrom.TabIndex = 5
        Me.labEmailFrom.Text = "E-Mail-Adresse des Absenders:"
        Me.labEmailFrom.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labEmailTo
        '
        Me.labEmailTo.BackColor = System.Drawing.SystemColors.Control
        Me.labEmailTo.Cursor = System.Windows.Forms.Cursors.Default
        Me.labEmailTo.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labEmailTo.Location = New System.Drawing.Point(-7, 85)
        Me.labEmailTo.Name = "labEmailTo"
        Me.labEmailTo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labEmailTo.Size = New System.Drawing.Size(177, 18)
        Me.labEmailTo.TabIndex = 4
        Me.labEmailTo.Text = "E-Mail-Adresse des Empfängers:"
        Me.labEmailTo.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labSmtpServer
        '
        Me.labSmtpServer.BackColor = System.Drawing.SystemColors.Control
        Me.labSmtpServer.Cursor = System.Windows.Forms.Cursors.Default
        Me.labSmtpServer.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labSmtpServer.Location = New System.Drawing.Point(-7, 4)
        Me.labSmtpServer.Name = "labSmtpServer"
        Me.labSmtpServer.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labSmtpServer.Size = New System.Drawing.Size(177, 18)
        Me.labSmtpServer.TabIndex = 6
        Me.labSmtpServer.Text = "Adresse des SMTP-Servers:"
        Me.labSmtpServer.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labSmtpPort
        '
        Me.labSmtpPort.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labSmtpPort.BackColor = System.Drawing.SystemColors.Control
        Me.labSmtpPort.Cursor = System.Windows.Forms.Cursors.Default
        Me.labSmtpPort.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labSmtpPort.Location = New System.Drawing.Point(354, 3)
        Me.labSmtpPort.Name = "labSmtpPort"
        Me.labSmtpPort.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labSmtpPort.Size = New System.Drawing.Size(44, 16)
        Me.labSmtpPort.TabIndex = 7
        Me.labSmtpPort.Text = "Port:"
        Me.labSmtpPort.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labSmtpUsr
        '
        Me.labSmtpUsr.BackColor = System.Drawing.SystemColors.Control
        Me.labSmtpUsr.Cursor = System.Windows.Forms.Cursors.Default
        Me.labSmtpUsr.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labSmtpUsr.Location = New System.Drawing.Point(-7, 23)
        Me.labSmtpUsr.Name = "labSmtpUsr"
        Me.labSmtpUsr.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labSmtpUsr.Size = New System.Drawing.Size(177, 18)
        Me.labSmtpUsr.TabIndex = 16
        Me.labSmtpUsr.Text = "SMTP Benutzername:"
        Me.labSmtpUsr.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labSmtpPwd
        '
        Me.labSmtpPwd.BackColor = System.Drawing.SystemColors.Control
        Me.labSmtpPwd.Cursor = System.Windows.Forms.Cursors.Default
        Me.labSmtpPwd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labSmtpPwd.Location = New System.Drawing.Point(-7, 43)
        Me.labSmtpPwd.Name = "labSmtpPwd"
        Me.labSmtpPwd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labSmtpPwd.Size = New System.Drawing.Size(177, 18)
        Me.labSmtpPwd.TabIndex = 8
        Me.labSmtpPwd.Text = "SMTP Passwort:"
        Me.labSmtpPwd.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'chbEnable
        '
        Me.chbEnable.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chbEnable.Location = New System.Drawing.Point(353, 85)
        Me.chbEnable.Name = "chbEnable"
        Me.chbEnable.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.chbEnable.Size = New System.Drawing.Size(141, 18)
        Me.chbEnable.TabIndex = 3
        Me.chbEnable.TabStop = False
        Me.chbEnable.Text = "Senden freigeben"
        Me.chbEnable.UseVisualStyleBackColor = True
        '
        'cbSendEmail
        '
        Me.cbSendEmail.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbSendEmail.BackColor = System.Drawing.SystemColors.Control
        Me.cbSendEmail.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbSendEmail.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbSendEmail.Image = CType(resources.GetObject("cbSendEmail.Image"), System.Drawing.Image)
        Me.cbSendEmail.Location = New System.Drawing.Point(497, 56)
        Me.cbSendEmail.Name = "cbSendEmail"
        Me.cbSendEmail.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbSendEmail.Size = New System.Drawing.Size(111, 48)
        Me.cbSendEmail.TabIndex = 20
        Me.cbSendEmail.TabStop = False
        Me.cbSendEmail.Tag = ""
        Me.cbSendEmail.Text = "E-Mail senden"
        Me.cbSendEmail.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.cbSendEmail.UseVisualStyleBackColor = False
        '
        'progress
        '
        Me.progress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.progress.BackColor = System.Drawing.Color.Yellow
        Me.progress.ForeColor = System.Drawing.Color.Lime
        Me.progress.Location = New System.Drawing.Point(416, 104)
        Me.progress.Name = "progress"
        Me.progress.Size = New System.Drawing.Size(189, 19)
        Me.progress.TabIndex = 21
        Me.progress.TabStop = False
        '
        'labOpenTasks
        '
        Me.labOpenTasks.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labOpenTasks.Location = New System.Drawing.Point(-140, 104)
        Me.labOpenTasks.Name = "labOpenTasks"
        Me.labOpenTasks.Size = New System.Drawing.Size(553, 20)
        Me.labOpenTasks.TabIndex = 22
        Me.labOpenTasks.Text = "Bitte warten Sie, bis x Mails gesendet wurden"
        Me.labOpenTasks.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.labOpenTasks.Visible = False
        '
        'SecurityProtocolTypeSelector
        '
        Me.SecurityProtocolTypeSelector.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SecurityProtocolTypeSelector.FormattingEnabled = True
        Me.SecurityProtocolTypeSelector.Items.AddRange(New Object() {"SystemDefault", "Ssl3", "Tls", "Tls11", "Tls12", "Tls13"})
        Me.SecurityProtocolTypeSelector.Location = New System.Drawing.Point(353, 35)
        Me.SecurityProtocolTypeSelector.Name = "SecurityProtocolTypeSelector"
        Me.SecurityProtocolTypeSelector.Size = New System.Drawing.Size(141, 21)
        Me.SecurityProtocolTypeSelector.TabIndex = 6
        Me.SecurityProtocolTypeSelector.TabStop = False
        Me.SecurityProtocolTypeSelector.Text = "SystemDefault"
        '
        'chbAcceptAllServerCertificates
        '
        Me.chbAcceptAllServerCertificates.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chbAcceptAllServerCertificates.Location = New System.Drawing.Point(353, 55)
        Me.chbAcceptAllServerCertificates.Name = "chbAcceptAllServerCertificates"
        Me.chbAcceptAllServerCertificates.Size = New System.Drawing.Size(141, 31)
        Me.chbAcceptAllServerCertificates.TabIndex = 23
        Me.chbAcceptAllServerCertificates.TabStop = False
        Me.chbAcceptAllServerCertificates.Text = "Akzeptiere alle Server-Zertifikate"
        Me.chbAcceptAllServerCertificates.UseVisualStyleBackColor = True
        '
        'SmtpConfigForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(608, 214)
        Me.Controls.Add(Me.tbSmtpServer)
        Me.Controls.Add(Me.tbSmtpUsr)
        Me.Controls.Add(Me.NudSmtpPort)
        Me.Controls.Add(Me.SecurityProtocolTypeSelector)
        Me.Controls.Add(Me.tbSmtpPwd)
        Me.Controls.Add(Me.chbEnable)
        Me.Controls.Add(Me.chbSmtpTLS)
        Me.Controls.Add(Me.tbEmailFrom)
        Me.Controls.Add(Me.tbEmailTo)
        Me.Controls.Add(Me.cbCheckServer)
        Me.Controls.Add(Me.cbSendEmail)
        Me.Controls.Add(Me.rtb)
        Me.Controls.Add(Me.progress)
        Me.Controls.Add(Me.labOpenTasks)
        Me.Controls.Add(Me.labSmtpPwd)
        Me.Controls.Add(Me.labSmtpUsr)
        Me.Controls.Add(Me.labSmtpPort)
        Me.Controls.Add(Me.labSmtpServer)
        Me.Controls.Add(Me.labEmailFrom)
        Me.Controls.Add(Me.labEmailTo)
        Me.Controls.Add(Me.chbAcceptAllServerCertificates)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "SmtpConfigForm"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = " Konfiguration SMTP-Client "
        CType(Me.NudSmtpPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Public WithEvents cbSendEmail As System.Windows.Forms.Button
    Public WithEvents chbEnable As System.Windows.Forms.CheckBox
    Friend WithEvents progress As AccVbLib.ctlProgressBar
    Friend WithEvents labOpenTasks As System.Windows.Forms.Label
    Public WithEvents SecurityProtocolTypeSelector As ctlSecurityProtocolTypeSelector
    Public WithEvents chbAcceptAllServerCertificates As CheckBox
End Class
