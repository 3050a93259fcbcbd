<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ctlTcpRcp
    Inherits AccVbLib.AccVbUserControl

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Public ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ctlTcpSock1 As Global.TelveRen.ctlTcpSock
    Friend WithEvents labIndex As System.Windows.Forms.Label
    Friend WithEvents labStatus As System.Windows.Forms.Label


    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.labIndex = New System.Windows.Forms.Label()
        Me.labStatus = New System.Windows.Forms.Label()
        Me.ctlTcpSock1 = New Global.TelveRen.ctlTcpSock()
        Me.SuspendLayout()
        '
        'labIndex
        '
        Me.labIndex.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labIndex.Location = New System.Drawing.Point(0, 0)
        Me.labIndex.Margin = New System.Windows.Forms.Padding(0)
        Me.labIndex.Name = "labIndex"
        Me.labIndex.Size = New System.Drawing.Size(30, 16)
        Me.labIndex.TabIndex = 2
        Me.labIndex.Text = "1."
        Me.labIndex.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.labIndex, "Index of RCP socket in TCP-Manager")
        '
        'labStatus
        '
        Me.labStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labStatus.Location = New System.Drawing.Point(614, 0)
        Me.labStatus.Margin = New System.Windows.Forms.Padding(0)
        Me.labStatus.Name = "labStatus"
        Me.labStatus.Size = New System.Drawing.Size(4000, 16)
        Me.labStatus.TabIndex = 4
        Me.labStatus.Text = "Status"
        Me.ToolTip1.SetToolTip(Me.labStatus, "Status of high level protocols")
        '
        'ctlTcpSock1
        '
        Me.ctlTcpSock1.Location = New System.Drawing.Point(30, 0)
        Me.ctlTcpSock1.Margin = New System.Windows.Forms.Padding(0)
        Me.ctlTcpSock1.Name = "ctlTcpSock1"
        Me.ctlTcpSock1.Size = New System.Drawing.Size(584, 18)
        Me.ctlTcpSock1.TabIndex = 0
        '
        'ctlTcpRcp
        '
        Me.Controls.Add(Me.labStatus)
        Me.Controls.Add(Me.labIndex)
        Me.Controls.Add(Me.ctlTcpSock1)
        Me.Name = "ctlTcpRcp"
        Me.Size = New System.Drawing.Size(3367, 16)
        Me.ResumeLayout(False)

    End Sub

End Class
