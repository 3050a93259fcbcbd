<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pbOemLogo = New System.Windows.Forms.PictureBox
        Me.rtbMsg = New System.Windows.Forms.RichTextBox
        Me.rtbInfo = New System.Windows.Forms.RichTextBox
        Me.cbConfig = New System.Windows.Forms.Button
        Me.cbHostTab = New System.Windows.Forms.Button
        CType(Me.pbOemLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pbOemLogo
        '
        Me.pbOemLogo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbOemLogo.BackColor = System.Drawing.SystemColors.Control
        Me.pbOemLogo.Cursor = System.Windows.Forms.Cursors.Default
        Me.pbOemLogo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.pbOemLogo.Location = New System.Drawing.Point(432, 452)
        Me.pbOemLogo.Name = "pbOemLogo"
        Me.pbOemLogo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.pbOemLogo.Size = New System.Drawing.Size(177, 56)
        Me.pbOemLogo.TabIndex = 0
        Me.pbOemLogo.TabStop = False
        Me.ToolTip1.SetToolTip(Me.pbOemLogo, "www.vendor.example")
        '
        'rtbMsg
        '
        Me.rtbMsg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rtbMsg.BackColor = System.Drawing.SystemColors.Window
        Me.rtbMsg.Location = New System.Drawing.Point(0, 403)
        Me.rtbMsg.Margin = New System.Windows.Forms.Padding(0)
        Me.rtbMsg.Name = "rtbMsg"
        Me.rtbMsg.ReadOnly = True
        Me.rtbMsg.Size = New System.Drawing.Size(426, 105)
        Me.rtbMsg.TabIndex = 2
        Me.rtbMsg.Text = ""
        '
        'rtbInfo
        '
        Me.rtbInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rtbInfo.BackColor = System.Drawing.SystemColors.Window
        Me.rtbInfo.Location = New System.Drawing.Point(0, 0)
        Me.rtbInfo.Margin = New System.Windows.Forms.Padding(0)
        Me.rtbInfo.Name = "rtbInfo"
        Me.rtbInfo.ReadOnly = True
        Me.rtbInfo.Size = New System.Drawing.Size(614, 400)
        Me.rtbInfo.TabIndex = 1
        Me.rtbInfo.TabStop = False
        Me.rtbInfo.Text = ""
        '
        'cbConfig
        '
        Me.cbConfig.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbConfig.BackColor = System.Drawing.SystemColors.Control
        Me.cbConfig.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbConfig.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbConfig.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbConfig.Image = CType(resources.GetObject("cbConfig.Image"), System.Drawing.Image)
        Me.cbConfig.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cbConfig.Location = New System.Drawing.Point(428, 403)
        Me.cbConfig.Name = "cbConfig"
        Me.cbConfig.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbConfig.Size = New System.Drawing.Size(187, 24)
        Me.cbConfig.TabIndex = 10
        Me.cbConfig.TabStop = False
        Me.cbConfig.Tag = "#33#;#40#"
        Me.cbConfig.Text = "Konfiguration"
        Me.cbConfig.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cbConfig.UseVisualStyleBackColor = False
        '
        'cbHostTab
        '
        Me.cbHostTab.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbHostTab.BackColor = System.Drawing.SystemColors.Control
        Me.cbHostTab.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbHostTab.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbHostTab.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbHostTab.Image = CType(resources.GetObject("cbHostTab.Image"), System.Drawing.Image)
        Me.cbHostTab.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cbHostTab.Location = New System.Drawing.Point(428, 427)
        Me.cbHostTab.Name = "cbHostTab"
        Me.cbHostTab.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbHostTab.Size = New System.Drawing.Size(187, 24)
        Me.cbHostTab.TabIndex = 11
        Me.cbHostTab.TabStop = False
        Me.cbHostTab.Tag = "#38#;#39#"
        Me.cbHostTab.Text = "Host-Tabelle"
        Me.cbHostTab.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cbHostTab.UseVisualStyleBackColor = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(615, 510)
        Me.Controls.Add(Me.cbHostTab)
        Me.Controls.Add(Me.cbConfig)
        Me.Controls.Add(Me.rtbMsg)
        Me.Controls.Add(Me.rtbInfo)
        Me.Controls.Add(Me.pbOemLogo)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Name = "frmMain"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = " EBÜS Kommando-Interpreter - Hilfe und Konfiguration"
        CType(Me.pbOemLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents rtbMsg As System.Windows.Forms.RichTextBox
    Public WithEvents rtbInfo As System.Windows.Forms.RichTextBox
    Public WithEvents pbOemLogo As System.Windows.Forms.PictureBox
    Public WithEvents cbConfig As System.Windows.Forms.Button
    Public WithEvents cbHostTab As System.Windows.Forms.Button
End Class
