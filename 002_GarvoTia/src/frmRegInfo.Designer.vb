<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmRegInfo
#Region "Windows Form Designer generated code "
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRegInfo))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pbOemLogo = New System.Windows.Forms.PictureBox()
        Me.tbRegInfo = New System.Windows.Forms.TextBox()
        Me.cbClose = New System.Windows.Forms.Button()
        CType(Me.pbOemLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pbOemLogo
        '
        Me.pbOemLogo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbOemLogo.Location = New System.Drawing.Point(359, 0)
        Me.pbOemLogo.Name = "pbOemLogo"
        Me.pbOemLogo.Size = New System.Drawing.Size(177, 56)
        Me.pbOemLogo.TabIndex = 2
        Me.pbOemLogo.TabStop = False
        Me.pbOemLogo.Tag = ";#4#"
        Me.ToolTip1.SetToolTip(Me.pbOemLogo, "www.vendor.example")
        '
        'tbRegInfo
        '
        Me.tbRegInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tbRegInfo.Location = New System.Drawing.Point(4, 62)
        Me.tbRegInfo.Multiline = True
        Me.tbRegInfo.Name = "tbRegInfo"
        Me.tbRegInfo.ReadOnly = True
        Me.tbRegInfo.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbRegInfo.Size = New System.Drawing.Size(532, 300)
        Me.tbRegInfo.TabIndex = 0
        Me.tbRegInfo.WordWrap = False
        '
        'cbClose
        '
        Me.cbClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cbClose.Location = New System.Drawing.Point(406, 368)
        Me.cbClose.Name = "cbClose"
        Me.cbClose.Size = New System.Drawing.Size(130, 36)
        Me.cbClose.TabIndex = 1
        Me.cbClose.Tag = "#23#"
        Me.cbClose.Text = "Close"
        Me.cbClose.UseVisualStyleBackColor = True
        '
        'frmRegInfo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cbClose
        Me.ClientSize = New System.Drawing.Size(540, 408)
        Me.Controls.Add(Me.cbClose)
        Me.Controls.Add(Me.tbRegInfo)
        Me.Controls.Add(Me.pbOemLogo)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(300, 200)
        Me.Name = "frmRegInfo"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = " Registration info"
        CType(Me.pbOemLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents pbOemLogo As System.Windows.Forms.PictureBox
    Public WithEvents tbRegInfo As System.Windows.Forms.TextBox
    Public WithEvents cbClose As System.Windows.Forms.Button
#End Region

End Class
