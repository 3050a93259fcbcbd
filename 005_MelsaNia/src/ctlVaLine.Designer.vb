Option Strict Off
Option Explicit On

Partial Friend Class ctlVaLine
    Inherits AccVbLib.AccVbUserControlX

    Public Sub New()
        MyBase.New()
        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()
    End Sub

    'Das Steuerelement überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents tbComment As System.Windows.Forms.TextBox
    Friend WithEvents pbStatus As System.Windows.Forms.PictureBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents tbName As System.Windows.Forms.TextBox
    Friend WithEvents tbStatus As System.Windows.Forms.TextBox
#Region "Windows Form Designer generated code "
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
        Me.Timer2 = New System.Windows.Forms.Timer(components)
        Me.tbComment = New System.Windows.Forms.TextBox
        Me.pbStatus = New System.Windows.Forms.PictureBox
        Me.Timer1 = New System.Windows.Forms.Timer(components)
        Me.tbName = New System.Windows.Forms.TextBox
        Me.tbStatus = New System.Windows.Forms.TextBox
        CType(Me.pbStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Timer2
        '
        Me.Timer2.Enabled = True
        Me.Timer2.Interval = 250
        '
        'tbComment
        '
        Me.tbComment.AcceptsReturn = True
        Me.tbComment.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbComment.BackColor = System.Drawing.SystemColors.Window
        Me.tbComment.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbComment.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbComment.Location = New System.Drawing.Point(318, 0)
        Me.tbComment.MaxLength = 0
        Me.tbComment.Name = "tbComment"
        Me.tbComment.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbComment.Size = New System.Drawing.Size(567, 20)
        Me.tbComment.TabIndex = 2
        '
        'pbStatus
        '
        Me.pbStatus.BackColor = System.Drawing.SystemColors.Control
        Me.pbStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pbStatus.Cursor = System.Windows.Forms.Cursors.Default
        Me.pbStatus.ForeColor = System.Drawing.SystemColors.ControlText
        Me.pbStatus.Location = New System.Drawing.Point(125, 0)
        Me.pbStatus.Name = "pbStatus"
        Me.pbStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.pbStatus.Size = New System.Drawing.Size(19, 19)
        Me.pbStatus.TabIndex = 1
        Me.pbStatus.TabStop = False
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        '
        'tbName
        '
        Me.tbName.AcceptsReturn = True
        Me.tbName.BackColor = System.Drawing.SystemColors.Window
        Me.tbName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbName.Location = New System.Drawing.Point(0, 0)
        Me.tbName.MaxLength = 0
        Me.tbName.Name = "tbName"
        Me.tbName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbName.Size = New System.Drawing.Size(124, 20)
        Me.tbName.TabIndex = 0
        '
        'tbStatus
        '
        Me.tbStatus.AcceptsReturn = True
        Me.tbStatus.BackColor = System.Drawing.SystemColors.Window
        Me.tbStatus.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbStatus.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbStatus.Location = New System.Drawing.Point(145, 0)
        Me.tbStatus.MaxLength = 0
        Me.tbStatus.Name = "tbStatus"
        Me.tbStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbStatus.Size = New System.Drawing.Size(174, 20)
        Me.tbStatus.TabIndex = 4
        '
        'ctlVaLine
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(tbStatus)
        Me.Controls.Add(tbComment)
        Me.Controls.Add(pbStatus)
        Me.Controls.Add(tbName)
        Me.Name = "ctlVaLine"
        Me.Size = New System.Drawing.Size(885, 20)
        CType(Me.pbStatus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
End Class
