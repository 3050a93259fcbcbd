Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlUdpSock
    Inherits AccVbLib.AccVbUserControl

    'Required by the Windows Form Designer
    Private components As IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.labIndex = New System.Windows.Forms.Label()
        Me.labLocalAddress = New System.Windows.Forms.Label()
        Me.labDirection = New System.Windows.Forms.Label()
        Me.labRemoteAddress = New System.Windows.Forms.Label()
        Me.ctlDnsRemote = New Global.TelveRen.ctlDnsHostName()
        Me.labLastActivityTime = New System.Windows.Forms.Label()
        Me.labStatus = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.timWork = New System.Windows.Forms.Timer(Me.components)
        Me.timResetActivity = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'labIndex
        '
        Me.labIndex.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labIndex.Location = New System.Drawing.Point(0, 0)
        Me.labIndex.Margin = New System.Windows.Forms.Padding(0)
        Me.labIndex.Name = "labIndex"
        Me.labIndex.Size = New System.Drawing.Size(30, 16)
        Me.labIndex.TabIndex = 0
        Me.labIndex.Text = "1."
        Me.labIndex.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'labLocalAddress
        '
        Me.labLocalAddress.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labLocalAddress.Location = New System.Drawing.Point(30, 0)
        Me.labLocalAddress.Margin = New System.Windows.Forms.Padding(0)
        Me.labLocalAddress.Name = "labLocalAddress"
        Me.labLocalAddress.Size = New System.Drawing.Size(120, 16)
        Me.labLocalAddress.TabIndex = 1
        Me.labLocalAddress.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labDirection
        '
        Me.labDirection.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labDirection.Location = New System.Drawing.Point(150, 0)
        Me.labDirection.Margin = New System.Windows.Forms.Padding(0)
        Me.labDirection.Name = "labDirection"
        Me.labDirection.Size = New System.Drawing.Size(26, 16)
        Me.labDirection.TabIndex = 2
        Me.labDirection.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'labRemoteAddress
        '
        Me.labRemoteAddress.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labRemoteAddress.Location = New System.Drawing.Point(176, 0)
        Me.labRemoteAddress.Margin = New System.Windows.Forms.Padding(0)
        Me.labRemoteAddress.Name = "labRemoteAddress"
        Me.labRemoteAddress.Size = New System.Drawing.Size(120, 16)
        Me.labRemoteAddress.TabIndex = 3
        '
        'ctlDnsRemote
        '
        Me.ctlDnsRemote.Location = New System.Drawing.Point(296, 0)
        Me.ctlDnsRemote.Name = "ctlDnsRemote"
        Me.ctlDnsRemote.Size = New System.Drawing.Size(147, 16)
        Me.ctlDnsRemote.TabIndex = 4
        '
        'labLastActivityTime
        '
        Me.labLastActivityTime.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labLastActivityTime.Location = New System.Drawing.Point(297, 0)
        Me.labLastActivityTime.Margin = New System.Windows.Forms.Padding(0)
        Me.labLastActivityTime.Name = "labLastActivityTime"
        Me.labLastActivityTime.Size = New System.Drawing.Size(215, 16)
        Me.labLastActivityTime.TabIndex = 6
        Me.labLastActivityTime.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.ToolTip1.SetToolTip(Me.labLastActivityTime, "Time of last activity of this UDP socket - click for more information")
        '
        'labStatus
        '
        Me.labStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labStatus.Location = New System.Drawing.Point(487, 0)
        Me.labStatus.Margin = New System.Windows.Forms.Padding(0)
        Me.labStatus.Name = "labStatus"
        Me.labStatus.Size = New System.Drawing.Size(2000, 16)
        Me.labStatus.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.labStatus, "Status of UDP socket - click for more information")
        '
        'timWork
        '
        '
        'timResetActivity
        '
        Me.timResetActivity.Interval = 500
        '
        'ctlUdpSock
        '
        Me.Controls.Add(Me.labStatus)
        Me.Controls.Add(Me.labIndex)
        Me.Controls.Add(Me.labLocalAddress)
        Me.Controls.Add(Me.labDirection)
        Me.Controls.Add(Me.labRemoteAddress)
        Me.Controls.Add(Me.ctlDnsRemote)
        Me.Controls.Add(Me.labLastActivityTime)
        Me.Name = "ctlUdpSock"
        Me.Size = New System.Drawing.Size(3367, 16)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents labIndex As Label
    Friend WithEvents labLocalAddress As Label
    Friend WithEvents labDirection As Label
    Friend WithEvents labRemoteAddress As Label
    Friend WithEvents ctlDnsRemote As ctlDnsHostName
    Friend WithEvents labLastActivityTime As Label
    Friend WithEvents labStatus As Label
    Friend WithEvents timWork As Timer
    Friend WithEvents timResetActivity As Timer
    Friend WithEvents ToolTip1 As ToolTip
End Class
