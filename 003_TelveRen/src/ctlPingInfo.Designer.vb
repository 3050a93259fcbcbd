<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ctlPingInfo
    Inherits AccVbLib.AccVbUserControl

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents labPingInfo As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.labPingInfo = New System.Windows.Forms.Label
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'labPingInfo
        '
        Me.labPingInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.labPingInfo.Location = New System.Drawing.Point(0, 0)
        Me.labPingInfo.Name = "labPingInfo"
        Me.labPingInfo.Size = New System.Drawing.Size(139, 16)
        Me.labPingInfo.TabIndex = 0
        Me.labPingInfo.Text = "-"
        Me.ToolTip1.SetToolTip(Me.labPingInfo, "Ping information from last ICMP request")
        '
        'Timer1
        '
        '
        'ctlPingInfo
        '
        Me.Controls.Add(Me.labPingInfo)
        Me.Name = "ctlPingInfo"
        Me.Size = New System.Drawing.Size(139, 16)
        Me.ResumeLayout(False)

    End Sub

End Class
