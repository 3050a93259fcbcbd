<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRegistration
#Region "Windows Form Designer generated code "
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>  _
			Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRegistration))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.pbOemLogo = New System.Windows.Forms.PictureBox()
		Me.labWelcome = New System.Windows.Forms.Label()
		Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
		Me.CtlLanguageSelector1 = New AccVbLib.ctlLanguageSelector()
		Me.labRegistration = New System.Windows.Forms.Label()
		Me.tbAccountRequest = New System.Windows.Forms.TextBox()
		Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
		Me.cbRegister = New System.Windows.Forms.Button()
		Me.cbCreateAccountRequest = New System.Windows.Forms.Button()
		Me.cbCancel = New System.Windows.Forms.Button()
		CType(Me.pbOemLogo, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.TableLayoutPanel1.SuspendLayout()
		Me.SuspendLayout()
		'
		'pbOemLogo
		'
		Me.pbOemLogo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.pbOemLogo.BackColor = System.Drawing.SystemColors.Control
		Me.pbOemLogo.Cursor = System.Windows.Forms.Cursors.Default
		Me.pbOemLogo.ForeColor = System.Drawing.SystemColors.WindowText
		Me.pbOemLogo.Location = New System.Drawing.Point(359, 0)
		Me.pbOemLogo.Name = "pbOemLogo"
		Me.pbOemLogo.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.pbOemLogo.Size = New System.Drawing.Size(177, 56)
		Me.pbOemLogo.TabIndex = 5
		Me.pbOemLogo.TabStop = False
		Me.pbOemLogo.Tag = ";#4#"
		Me.ToolTip1.SetToolTip(Me.pbOemLogo, "www.vendor.example")
		'
		'labWelcome
		'
		Me.labWelcome.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.labWelcome.BackColor = System.Drawing.SystemColors.Control
		Me.labWelcome.Cursor = System.Windows.Forms.Cursors.Default
		Me.labWelcome.ForeColor = System.Drawing.SystemColors.ControlText
		Me.labWelcome.Location = New System.Drawing.Point(4, 18)
		Me.labWelcome.Name = "labWelcome"
		Me.labWelcome.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.labWelcome.Size = New System.Drawing.Size(347, 37)
		Me.labWelcome.TabIndex = 0
		Me.labWelcome.Text = "Herzlich willkommen bei"
		'
		'Timer1
		'
		Me.Timer1.Enabled = True
		Me.Timer1.Interval = 30000
		'
		'CtlLanguageSelector1
		'
		Me.CtlLanguageSelector1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.CtlLanguageSelector1.ButtonCnt = 10
		Me.CtlLanguageSelector1.Location = New System.Drawing.Point(541, 2)
		Me.CtlLanguageSelector1.Name = "CtlLanguageSelector1"
		Me.CtlLanguageSelector1.Size = New System.Drawing.Size(57, 202)
		Me.CtlLanguageSelector1.TabIndex = 7
		'
		'labRegistration
		'
		Me.labRegistration.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.labRegistration.Location = New System.Drawing.Point(4, 61)
		Me.labRegistration.Name = "labRegistration"
		Me.labRegistration.Size = New System.Drawing.Size(532, 142)
		Me.labRegistration.TabIndex = 9
		Me.labRegistration.Tag = "#201#"
		Me.labRegistration.Text = resources.GetString("labRegistration.Text")
		'
		'tbAccountRequest
		'
		Me.tbAccountRequest.AllowDrop = True
		Me.tbAccountRequest.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
		Me.tbAccountRequest.Location = New System.Drawing.Point(4, 209)
		Me.tbAccountRequest.Multiline = True
		Me.tbAccountRequest.Name = "tbAccountRequest"
		Me.tbAccountRequest.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
		Me.tbAccountRequest.Size = New System.Drawing.Size(593, 173)
		Me.tbAccountRequest.TabIndex = 10
		'
		'TableLayoutPanel1
		'
		Me.TableLayoutPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.TableLayoutPanel1.ColumnCount = 3
		Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
		Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
		Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
		Me.TableLayoutPanel1.Controls.Add(Me.cbRegister, 0, 0)
		Me.TableLayoutPanel1.Controls.Add(Me.cbCreateAccountRequest, 0, 0)
		Me.TableLayoutPanel1.Controls.Add(Me.cbCancel, 0, 0)
		Me.TableLayoutPanel1.Location = New System.Drawing.Point(-1, 383)
		Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
		Me.TableLayoutPanel1.RowCount = 1
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
		Me.TableLayoutPanel1.Size = New System.Drawing.Size(604, 42)
		Me.TableLayoutPanel1.TabIndex = 11
		'
		'cbRegister
		'
		Me.cbRegister.BackColor = System.Drawing.SystemColors.Control
		Me.cbRegister.Cursor = System.Windows.Forms.Cursors.Default
		Me.cbRegister.Dock = System.Windows.Forms.DockStyle.Fill
		Me.cbRegister.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cbRegister.Image = CType(resources.GetObject("cbRegister.Image"), System.Drawing.Image)
		Me.cbRegister.ImageAlign = System.Drawing.ContentAlignment.TopCenter
		Me.cbRegister.Location = New System.Drawing.Point(405, 3)
		Me.cbRegister.Name = "cbRegister"
		Me.cbRegister.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cbRegister.Size = New System.Drawing.Size(196, 36)
		Me.cbRegister.TabIndex = 16
		Me.cbRegister.TabStop = False
		Me.cbRegister.Tag = "#200#"
		Me.cbRegister.Text = "Register"
		Me.cbRegister.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.cbRegister.UseVisualStyleBackColor = False
		'
		'cbCreateAccountRequest
		'
		Me.cbCreateAccountRequest.BackColor = System.Drawing.SystemColors.Control
		Me.cbCreateAccountRequest.Cursor = System.Windows.Forms.Cursors.Default
		Me.cbCreateAccountRequest.Dock = System.Windows.Forms.DockStyle.Fill
		Me.cbCreateAccountRequest.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cbCreateAccountRequest.Image = CType(resources.GetObject("cbCreateAccountRequest.Image"), System.Drawing.Image)
		Me.cbCreateAccountRequest.ImageAlign = System.Drawing.ContentAlignment.TopCenter
		Me.cbCreateAccountRequest.Location = New System.Drawing.Point(204, 3)
		Me.cbCreateAccountRequest.Name = "cbCreateAccountRequest"
		Me.cbCreateAccountRequest.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cbCreateAccountRequest.Size = New System.Drawing.Size(195, 36)
		Me.cbCreateAccountRequest.TabIndex = 15
		Me.cbCreateAccountRequest.TabStop = False
		Me.cbCreateAccountRequest.Tag = "#495#"
		Me.cbCreateAccountRequest.Text = "Copy to clipboard"
		Me.cbCreateAccountRequest.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.cbCreateAccountRequest.UseVisualStyleBackColor = False
		'
		'cbCancel
		'
		Me.cbCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cbCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cbCancel.DialogResult = System.Windows.Forms.DialogResult.Abort
		Me.cbCancel.Dock = System.Windows.Forms.DockStyle.Top
		Me.cbCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cbCancel.Image = CType(resources.GetObject("cbCancel.Image"), System.Drawing.Image)
		Me.cbCancel.ImageAlign = System.Drawing.ContentAlignment.TopCenter
		Me.cbCancel.Location = New System.Drawing.Point(3, 3)
		Me.cbCancel.Name = "cbCancel"
		Me.cbCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cbCancel.Size = New System.Drawing.Size(195, 36)
		Me.cbCancel.TabIndex = 14
		Me.cbCancel.TabStop = False
		Me.cbCancel.Tag = "#36#"
		Me.cbCancel.Text = "Cancel"
		Me.cbCancel.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.cbCancel.UseVisualStyleBackColor = False
		'
		'frmRegistration
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(602, 423)
		Me.Controls.Add(Me.TableLayoutPanel1)
		Me.Controls.Add(Me.tbAccountRequest)
		Me.Controls.Add(Me.labRegistration)
		Me.Controls.Add(Me.CtlLanguageSelector1)
		Me.Controls.Add(Me.pbOemLogo)
		Me.Controls.Add(Me.labWelcome)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(3, 22)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.MinimumSize = New System.Drawing.Size(200, 160)
		Me.Name = "frmRegistration"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Software registration dialog"
		CType(Me.pbOemLogo, System.ComponentModel.ISupportInitialize).EndInit()
		Me.TableLayoutPanel1.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents pbOemLogo As System.Windows.Forms.PictureBox
    Public WithEvents labWelcome As System.Windows.Forms.Label
    Friend WithEvents Timer1 As Timer
    Friend WithEvents CtlLanguageSelector1 As AccVbLib.ctlLanguageSelector
    Friend WithEvents labRegistration As Label
    Friend WithEvents tbAccountRequest As TextBox
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Public WithEvents cbRegister As Button
    Public WithEvents cbCreateAccountRequest As Button
    Public WithEvents cbCancel As Button
#End Region

End Class
