<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmUdpMgr
    Inherits AccVbLib.AccVbForm

    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUdpMgr))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.labNr = New System.Windows.Forms.Label()
        Me.LabLocalIP = New System.Windows.Forms.Label()
        Me.labRemoteIP = New System.Windows.Forms.Label()
        Me.labRemoteHostName = New System.Windows.Forms.Label()
        Me.labUDPstatus = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'labNr
        '
        Me.labNr.BackColor = System.Drawing.SystemColors.Control
        Me.labNr.Cursor = System.Windows.Forms.Cursors.Default
        Me.labNr.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labNr.Location = New System.Drawing.Point(-2, 5)
        Me.labNr.Margin = New System.Windows.Forms.Padding(0)
        Me.labNr.Name = "labNr"
        Me.labNr.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labNr.Size = New System.Drawing.Size(25, 13)
        Me.labNr.TabIndex = 4
        Me.labNr.Text = "Nr."
        Me.labNr.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LabLocalIP
        '
        Me.LabLocalIP.BackColor = System.Drawing.SystemColors.Control
        Me.LabLocalIP.Cursor = System.Windows.Forms.Cursors.Default
        Me.LabLocalIP.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LabLocalIP.Location = New System.Drawing.Point(30, 5)
        Me.LabLocalIP.Name = "LabLocalIP"
        Me.LabLocalIP.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LabLocalIP.Size = New System.Drawing.Size(137, 13)
        Me.LabLocalIP.TabIndex = 1
        Me.LabLocalIP.Text = "Local IP"
        '
        'labRemoteIP
        '
        Me.labRemoteIP.BackColor = System.Drawing.SystemColors.Control
        Me.labRemoteIP.Cursor = System.Windows.Forms.Cursors.Default
        Me.labRemoteIP.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labRemoteIP.Location = New System.Drawing.Point(177, 5)
        Me.labRemoteIP.Name = "labRemoteIP"
        Me.labRemoteIP.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labRemoteIP.Size = New System.Drawing.Size(114, 13)
        Me.labRemoteIP.TabIndex = 2
        Me.labRemoteIP.Text = "Remote IP"
        '
        'labRemoteHostName
        '
        Me.labRemoteHostName.BackColor = System.Drawing.SystemColors.Control
        Me.labRemoteHostName.Cursor = System.Windows.Forms.Cursors.Default
        Me.labRemoteHostName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labRemoteHostName.Location = New System.Drawing.Point(297, 5)
        Me.labRemoteHostName.Name = "labRemoteHostName"
        Me.labRemoteHostName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labRemoteHostName.Size = New System.Drawing.Size(139, 13)
        Me.labRemoteHostName.TabIndex = 6
        Me.labRemoteHostName.Text = "Remote Hostname (DNS)"
        '
        'labUDPstatus
        '
        Me.labUDPstatus.BackColor = System.Drawing.SystemColors.Control
        Me.labUDPstatus.Cursor = System.Windows.Forms.Cursors.Default
        Me.labUDPstatus.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labUDPstatus.Location = New System.Drawing.Point(444, 5)
        Me.labUDPstatus.Name = "labUDPstatus"
        Me.labUDPstatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labUDPstatus.Size = New System.Drawing.Size(544, 13)
        Me.labUDPstatus.TabIndex = 8
        Me.labUDPstatus.Text = "UDP Activity / Status"
        '
        'frmUdpMgr
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(1000, 244)
        Me.Controls.Add(Me.labUDPstatus)
        Me.Controls.Add(Me.labRemoteHostName)
        Me.Controls.Add(Me.labNr)
        Me.Controls.Add(Me.LabLocalIP)
        Me.Controls.Add(Me.labRemoteIP)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Name = "frmUdpMgr"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = " UDP/IP Connection List"
        Me.ResumeLayout(False)

    End Sub
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents labNr As System.Windows.Forms.Label
    Public WithEvents LabLocalIP As System.Windows.Forms.Label
    Public WithEvents labRemoteIP As System.Windows.Forms.Label
    Public WithEvents labRemoteHostName As System.Windows.Forms.Label
    Public WithEvents labUDPstatus As System.Windows.Forms.Label
End Class
