Option Strict Off
Option Explicit On

''' <summary>
''' The start window: shows the start-up progress until cApp.Prolog hides it.
''' </summary>
Friend Class frmStart
    Inherits System.Windows.Forms.Form

    Friend WithEvents lbMsg As System.Windows.Forms.Label

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Sub Msg(ByVal sMsg As String)
        lbMsg.Text = sMsg
        ' shown at once, the start-up does not return to the message loop in between
        lbMsg.Refresh()
    End Sub

    Private Sub InitializeComponent()
        Me.lbMsg = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lbMsg
        '
        Me.lbMsg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbMsg.Name = "lbMsg"
        Me.lbMsg.TabIndex = 0
        Me.lbMsg.Text = "CommandShell ..."
        Me.lbMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmStart
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(360, 80)
        Me.Controls.Add(Me.lbMsg)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmStart"
        ' set here already: cApp changes it after hiding the form, and a change creates the window anew
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CommandShell"
        Me.ResumeLayout(False)
    End Sub
End Class
