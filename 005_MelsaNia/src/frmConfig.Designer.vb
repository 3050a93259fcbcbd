<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfig
#Region "Windows Form Designer generated code "
    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents tbRcpListenPort As System.Windows.Forms.TextBox
    Public WithEvents tbRcpPwd As AccVbLib.ctlSecurePwdEdit
    Public WithEvents labRcpPwd As System.Windows.Forms.Label
    Public WithEvents labRcpListenPort As System.Windows.Forms.Label
    Public WithEvents gbAmsRcp As System.Windows.Forms.GroupBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfig))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.gbAmsRcp = New System.Windows.Forms.GroupBox()
        Me.tbRcpListenPort = New System.Windows.Forms.TextBox()
        Me.tbRcpPwd = New AccVbLib.ctlSecurePwdEdit()
        Me.labRcpPwd = New System.Windows.Forms.Label()
        Me.labRcpListenPort = New System.Windows.Forms.Label()
        Me.cbShowHelp = New System.Windows.Forms.Button()
        Me.ctlLanguageSelector1 = New AccVbLib.ctlLanguageSelector()
        Me.gbAmsRcp.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbAmsRcp
        '
        Me.gbAmsRcp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbAmsRcp.BackColor = System.Drawing.SystemColors.Control
        Me.gbAmsRcp.Controls.Add(Me.tbRcpListenPort)
        Me.gbAmsRcp.Controls.Add(Me.tbRcpPwd)
        Me.gbAmsRcp.Controls.Add(Me.labRcpPwd)
        Me.gbAmsRcp.Controls.Add(Me.labRcpListenPort)
        Me.gbAmsRcp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.gbAmsRcp.Location = New System.Drawing.Point(3, 39)
        Me.gbAmsRcp.Name = "gbAmsRcp"
        Me.gbAmsRcp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.gbAmsRcp.Size = New System.Drawing.Size(305, 68)
        Me.gbAmsRcp.TabIndex = 0
        Me.gbAmsRcp.TabStop = False
        Me.gbAmsRcp.Tag = "#34#"
        Me.gbAmsRcp.Text = "AMS_RCP-Konfiguration"
        '
        'tbRcpListenPort
        '
        Me.tbRcpListenPort.AcceptsReturn = True
        Me.tbRcpListenPort.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbRcpListenPort.BackColor = System.Drawing.SystemColors.Window
        Me.tbRcpListenPort.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbRcpListenPort.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbRcpListenPort.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.tbRcpListenPort.Location = New System.Drawing.Point(110, 18)
        Me.tbRcpListenPort.MaxLength = 5
        Me.tbRcpListenPort.Name = "tbRcpListenPort"
        Me.tbRcpListenPort.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbRcpListenPort.Size = New System.Drawing.Size(188, 20)
        Me.tbRcpListenPort.TabIndex = 2
        Me.tbRcpListenPort.Text = "23"
        '
        'tbRcpPwd
        '
        Me.tbRcpPwd.AllowShow = True
        Me.tbRcpPwd.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbRcpPwd.Location = New System.Drawing.Point(110, 39)
        Me.tbRcpPwd.MaxLength = 0
        Me.tbRcpPwd.Name = "tbRcpPwd"
        Me.tbRcpPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbRcpPwd.Size = New System.Drawing.Size(188, 20)
        Me.tbRcpPwd.TabIndex = 1
        Me.tbRcpPwd.ToolTipText = ""
        '
        'labRcpPwd
        '
        Me.labRcpPwd.BackColor = System.Drawing.SystemColors.Control
        Me.labRcpPwd.Cursor = System.Windows.Forms.Cursors.Default
        Me.labRcpPwd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labRcpPwd.Location = New System.Drawing.Point(7, 42)
        Me.labRcpPwd.Name = "labRcpPwd"
        Me.labRcpPwd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labRcpPwd.Size = New System.Drawing.Size(101, 16)
        Me.labRcpPwd.TabIndex = 4
        Me.labRcpPwd.Tag = "#36#:"
        Me.labRcpPwd.Text = "Passwort für Login:"
        Me.labRcpPwd.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labRcpListenPort
        '
        Me.labRcpListenPort.BackColor = System.Drawing.SystemColors.Control
        Me.labRcpListenPort.Cursor = System.Windows.Forms.Cursors.Default
        Me.labRcpListenPort.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labRcpListenPort.Location = New System.Drawing.Point(35, 21)
        Me.labRcpListenPort.Name = "labRcpListenPort"
        Me.labRcpListenPort.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labRcpListenPort.Size = New System.Drawing.Size(73, 16)
        Me.labRcpListenPort.TabIndex = 3
        Me.labRcpListenPort.Tag = "#35#:"
        Me.labRcpListenPort.Text = "TCP/IP-Port:"
        Me.labRcpListenPort.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'cbShowHelp
        '
        Me.cbShowHelp.Image = CType(resources.GetObject("cbShowHelp.Image"), System.Drawing.Image)
        Me.cbShowHelp.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cbShowHelp.Location = New System.Drawing.Point(3, 2)
        Me.cbShowHelp.Name = "cbShowHelp"
        Me.cbShowHelp.Size = New System.Drawing.Size(106, 22)
        Me.cbShowHelp.TabIndex = 6
        Me.cbShowHelp.Tag = "#72#"
        Me.cbShowHelp.Text = "Hilfe"
        Me.cbShowHelp.UseVisualStyleBackColor = True
        '
        'ctlLanguageSelector1
        '
        Me.ctlLanguageSelector1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ctlLanguageSelector1.ButtonCnt = 10
        Me.ctlLanguageSelector1.Location = New System.Drawing.Point(314, 2)
        Me.ctlLanguageSelector1.Name = "ctlLanguageSelector1"
        Me.ctlLanguageSelector1.Size = New System.Drawing.Size(58, 104)
        Me.ctlLanguageSelector1.TabIndex = 7
        '
        'frmConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(374, 109)
        Me.Controls.Add(Me.ctlLanguageSelector1)
        Me.Controls.Add(Me.cbShowHelp)
        Me.Controls.Add(Me.gbAmsRcp)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Name = "frmConfig"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = " EKI - Konfiguration"
        Me.gbAmsRcp.ResumeLayout(False)
        Me.gbAmsRcp.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cbShowHelp As System.Windows.Forms.Button
    Friend WithEvents ctlLanguageSelector1 As AccVbLib.ctlLanguageSelector
#End Region 
End Class
