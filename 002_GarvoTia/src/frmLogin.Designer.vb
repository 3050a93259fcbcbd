<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLogin
#Region "Windows Form Designer generated code "
	Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
	End Sub
    'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(bDisposing as boolean)
		If bDisposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
        MyBase.Dispose(bDisposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents pbOemLogo As System.Windows.Forms.PictureBox
	Public WithEvents cbCancel As System.Windows.Forms.Button
	Public WithEvents cbOK As System.Windows.Forms.Button
	Public WithEvents tbPassword As System.Windows.Forms.TextBox
	Public WithEvents tbUsername As System.Windows.Forms.TextBox
	Public WithEvents labWelcome As System.Windows.Forms.Label
	Public WithEvents labPwd As System.Windows.Forms.Label
	Public WithEvents labUsrName As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLogin))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pbOemLogo = New System.Windows.Forms.PictureBox
        Me.cbCancel = New System.Windows.Forms.Button
        Me.cbOK = New System.Windows.Forms.Button
        Me.tbPassword = New System.Windows.Forms.TextBox
        Me.tbUsername = New System.Windows.Forms.TextBox
        Me.labWelcome = New System.Windows.Forms.Label
        Me.labPwd = New System.Windows.Forms.Label
        Me.labUsrName = New System.Windows.Forms.Label
        Me.ctlLanguageSelector1 = New AccVbLib.ctlLanguageSelector
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        CType(Me.pbOemLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pbOemLogo
        '
        Me.pbOemLogo.BackColor = System.Drawing.SystemColors.Control
        Me.pbOemLogo.Cursor = System.Windows.Forms.Cursors.Default
        Me.pbOemLogo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.pbOemLogo.Location = New System.Drawing.Point(121, 19)
        Me.pbOemLogo.Name = "pbOemLogo"
        Me.pbOemLogo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.pbOemLogo.Size = New System.Drawing.Size(177, 56)
        Me.pbOemLogo.TabIndex = 7
        Me.pbOemLogo.TabStop = False
        Me.pbOemLogo.Tag = ";#4#"
        '
        'cbCancel
        '
        Me.cbCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cbCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cbCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbCancel.Image = CType(resources.GetObject("cbCancel.Image"), System.Drawing.Image)
        Me.cbCancel.Location = New System.Drawing.Point(15, 190)
        Me.cbCancel.Margin = New System.Windows.Forms.Padding(0)
        Me.cbCancel.Name = "cbCancel"
        Me.cbCancel.Padding = New System.Windows.Forms.Padding(0, 0, 0, 1)
        Me.cbCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbCancel.Size = New System.Drawing.Size(128, 36)
        Me.cbCancel.TabIndex = 6
        Me.cbCancel.TabStop = False
        Me.cbCancel.Tag = " #104#"
        Me.cbCancel.Text = " Quit"
        Me.cbCancel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cbCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cbCancel.UseVisualStyleBackColor = False
        '
        'cbOK
        '
        Me.cbOK.BackColor = System.Drawing.SystemColors.Control
        Me.cbOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbOK.Image = CType(resources.GetObject("cbOK.Image"), System.Drawing.Image)
        Me.cbOK.Location = New System.Drawing.Point(155, 190)
        Me.cbOK.Margin = New System.Windows.Forms.Padding(0)
        Me.cbOK.Name = "cbOK"
        Me.cbOK.Padding = New System.Windows.Forms.Padding(0, 0, 0, 1)
        Me.cbOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbOK.Size = New System.Drawing.Size(141, 36)
        Me.cbOK.TabIndex = 2
        Me.cbOK.TabStop = False
        Me.cbOK.Tag = " #105#"
        Me.cbOK.Text = " Login"
        Me.cbOK.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cbOK.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cbOK.UseVisualStyleBackColor = False
        '
        'tbPassword
        '
        Me.tbPassword.AcceptsReturn = True
        Me.tbPassword.BackColor = System.Drawing.SystemColors.Window
        Me.tbPassword.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbPassword.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbPassword.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.tbPassword.Location = New System.Drawing.Point(155, 154)
        Me.tbPassword.MaxLength = 0
        Me.tbPassword.Name = "tbPassword"
        Me.tbPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbPassword.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbPassword.Size = New System.Drawing.Size(141, 20)
        Me.tbPassword.TabIndex = 1
        '
        'tbUsername
        '
        Me.tbUsername.AcceptsReturn = True
        Me.tbUsername.BackColor = System.Drawing.SystemColors.Window
        Me.tbUsername.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbUsername.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbUsername.Location = New System.Drawing.Point(155, 130)
        Me.tbUsername.MaxLength = 0
        Me.tbUsername.Name = "tbUsername"
        Me.tbUsername.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbUsername.Size = New System.Drawing.Size(141, 20)
        Me.tbUsername.TabIndex = 0
        '
        'labWelcome
        '
        Me.labWelcome.BackColor = System.Drawing.SystemColors.Control
        Me.labWelcome.Cursor = System.Windows.Forms.Cursors.Default
        Me.labWelcome.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labWelcome.Location = New System.Drawing.Point(12, 83)
        Me.labWelcome.Name = "labWelcome"
        Me.labWelcome.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labWelcome.Size = New System.Drawing.Size(317, 37)
        Me.labWelcome.TabIndex = 5
        Me.labWelcome.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'labPwd
        '
        Me.labPwd.BackColor = System.Drawing.SystemColors.Control
        Me.labPwd.Cursor = System.Windows.Forms.Cursors.Default
        Me.labPwd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labPwd.Location = New System.Drawing.Point(12, 157)
        Me.labPwd.Name = "labPwd"
        Me.labPwd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labPwd.Size = New System.Drawing.Size(138, 20)
        Me.labPwd.TabIndex = 4
        Me.labPwd.Tag = "#103#:"
        Me.labPwd.Text = "Password:"
        Me.labPwd.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labUsrName
        '
        Me.labUsrName.BackColor = System.Drawing.SystemColors.Control
        Me.labUsrName.Cursor = System.Windows.Forms.Cursors.Default
        Me.labUsrName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labUsrName.Location = New System.Drawing.Point(12, 133)
        Me.labUsrName.Name = "labUsrName"
        Me.labUsrName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labUsrName.Size = New System.Drawing.Size(138, 20)
        Me.labUsrName.TabIndex = 3
        Me.labUsrName.Tag = "#102#:"
        Me.labUsrName.Text = "Username:"
        Me.labUsrName.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'ctlLanguageSelector1
        '
        Me.ctlLanguageSelector1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ctlLanguageSelector1.ButtonCnt = 12
        Me.ctlLanguageSelector1.Location = New System.Drawing.Point(332, 0)
        Me.ctlLanguageSelector1.Name = "ctlLanguageSelector1"
        Me.ctlLanguageSelector1.Size = New System.Drawing.Size(56, 236)
        Me.ctlLanguageSelector1.TabIndex = 8
        Me.ctlLanguageSelector1.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(40, 34)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(32, 32)
        Me.PictureBox1.TabIndex = 9
        Me.PictureBox1.TabStop = False
        '
        'frmLogin
        '
        Me.AcceptButton = Me.cbOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cbCancel
        Me.ClientSize = New System.Drawing.Size(390, 237)
        Me.ControlBox = False
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.ctlLanguageSelector1)
        Me.Controls.Add(Me.pbOemLogo)
        Me.Controls.Add(Me.cbCancel)
        Me.Controls.Add(Me.cbOK)
        Me.Controls.Add(Me.tbPassword)
        Me.Controls.Add(Me.tbUsername)
        Me.Controls.Add(Me.labWelcome)
        Me.Controls.Add(Me.labPwd)
        Me.Controls.Add(Me.labUsrName)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLogin"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "User Login"
        CType(Me.pbOemLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ctlLanguageSelector1 As AccVbLib.ctlLanguageSelector
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
#End Region
End Class
