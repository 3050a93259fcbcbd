<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUsrMgr
#Region "Windows Form Designer generated code "
    Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUsrMgr))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pbOemLogo = New System.Windows.Forms.PictureBox()
        Me.cbUndoOptionSelect = New System.Windows.Forms.Button()
        Me.cbQuit = New System.Windows.Forms.Button()
        Me.chbCheckBeforeQuit = New System.Windows.Forms.CheckBox()
        Me.frameOptions = New System.Windows.Forms.GroupBox()
        Me.cbInfo = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.cbDisableAllOptions = New System.Windows.Forms.Button()
        Me.cbEnableAllOptions = New System.Windows.Forms.Button()
        Me.clbOptions = New System.Windows.Forms.CheckedListBox()
        Me.frameUsrClasses = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.tbNewUsrClass = New System.Windows.Forms.TextBox()
        Me.cbAddUsrClass = New System.Windows.Forms.Button()
        Me.lbUsrClasses = New System.Windows.Forms.ListBox()
        Me.cbDeleteUsrClass = New System.Windows.Forms.Button()
        Me.frameUsrAccounts = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.lbUsrAccounts = New System.Windows.Forms.ListBox()
        Me.cbDeleteUsrAccount = New System.Windows.Forms.Button()
        Me.tbNewUsrAccount = New System.Windows.Forms.TextBox()
        Me.cbAddUsrAccount = New System.Windows.Forms.Button()
        Me.tbNewPwd = New System.Windows.Forms.TextBox()
        Me.cbNewPwd = New System.Windows.Forms.Button()
        Me.TableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        CType(Me.pbOemLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.frameOptions.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.frameUsrClasses.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.frameUsrAccounts.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.TableLayoutPanel4.SuspendLayout()
        Me.SuspendLayout()
        '
        'pbOemLogo
        '
        Me.pbOemLogo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbOemLogo.BackColor = System.Drawing.SystemColors.Control
        Me.pbOemLogo.Cursor = System.Windows.Forms.Cursors.Default
        Me.pbOemLogo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.pbOemLogo.Location = New System.Drawing.Point(354, 463)
        Me.pbOemLogo.Name = "pbOemLogo"
        Me.pbOemLogo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TableLayoutPanel4.SetRowSpan(Me.pbOemLogo, 2)
        Me.pbOemLogo.Size = New System.Drawing.Size(328, 50)
        Me.pbOemLogo.TabIndex = 20
        Me.pbOemLogo.TabStop = False
        Me.pbOemLogo.Tag = ";#4#"
        Me.ToolTip1.SetToolTip(Me.pbOemLogo, "www.vendor.example")
        '
        'cbUndoOptionSelect
        '
        Me.cbUndoOptionSelect.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.cbUndoOptionSelect.Image = CType(resources.GetObject("cbUndoOptionSelect.Image"), System.Drawing.Image)
        Me.cbUndoOptionSelect.Location = New System.Drawing.Point(302, 403)
        Me.cbUndoOptionSelect.Margin = New System.Windows.Forms.Padding(0)
        Me.cbUndoOptionSelect.Name = "cbUndoOptionSelect"
        Me.cbUndoOptionSelect.Size = New System.Drawing.Size(24, 26)
        Me.cbUndoOptionSelect.TabIndex = 17
        Me.cbUndoOptionSelect.Tag = ";#37#"
        Me.cbUndoOptionSelect.UseVisualStyleBackColor = True
        '
        'cbQuit
        '
        Me.cbQuit.BackColor = System.Drawing.SystemColors.Control
        Me.cbQuit.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbQuit.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cbQuit.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbQuit.Location = New System.Drawing.Point(11, 489)
        Me.cbQuit.Margin = New System.Windows.Forms.Padding(11, 3, 3, 3)
        Me.cbQuit.Name = "cbQuit"
        Me.cbQuit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbQuit.Size = New System.Drawing.Size(153, 24)
        Me.cbQuit.TabIndex = 6
        Me.cbQuit.TabStop = False
        Me.cbQuit.Tag = "#23#"
        Me.cbQuit.Text = "Close"
        Me.cbQuit.UseVisualStyleBackColor = False
        '
        'chbCheckBeforeQuit
        '
        Me.chbCheckBeforeQuit.BackColor = System.Drawing.SystemColors.Control
        Me.chbCheckBeforeQuit.Checked = True
        Me.chbCheckBeforeQuit.CheckState = System.Windows.Forms.CheckState.Checked
        Me.TableLayoutPanel4.SetColumnSpan(Me.chbCheckBeforeQuit, 2)
        Me.chbCheckBeforeQuit.Cursor = System.Windows.Forms.Cursors.Default
        Me.chbCheckBeforeQuit.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chbCheckBeforeQuit.Location = New System.Drawing.Point(12, 465)
        Me.chbCheckBeforeQuit.Margin = New System.Windows.Forms.Padding(12, 5, 3, 1)
        Me.chbCheckBeforeQuit.Name = "chbCheckBeforeQuit"
        Me.chbCheckBeforeQuit.Padding = New System.Windows.Forms.Padding(0, 0, 0, 1)
        Me.chbCheckBeforeQuit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chbCheckBeforeQuit.Size = New System.Drawing.Size(323, 20)
        Me.chbCheckBeforeQuit.TabIndex = 18
        Me.chbCheckBeforeQuit.TabStop = False
        Me.chbCheckBeforeQuit.Tag = "#34#"
        Me.chbCheckBeforeQuit.Text = "Check data when closing the dialogue window"
        Me.chbCheckBeforeQuit.UseVisualStyleBackColor = False
        '
        'frameOptions
        '
        Me.frameOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.frameOptions.BackColor = System.Drawing.SystemColors.Control
        Me.frameOptions.Controls.Add(Me.cbInfo)
        Me.frameOptions.Controls.Add(Me.TableLayoutPanel1)
        Me.frameOptions.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frameOptions.Location = New System.Drawing.Point(343, 3)
        Me.frameOptions.Name = "frameOptions"
        Me.frameOptions.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frameOptions.Size = New System.Drawing.Size(339, 454)
        Me.frameOptions.TabIndex = 14
        Me.frameOptions.TabStop = False
        Me.frameOptions.Tag = "#26#"
        Me.frameOptions.Text = "Options"
        Me.frameOptions.Visible = False
        '
        'cbInfo
        '
        Me.cbInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbInfo.Image = CType(resources.GetObject("cbInfo.Image"), System.Drawing.Image)
        Me.cbInfo.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.cbInfo.Location = New System.Drawing.Point(311, 0)
        Me.cbInfo.Name = "cbInfo"
        Me.cbInfo.Size = New System.Drawing.Size(22, 23)
        Me.cbInfo.TabIndex = 99
        Me.cbInfo.TabStop = False
        Me.cbInfo.UseVisualStyleBackColor = True
        Me.cbInfo.Visible = False
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.cbDisableAllOptions, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.cbEnableAllOptions, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.clbOptions, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.cbUndoOptionSelect, 2, 1)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(6, 19)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(326, 429)
        Me.TableLayoutPanel1.TabIndex = 19
        '
        'cbDisableAllOptions
        '
        Me.cbDisableAllOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbDisableAllOptions.AutoSize = True
        Me.cbDisableAllOptions.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.cbDisableAllOptions.BackColor = System.Drawing.SystemColors.Control
        Me.cbDisableAllOptions.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbDisableAllOptions.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbDisableAllOptions.Image = CType(resources.GetObject("cbDisableAllOptions.Image"), System.Drawing.Image)
        Me.cbDisableAllOptions.Location = New System.Drawing.Point(151, 403)
        Me.cbDisableAllOptions.Margin = New System.Windows.Forms.Padding(0)
        Me.cbDisableAllOptions.MinimumSize = New System.Drawing.Size(0, 26)
        Me.cbDisableAllOptions.Name = "cbDisableAllOptions"
        Me.cbDisableAllOptions.Padding = New System.Windows.Forms.Padding(0, 0, 0, 1)
        Me.cbDisableAllOptions.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbDisableAllOptions.Size = New System.Drawing.Size(151, 26)
        Me.cbDisableAllOptions.TabIndex = 16
        Me.cbDisableAllOptions.TabStop = False
        Me.cbDisableAllOptions.Tag = "#33#"
        Me.cbDisableAllOptions.Text = "disable all"
        Me.cbDisableAllOptions.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cbDisableAllOptions.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cbDisableAllOptions.UseVisualStyleBackColor = False
        '
        'cbEnableAllOptions
        '
        Me.cbEnableAllOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbEnableAllOptions.AutoSize = True
        Me.cbEnableAllOptions.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.cbEnableAllOptions.BackColor = System.Drawing.SystemColors.Control
        Me.cbEnableAllOptions.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbEnableAllOptions.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbEnableAllOptions.Image = CType(resources.GetObject("cbEnableAllOptions.Image"), System.Drawing.Image)
        Me.cbEnableAllOptions.Location = New System.Drawing.Point(0, 403)
        Me.cbEnableAllOptions.Margin = New System.Windows.Forms.Padding(0)
        Me.cbEnableAllOptions.MinimumSize = New System.Drawing.Size(0, 26)
        Me.cbEnableAllOptions.Name = "cbEnableAllOptions"
        Me.cbEnableAllOptions.Padding = New System.Windows.Forms.Padding(0, 0, 0, 1)
        Me.cbEnableAllOptions.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbEnableAllOptions.Size = New System.Drawing.Size(151, 26)
        Me.cbEnableAllOptions.TabIndex = 15
        Me.cbEnableAllOptions.TabStop = False
        Me.cbEnableAllOptions.Tag = "#32#"
        Me.cbEnableAllOptions.Text = "enable all"
        Me.cbEnableAllOptions.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cbEnableAllOptions.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cbEnableAllOptions.UseVisualStyleBackColor = False
        '
        'clbOptions
        '
        Me.clbOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.clbOptions.BackColor = System.Drawing.SystemColors.Window
        Me.clbOptions.CheckOnClick = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.clbOptions, 3)
        Me.clbOptions.Cursor = System.Windows.Forms.Cursors.Default
        Me.clbOptions.ForeColor = System.Drawing.SystemColors.WindowText
        Me.clbOptions.IntegralHeight = False
        Me.clbOptions.Location = New System.Drawing.Point(0, 0)
        Me.clbOptions.Margin = New System.Windows.Forms.Padding(0)
        Me.clbOptions.Name = "clbOptions"
        Me.clbOptions.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.clbOptions.Size = New System.Drawing.Size(326, 403)
        Me.clbOptions.Sorted = True
        Me.clbOptions.TabIndex = 4
        '
        'frameUsrClasses
        '
        Me.frameUsrClasses.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.frameUsrClasses.AutoSize = True
        Me.frameUsrClasses.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.frameUsrClasses.BackColor = System.Drawing.SystemColors.Control
        Me.frameUsrClasses.Controls.Add(Me.TableLayoutPanel2)
        Me.frameUsrClasses.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frameUsrClasses.Location = New System.Drawing.Point(173, 3)
        Me.frameUsrClasses.Name = "frameUsrClasses"
        Me.frameUsrClasses.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frameUsrClasses.Size = New System.Drawing.Size(164, 454)
        Me.frameUsrClasses.TabIndex = 11
        Me.frameUsrClasses.TabStop = False
        Me.frameUsrClasses.Tag = "#25#"
        Me.frameUsrClasses.Text = "Classes"
        Me.frameUsrClasses.Visible = False
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel2.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel2.ColumnCount = 1
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.tbNewUsrClass, 0, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.cbAddUsrClass, 0, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.lbUsrClasses, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.cbDeleteUsrClass, 0, 1)
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(6, 19)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 4
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(152, 429)
        Me.TableLayoutPanel2.TabIndex = 19
        '
        'tbNewUsrClass
        '
        Me.tbNewUsrClass.AcceptsReturn = True
        Me.tbNewUsrClass.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbNewUsrClass.BackColor = System.Drawing.SystemColors.Window
        Me.tbNewUsrClass.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbNewUsrClass.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbNewUsrClass.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.tbNewUsrClass.Location = New System.Drawing.Point(0, 371)
        Me.tbNewUsrClass.Margin = New System.Windows.Forms.Padding(0, 6, 0, 0)
        Me.tbNewUsrClass.MaxLength = 0
        Me.tbNewUsrClass.Name = "tbNewUsrClass"
        Me.tbNewUsrClass.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbNewUsrClass.Size = New System.Drawing.Size(152, 20)
        Me.tbNewUsrClass.TabIndex = 3
        '
        'cbAddUsrClass
        '
        Me.cbAddUsrClass.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbAddUsrClass.AutoSize = True
        Me.cbAddUsrClass.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.cbAddUsrClass.BackColor = System.Drawing.SystemColors.Control
        Me.cbAddUsrClass.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbAddUsrClass.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbAddUsrClass.Image = CType(resources.GetObject("cbAddUsrClass.Image"), System.Drawing.Image)
        Me.cbAddUsrClass.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.cbAddUsrClass.Location = New System.Drawing.Point(0, 391)
        Me.cbAddUsrClass.Margin = New System.Windows.Forms.Padding(0)
        Me.cbAddUsrClass.MinimumSize = New System.Drawing.Size(0, 38)
        Me.cbAddUsrClass.Name = "cbAddUsrClass"
        Me.cbAddUsrClass.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbAddUsrClass.Size = New System.Drawing.Size(152, 38)
        Me.cbAddUsrClass.TabIndex = 12
        Me.cbAddUsrClass.TabStop = False
        Me.cbAddUsrClass.Tag = "#29#"
        Me.cbAddUsrClass.Text = "add user class"
        Me.cbAddUsrClass.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cbAddUsrClass.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.cbAddUsrClass.UseVisualStyleBackColor = False
        '
        'lbUsrClasses
        '
        Me.lbUsrClasses.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lbUsrClasses.BackColor = System.Drawing.SystemColors.Window
        Me.lbUsrClasses.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbUsrClasses.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lbUsrClasses.IntegralHeight = False
        Me.lbUsrClasses.Location = New System.Drawing.Point(0, 0)
        Me.lbUsrClasses.Margin = New System.Windows.Forms.Padding(0)
        Me.lbUsrClasses.Name = "lbUsrClasses"
        Me.lbUsrClasses.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lbUsrClasses.Size = New System.Drawing.Size(152, 327)
        Me.lbUsrClasses.Sorted = True
        Me.lbUsrClasses.TabIndex = 2
        '
        'cbDeleteUsrClass
        '
        Me.cbDeleteUsrClass.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbDeleteUsrClass.AutoSize = True
        Me.cbDeleteUsrClass.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.cbDeleteUsrClass.BackColor = System.Drawing.SystemColors.Control
        Me.cbDeleteUsrClass.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbDeleteUsrClass.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbDeleteUsrClass.Image = CType(resources.GetObject("cbDeleteUsrClass.Image"), System.Drawing.Image)
        Me.cbDeleteUsrClass.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.cbDeleteUsrClass.Location = New System.Drawing.Point(0, 327)
        Me.cbDeleteUsrClass.Margin = New System.Windows.Forms.Padding(0)
        Me.cbDeleteUsrClass.MinimumSize = New System.Drawing.Size(0, 38)
        Me.cbDeleteUsrClass.Name = "cbDeleteUsrClass"
        Me.cbDeleteUsrClass.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbDeleteUsrClass.Size = New System.Drawing.Size(152, 38)
        Me.cbDeleteUsrClass.TabIndex = 13
        Me.cbDeleteUsrClass.TabStop = False
        Me.cbDeleteUsrClass.Tag = "#31#"
        Me.cbDeleteUsrClass.Text = "delete user class"
        Me.cbDeleteUsrClass.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cbDeleteUsrClass.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.cbDeleteUsrClass.UseVisualStyleBackColor = False
        '
        'frameUsrAccounts
        '
        Me.frameUsrAccounts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.frameUsrAccounts.AutoSize = True
        Me.frameUsrAccounts.BackColor = System.Drawing.SystemColors.Control
        Me.frameUsrAccounts.Controls.Add(Me.TableLayoutPanel3)
        Me.frameUsrAccounts.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frameUsrAccounts.Location = New System.Drawing.Point(3, 3)
        Me.frameUsrAccounts.Name = "frameUsrAccounts"
        Me.frameUsrAccounts.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frameUsrAccounts.Size = New System.Drawing.Size(164, 454)
        Me.frameUsrAccounts.TabIndex = 7
        Me.frameUsrAccounts.TabStop = False
        Me.frameUsrAccounts.Tag = "#24#"
        Me.frameUsrAccounts.Text = "User"
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel3.ColumnCount = 1
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.lbUsrAccounts, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.cbDeleteUsrAccount, 0, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.tbNewUsrAccount, 0, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.cbAddUsrAccount, 0, 3)
        Me.TableLayoutPanel3.Controls.Add(Me.tbNewPwd, 0, 4)
        Me.TableLayoutPanel3.Controls.Add(Me.cbNewPwd, 0, 5)
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(8, 19)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 6
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(150, 429)
        Me.TableLayoutPanel3.TabIndex = 21
        '
        'lbUsrAccounts
        '
        Me.lbUsrAccounts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lbUsrAccounts.BackColor = System.Drawing.SystemColors.Window
        Me.lbUsrAccounts.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbUsrAccounts.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lbUsrAccounts.IntegralHeight = False
        Me.lbUsrAccounts.Location = New System.Drawing.Point(0, 0)
        Me.lbUsrAccounts.Margin = New System.Windows.Forms.Padding(0)
        Me.lbUsrAccounts.Name = "lbUsrAccounts"
        Me.lbUsrAccounts.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lbUsrAccounts.Size = New System.Drawing.Size(150, 263)
        Me.lbUsrAccounts.Sorted = True
        Me.lbUsrAccounts.TabIndex = 5
        '
        'cbDeleteUsrAccount
        '
        Me.cbDeleteUsrAccount.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbDeleteUsrAccount.AutoSize = True
        Me.cbDeleteUsrAccount.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.cbDeleteUsrAccount.BackColor = System.Drawing.SystemColors.Control
        Me.cbDeleteUsrAccount.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbDeleteUsrAccount.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbDeleteUsrAccount.Image = CType(resources.GetObject("cbDeleteUsrAccount.Image"), System.Drawing.Image)
        Me.cbDeleteUsrAccount.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.cbDeleteUsrAccount.Location = New System.Drawing.Point(0, 263)
        Me.cbDeleteUsrAccount.Margin = New System.Windows.Forms.Padding(0)
        Me.cbDeleteUsrAccount.MinimumSize = New System.Drawing.Size(0, 38)
        Me.cbDeleteUsrAccount.Name = "cbDeleteUsrAccount"
        Me.cbDeleteUsrAccount.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbDeleteUsrAccount.Size = New System.Drawing.Size(150, 38)
        Me.cbDeleteUsrAccount.TabIndex = 9
        Me.cbDeleteUsrAccount.TabStop = False
        Me.cbDeleteUsrAccount.Tag = "#30#"
        Me.cbDeleteUsrAccount.Text = "delete user account"
        Me.cbDeleteUsrAccount.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cbDeleteUsrAccount.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.cbDeleteUsrAccount.UseVisualStyleBackColor = False
        '
        'tbNewUsrAccount
        '
        Me.tbNewUsrAccount.AcceptsReturn = True
        Me.tbNewUsrAccount.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbNewUsrAccount.BackColor = System.Drawing.SystemColors.Window
        Me.tbNewUsrAccount.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbNewUsrAccount.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbNewUsrAccount.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.tbNewUsrAccount.Location = New System.Drawing.Point(0, 307)
        Me.tbNewUsrAccount.Margin = New System.Windows.Forms.Padding(0, 6, 0, 0)
        Me.tbNewUsrAccount.MaxLength = 0
        Me.tbNewUsrAccount.Name = "tbNewUsrAccount"
        Me.tbNewUsrAccount.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbNewUsrAccount.Size = New System.Drawing.Size(150, 20)
        Me.tbNewUsrAccount.TabIndex = 0
        '
        'cbAddUsrAccount
        '
        Me.cbAddUsrAccount.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbAddUsrAccount.AutoSize = True
        Me.cbAddUsrAccount.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.cbAddUsrAccount.BackColor = System.Drawing.SystemColors.Control
        Me.cbAddUsrAccount.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbAddUsrAccount.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbAddUsrAccount.Image = CType(resources.GetObject("cbAddUsrAccount.Image"), System.Drawing.Image)
        Me.cbAddUsrAccount.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.cbAddUsrAccount.Location = New System.Drawing.Point(0, 327)
        Me.cbAddUsrAccount.Margin = New System.Windows.Forms.Padding(0)
        Me.cbAddUsrAccount.MinimumSize = New System.Drawing.Size(0, 38)
        Me.cbAddUsrAccount.Name = "cbAddUsrAccount"
        Me.cbAddUsrAccount.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbAddUsrAccount.Size = New System.Drawing.Size(150, 38)
        Me.cbAddUsrAccount.TabIndex = 8
        Me.cbAddUsrAccount.TabStop = False
        Me.cbAddUsrAccount.Tag = "#28#"
        Me.cbAddUsrAccount.Text = "add user account"
        Me.cbAddUsrAccount.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cbAddUsrAccount.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.cbAddUsrAccount.UseVisualStyleBackColor = False
        '
        'tbNewPwd
        '
        Me.tbNewPwd.AcceptsReturn = True
        Me.tbNewPwd.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbNewPwd.BackColor = System.Drawing.SystemColors.Window
        Me.tbNewPwd.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbNewPwd.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbNewPwd.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.tbNewPwd.Location = New System.Drawing.Point(0, 371)
        Me.tbNewPwd.Margin = New System.Windows.Forms.Padding(0, 6, 0, 0)
        Me.tbNewPwd.MaxLength = 0
        Me.tbNewPwd.Name = "tbNewPwd"
        Me.tbNewPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbNewPwd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbNewPwd.Size = New System.Drawing.Size(150, 20)
        Me.tbNewPwd.TabIndex = 1
        '
        'cbNewPwd
        '
        Me.cbNewPwd.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbNewPwd.AutoSize = True
        Me.cbNewPwd.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.cbNewPwd.BackColor = System.Drawing.SystemColors.Control
        Me.cbNewPwd.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbNewPwd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbNewPwd.Image = CType(resources.GetObject("cbNewPwd.Image"), System.Drawing.Image)
        Me.cbNewPwd.Location = New System.Drawing.Point(0, 391)
        Me.cbNewPwd.Margin = New System.Windows.Forms.Padding(0)
        Me.cbNewPwd.MinimumSize = New System.Drawing.Size(0, 38)
        Me.cbNewPwd.Name = "cbNewPwd"
        Me.cbNewPwd.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.cbNewPwd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbNewPwd.Size = New System.Drawing.Size(150, 38)
        Me.cbNewPwd.TabIndex = 10
        Me.cbNewPwd.TabStop = False
        Me.cbNewPwd.Tag = "#27#;#180#"
        Me.cbNewPwd.Text = "new password"
        Me.cbNewPwd.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cbNewPwd.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cbNewPwd.UseVisualStyleBackColor = False
        '
        'TableLayoutPanel4
        '
        Me.TableLayoutPanel4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel4.ColumnCount = 3
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 24.85549!))
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 24.85549!))
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.1497!))
        Me.TableLayoutPanel4.Controls.Add(Me.frameUsrAccounts, 0, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.pbOemLogo, 2, 1)
        Me.TableLayoutPanel4.Controls.Add(Me.frameUsrClasses, 1, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.frameOptions, 2, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.chbCheckBeforeQuit, 0, 1)
        Me.TableLayoutPanel4.Controls.Add(Me.cbQuit, 0, 2)
        Me.TableLayoutPanel4.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel4.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel4.Name = "TableLayoutPanel4"
        Me.TableLayoutPanel4.RowCount = 3
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel4.Size = New System.Drawing.Size(685, 516)
        Me.TableLayoutPanel4.TabIndex = 21
        '
        'frmUsrMgr
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cbQuit
        Me.ClientSize = New System.Drawing.Size(685, 515)
        Me.Controls.Add(Me.TableLayoutPanel4)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(500, 300)
        Me.Name = "frmUsrMgr"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Text = "User Manager"
        CType(Me.pbOemLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.frameOptions.ResumeLayout(False)
        Me.frameOptions.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.frameUsrClasses.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.frameUsrAccounts.ResumeLayout(False)
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        Me.TableLayoutPanel4.ResumeLayout(False)
        Me.TableLayoutPanel4.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
	Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents cbQuit As System.Windows.Forms.Button
    Public WithEvents chbCheckBeforeQuit As System.Windows.Forms.CheckBox
    Public WithEvents clbOptions As System.Windows.Forms.CheckedListBox
    Public WithEvents frameOptions As System.Windows.Forms.GroupBox
    Public WithEvents cbAddUsrClass As System.Windows.Forms.Button
    Public WithEvents tbNewUsrClass As System.Windows.Forms.TextBox
    Public WithEvents cbDeleteUsrClass As System.Windows.Forms.Button
    Public WithEvents lbUsrClasses As System.Windows.Forms.ListBox
    Public WithEvents frameUsrClasses As System.Windows.Forms.GroupBox
    Public WithEvents cbNewPwd As System.Windows.Forms.Button
    Public WithEvents tbNewPwd As System.Windows.Forms.TextBox
    Public WithEvents cbAddUsrAccount As System.Windows.Forms.Button
    Public WithEvents tbNewUsrAccount As System.Windows.Forms.TextBox
    Public WithEvents cbDeleteUsrAccount As System.Windows.Forms.Button
    Public WithEvents lbUsrAccounts As System.Windows.Forms.ListBox
    Public WithEvents frameUsrAccounts As System.Windows.Forms.GroupBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TableLayoutPanel4 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Public WithEvents pbOemLogo As System.Windows.Forms.PictureBox
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Public WithEvents cbDisableAllOptions As System.Windows.Forms.Button
    Public WithEvents cbEnableAllOptions As System.Windows.Forms.Button
    Friend WithEvents cbUndoOptionSelect As System.Windows.Forms.Button
    Friend WithEvents cbInfo As System.Windows.Forms.Button
#End Region
End Class
