<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlTcpSock
    Inherits AccVbLib.AccVbUserControl

    'Die Komponente "Windows Form-Designer" benötigt diese Prozedur.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich. Das
    'Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.labLocalAddress = New System.Windows.Forms.Label()
        Me.labDirection = New System.Windows.Forms.Label()
        Me.labRemoteAddress = New System.Windows.Forms.Label()
        Me.ctlDnsRemote = New Global.TelveRen.ctlDnsHostName()
        Me.ctlDnsLocal = New Global.TelveRen.ctlDnsHostName()
        Me.labLastActivityTime = New System.Windows.Forms.Label()
        Me.labStatus = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.timResetActivity = New System.Windows.Forms.Timer(Me.components)
        Me.timBlockingTime = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'labLocalAddress
        '
        Me.labLocalAddress.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labLocalAddress.Location = New System.Drawing.Point(0, 0)
        Me.labLocalAddress.Margin = New System.Windows.Forms.Padding(0)
        Me.labLocalAddress.Name = "labLocalAddress"
        Me.labLocalAddress.Size = New System.Drawing.Size(120, 16)
        Me.labLocalAddress.TabIndex = 0
        Me.labLocalAddress.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.ToolTip1.SetToolTip(Me.labLocalAddress, "Local IP address:port")
        '
        'labDirection
        '
        Me.labDirection.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labDirection.Location = New System.Drawing.Point(120, 0)
        Me.labDirection.Margin = New System.Windows.Forms.Padding(0)
        Me.labDirection.Name = "labDirection"
        Me.labDirection.Size = New System.Drawing.Size(26, 16)
        Me.labDirection.TabIndex = 1
        Me.labDirection.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ToolTip1.SetToolTip(Me.labDirection, "Direction of connection")
        '
        'labRemoteAddress
        '
        Me.labRemoteAddress.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labRemoteAddress.Location = New System.Drawing.Point(146, 0)
        Me.labRemoteAddress.Margin = New System.Windows.Forms.Padding(0)
        Me.labRemoteAddress.Name = "labRemoteAddress"
        Me.labRemoteAddress.Size = New System.Drawing.Size(120, 16)
        Me.labRemoteAddress.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.labRemoteAddress, "Remote IP address:port")
        '
        'ctlDnsRemote
        '
        Me.ctlDnsRemote.Location = New System.Drawing.Point(266, 0)
        Me.ctlDnsRemote.Name = "ctlDnsRemote"
        Me.ctlDnsRemote.Size = New System.Drawing.Size(147, 16)
        Me.ctlDnsRemote.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.ctlDnsRemote, "DNS name of selected IP address")
        '
        'ctlDnsLocal
        '
        Me.ctlDnsLocal.Location = New System.Drawing.Point(266, 0)
        Me.ctlDnsLocal.Name = "ctlDnsLocal"
        Me.ctlDnsLocal.Size = New System.Drawing.Size(147, 16)
        Me.ctlDnsLocal.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.ctlDnsLocal, "DNS name of selected IP address")
        '
        'labLastActivityTime
        '
        Me.labLastActivityTime.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labLastActivityTime.Location = New System.Drawing.Point(266, 0)
        Me.labLastActivityTime.Margin = New System.Windows.Forms.Padding(0)
        Me.labLastActivityTime.Name = "labLastActivityTime"
        Me.labLastActivityTime.Size = New System.Drawing.Size(215, 16)
        Me.labLastActivityTime.TabIndex = 6
        Me.labLastActivityTime.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.ToolTip1.SetToolTip(Me.labLastActivityTime, "Time of last activity of this TCP socket - click for more information")
        '
        'labStatus
        '
        Me.labStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labStatus.Location = New System.Drawing.Point(456, 0)
        Me.labStatus.Margin = New System.Windows.Forms.Padding(0)
        Me.labStatus.Name = "labStatus"
        Me.labStatus.Size = New System.Drawing.Size(2000, 16)
        Me.labStatus.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.labStatus, "Status of TCP socket - click for more information")
        '
        'timResetActivity
        '
        Me.timResetActivity.Interval = 500
        '
        'timBlockingTime
        '
        Me.timBlockingTime.Interval = 2000
        '
        'ctlTcpSock
        '
        Me.Controls.Add(Me.labLocalAddress)
        Me.Controls.Add(Me.labDirection)
        Me.Controls.Add(Me.labRemoteAddress)
        Me.Controls.Add(Me.ctlDnsLocal)
        Me.Controls.Add(Me.ctlDnsRemote)
        Me.Controls.Add(Me.labStatus)
        Me.Controls.Add(Me.labLastActivityTime)
        Me.Name = "ctlTcpSock"
        Me.Size = New System.Drawing.Size(550, 16)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents labLocalAddress As System.Windows.Forms.Label
    Friend WithEvents labDirection As System.Windows.Forms.Label
    Friend WithEvents labRemoteAddress As System.Windows.Forms.Label
    Friend WithEvents ctlDnsLocal As Global.TelveRen.ctlDnsHostName
    Friend WithEvents ctlDnsRemote As Global.TelveRen.ctlDnsHostName
    Friend WithEvents labLastActivityTime As System.Windows.Forms.Label
    Friend WithEvents labStatus As System.Windows.Forms.Label
    Friend WithEvents timBlockingTime As System.Windows.Forms.Timer
    Friend WithEvents timResetActivity As System.Windows.Forms.Timer
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

End Class
