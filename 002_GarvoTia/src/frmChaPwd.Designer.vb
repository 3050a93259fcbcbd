<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmChaPwd
#Region "Windows Form Designer generated code "
	Private components As System.ComponentModel.IContainer
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmChaPwd))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.tbUserName = New System.Windows.Forms.TextBox
		Me.tbPwdRpt = New System.Windows.Forms.TextBox
		Me.tbPwdNew = New System.Windows.Forms.TextBox
		Me.cbCancel = New System.Windows.Forms.Button
		Me.cbApply = New System.Windows.Forms.Button
		Me.tbPwdOld = New System.Windows.Forms.TextBox
		Me.labUserName = New System.Windows.Forms.Label
		Me.labPwdRpt = New System.Windows.Forms.Label
		Me.labPwdNew = New System.Windows.Forms.Label
		Me.labPwdOld = New System.Windows.Forms.Label
		Me.PictureBox1 = New System.Windows.Forms.PictureBox
		CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		Me.tbUserName.AcceptsReturn = True
		Me.tbUserName.BackColor = System.Drawing.SystemColors.Control
		Me.tbUserName.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.tbUserName.ForeColor = System.Drawing.SystemColors.WindowText
		Me.tbUserName.ImeMode = System.Windows.Forms.ImeMode.Disable
		Me.tbUserName.Location = New System.Drawing.Point(141, 23)
		Me.tbUserName.MaxLength = 0
		Me.tbUserName.Name = "tbUserName"
		Me.tbUserName.ReadOnly = True
		Me.tbUserName.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.tbUserName.Size = New System.Drawing.Size(141, 20)
		Me.tbUserName.TabIndex = 8
		Me.tbUserName.TabStop = False
		Me.tbPwdRpt.AcceptsReturn = True
		Me.tbPwdRpt.BackColor = System.Drawing.SystemColors.Window
		Me.tbPwdRpt.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.tbPwdRpt.ForeColor = System.Drawing.SystemColors.WindowText
		Me.tbPwdRpt.ImeMode = System.Windows.Forms.ImeMode.Disable
		Me.tbPwdRpt.Location = New System.Drawing.Point(141, 110)
		Me.tbPwdRpt.MaxLength = 0
		Me.tbPwdRpt.Name = "tbPwdRpt"
		Me.tbPwdRpt.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
		Me.tbPwdRpt.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.tbPwdRpt.Size = New System.Drawing.Size(141, 20)
		Me.tbPwdRpt.TabIndex = 2
		Me.tbPwdNew.AcceptsReturn = True
		Me.tbPwdNew.BackColor = System.Drawing.SystemColors.Window
		Me.tbPwdNew.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.tbPwdNew.ForeColor = System.Drawing.SystemColors.WindowText
		Me.tbPwdNew.ImeMode = System.Windows.Forms.ImeMode.Disable
		Me.tbPwdNew.Location = New System.Drawing.Point(141, 88)
		Me.tbPwdNew.MaxLength = 0
		Me.tbPwdNew.Name = "tbPwdNew"
		Me.tbPwdNew.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
		Me.tbPwdNew.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.tbPwdNew.Size = New System.Drawing.Size(141, 20)
		Me.tbPwdNew.TabIndex = 1
		Me.cbCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cbCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cbCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cbCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cbCancel.Image = CType(resources.GetObject("cbCancel.Image"), System.Drawing.Image)
		Me.cbCancel.ImageAlign = System.Drawing.ContentAlignment.TopCenter
		Me.cbCancel.Location = New System.Drawing.Point(20, 141)
		Me.cbCancel.Name = "cbCancel"
		Me.cbCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cbCancel.Size = New System.Drawing.Size(109, 35)
		Me.cbCancel.TabIndex = 5
		Me.cbCancel.TabStop = False
		Me.cbCancel.Tag = "#36#"
		Me.cbCancel.Text = "Cancel"
		Me.cbCancel.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.cbCancel.UseVisualStyleBackColor = False
		Me.cbApply.BackColor = System.Drawing.SystemColors.Control
		Me.cbApply.Cursor = System.Windows.Forms.Cursors.Default
		Me.cbApply.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cbApply.Image = CType(resources.GetObject("cbApply.Image"), System.Drawing.Image)
		Me.cbApply.ImageAlign = System.Drawing.ContentAlignment.TopCenter
		Me.cbApply.Location = New System.Drawing.Point(141, 141)
		Me.cbApply.Name = "cbApply"
		Me.cbApply.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cbApply.Size = New System.Drawing.Size(141, 35)
		Me.cbApply.TabIndex = 3
		Me.cbApply.TabStop = False
		Me.cbApply.Tag = "#35#"
		Me.cbApply.Text = "Apply"
		Me.cbApply.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.cbApply.UseVisualStyleBackColor = False
		Me.tbPwdOld.AcceptsReturn = True
		Me.tbPwdOld.BackColor = System.Drawing.SystemColors.Window
		Me.tbPwdOld.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.tbPwdOld.ForeColor = System.Drawing.SystemColors.WindowText
		Me.tbPwdOld.ImeMode = System.Windows.Forms.ImeMode.Disable
		Me.tbPwdOld.Location = New System.Drawing.Point(141, 55)
		Me.tbPwdOld.MaxLength = 0
		Me.tbPwdOld.Name = "tbPwdOld"
		Me.tbPwdOld.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
		Me.tbPwdOld.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.tbPwdOld.Size = New System.Drawing.Size(141, 20)
		Me.tbPwdOld.TabIndex = 0
		Me.labUserName.BackColor = System.Drawing.SystemColors.Control
		Me.labUserName.Cursor = System.Windows.Forms.Cursors.Default
		Me.labUserName.ForeColor = System.Drawing.SystemColors.ControlText
		Me.labUserName.Location = New System.Drawing.Point(5, 26)
		Me.labUserName.Name = "labUserName"
		Me.labUserName.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.labUserName.Size = New System.Drawing.Size(129, 17)
		Me.labUserName.TabIndex = 9
		Me.labUserName.Tag = "#102#:"
		Me.labUserName.Text = "User name:"
		Me.labUserName.TextAlign = System.Drawing.ContentAlignment.TopRight
		Me.labPwdRpt.BackColor = System.Drawing.SystemColors.Control
		Me.labPwdRpt.Cursor = System.Windows.Forms.Cursors.Default
		Me.labPwdRpt.ForeColor = System.Drawing.SystemColors.ControlText
		Me.labPwdRpt.Location = New System.Drawing.Point(5, 113)
		Me.labPwdRpt.Name = "labPwdRpt"
		Me.labPwdRpt.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.labPwdRpt.Size = New System.Drawing.Size(129, 17)
		Me.labPwdRpt.TabIndex = 7
		Me.labPwdRpt.Tag = "#150#:"
		Me.labPwdRpt.Text = "Repeat new password:"
		Me.labPwdRpt.TextAlign = System.Drawing.ContentAlignment.TopRight
		Me.labPwdNew.BackColor = System.Drawing.SystemColors.Control
		Me.labPwdNew.Cursor = System.Windows.Forms.Cursors.Default
		Me.labPwdNew.ForeColor = System.Drawing.SystemColors.ControlText
		Me.labPwdNew.Location = New System.Drawing.Point(5, 91)
		Me.labPwdNew.Name = "labPwdNew"
		Me.labPwdNew.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.labPwdNew.Size = New System.Drawing.Size(129, 17)
		Me.labPwdNew.TabIndex = 6
		Me.labPwdNew.Tag = "#149#:"
		Me.labPwdNew.Text = "New password:"
		Me.labPwdNew.TextAlign = System.Drawing.ContentAlignment.TopRight
		Me.labPwdOld.BackColor = System.Drawing.SystemColors.Control
		Me.labPwdOld.Cursor = System.Windows.Forms.Cursors.Default
		Me.labPwdOld.ForeColor = System.Drawing.SystemColors.ControlText
		Me.labPwdOld.Location = New System.Drawing.Point(5, 58)
		Me.labPwdOld.Name = "labPwdOld"
		Me.labPwdOld.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.labPwdOld.Size = New System.Drawing.Size(129, 17)
		Me.labPwdOld.TabIndex = 4
		Me.labPwdOld.Tag = "#148#:"
		Me.labPwdOld.Text = "Old password:"
		Me.labPwdOld.TextAlign = System.Drawing.ContentAlignment.TopRight
		Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
		Me.PictureBox1.Location = New System.Drawing.Point(20, 12)
		Me.PictureBox1.Name = "PictureBox1"
		Me.PictureBox1.Size = New System.Drawing.Size(32, 32)
		Me.PictureBox1.TabIndex = 10
		Me.PictureBox1.TabStop = False
		Me.AcceptButton = Me.cbApply
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.CancelButton = Me.cbCancel
		Me.ClientSize = New System.Drawing.Size(297, 186)
		Me.Controls.Add(Me.PictureBox1)
		Me.Controls.Add(Me.tbUserName)
		Me.Controls.Add(Me.tbPwdRpt)
		Me.Controls.Add(Me.tbPwdNew)
		Me.Controls.Add(Me.cbCancel)
		Me.Controls.Add(Me.cbApply)
		Me.Controls.Add(Me.tbPwdOld)
		Me.Controls.Add(Me.labUserName)
		Me.Controls.Add(Me.labPwdRpt)
		Me.Controls.Add(Me.labPwdNew)
		Me.Controls.Add(Me.labPwdOld)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(3, 22)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmChaPwd"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Tag = " #144#"
		Me.Text = " Change Password"
		CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()
	End Sub
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents tbUserName As System.Windows.Forms.TextBox
	Public WithEvents tbPwdRpt As System.Windows.Forms.TextBox
	Public WithEvents tbPwdNew As System.Windows.Forms.TextBox
	Public WithEvents cbCancel As System.Windows.Forms.Button
	Public WithEvents cbApply As System.Windows.Forms.Button
	Public WithEvents tbPwdOld As System.Windows.Forms.TextBox
	Public WithEvents labUserName As System.Windows.Forms.Label
	Public WithEvents labPwdRpt As System.Windows.Forms.Label
	Public WithEvents labPwdNew As System.Windows.Forms.Label
	Public WithEvents labPwdOld As System.Windows.Forms.Label
	Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
#End Region 
End Class
