<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmCmdCtrl
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    Public WithEvents _VaLine_0 As ctlVaLine
    Public WithEvents rtbInfo As System.Windows.Forms.RichTextBox
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents Timer1 As System.Windows.Forms.Timer
    Public WithEvents pbOemLogo As System.Windows.Forms.PictureBox
    Public WithEvents labTitle As System.Windows.Forms.Label
    Public WithEvents labVaList As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCmdCtrl))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pbOemLogo = New System.Windows.Forms.PictureBox()
        Me.rtbInfo = New System.Windows.Forms.RichTextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.labTitle = New System.Windows.Forms.Label()
        Me.labVaList = New System.Windows.Forms.Label()
        Me._VaLine_0 = New MelsaNia.ctlVaLine()
        CType(Me.pbOemLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pbOemLogo
        '
        Me.pbOemLogo.BackColor = System.Drawing.SystemColors.Control
        Me.pbOemLogo.Cursor = System.Windows.Forms.Cursors.Default
        Me.pbOemLogo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.pbOemLogo.Location = New System.Drawing.Point(435, -1)
        Me.pbOemLogo.Name = "pbOemLogo"
        Me.pbOemLogo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.pbOemLogo.Size = New System.Drawing.Size(177, 56)
        Me.pbOemLogo.TabIndex = 0
        Me.pbOemLogo.TabStop = False
        Me.ToolTip1.SetToolTip(Me.pbOemLogo, "www.vendor.example")
        '
        'rtbInfo
        '
        Me.rtbInfo.Location = New System.Drawing.Point(1, 50)
        Me.rtbInfo.Name = "rtbInfo"
        Me.rtbInfo.Size = New System.Drawing.Size(600, 144)
        Me.rtbInfo.TabIndex = 2
        Me.rtbInfo.Text = ""
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        '
        'labTitle
        '
        Me.labTitle.BackColor = System.Drawing.SystemColors.Control
        Me.labTitle.Cursor = System.Windows.Forms.Cursors.Default
        Me.labTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labTitle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labTitle.Location = New System.Drawing.Point(4, 23)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labTitle.Size = New System.Drawing.Size(465, 31)
        Me.labTitle.TabIndex = 3
        '
        'labVaList
        '
        Me.labVaList.BackColor = System.Drawing.SystemColors.Control
        Me.labVaList.Cursor = System.Windows.Forms.Cursors.Default
        Me.labVaList.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labVaList.Location = New System.Drawing.Point(1, 195)
        Me.labVaList.Name = "labVaList"
        Me.labVaList.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labVaList.Size = New System.Drawing.Size(600, 14)
        Me.labVaList.TabIndex = 1
        Me.labVaList.Tag = "#13#"
        Me.labVaList.Text = "Liste der Video-Arbeitsplätze, die über den Alarm / Aufschaltauftrag informiert w" &
    "erden:"
        '
        '_VaLine_0
        '
        Me._VaLine_0.Location = New System.Drawing.Point(2, 209)
        Me._VaLine_0.Name = "_VaLine_0"
        Me._VaLine_0.Size = New System.Drawing.Size(600, 18)
        Me._VaLine_0.TabIndex = 4
        '
        'frmCmdCtrl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(610, 363)
        Me.Controls.Add(Me._VaLine_0)
        Me.Controls.Add(Me.rtbInfo)
        Me.Controls.Add(Me.pbOemLogo)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.labVaList)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Name = "frmCmdCtrl"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = " EBÜS Kommando-Interpreter"
        CType(Me.pbOemLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
