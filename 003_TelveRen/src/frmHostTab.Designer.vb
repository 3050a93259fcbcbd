<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmHostTab
    Inherits AccVbLib.AccVbForm

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lvHosts = New System.Windows.Forms.ListView()
        Me.colName = New System.Windows.Forms.ColumnHeader()
        Me.colIp = New System.Windows.Forms.ColumnHeader()
        Me.colServices = New System.Windows.Forms.ColumnHeader()
        Me.colPort = New System.Windows.Forms.ColumnHeader()
        Me.SuspendLayout()
        '
        'lvHosts
        '
        Me.lvHosts.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colName, Me.colIp, Me.colServices, Me.colPort})
        Me.lvHosts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvHosts.FullRowSelect = True
        Me.lvHosts.Name = "lvHosts"
        Me.lvHosts.TabIndex = 0
        Me.lvHosts.View = System.Windows.Forms.View.Details
        '
        'colName
        '
        Me.colName.Text = "Name"
        Me.colName.Width = 120
        '
        'colIp
        '
        Me.colIp.Text = "IP-Adresse"
        Me.colIp.Width = 110
        '
        'colServices
        '
        Me.colServices.Text = "Dienste"
        Me.colServices.Width = 260
        '
        'colPort
        '
        Me.colPort.Text = "RCP-Port"
        Me.colPort.Width = 70
        '
        'frmHostTab
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(580, 240)
        Me.Controls.Add(Me.lvHosts)
        Me.Name = "frmHostTab"
        Me.ShowInTaskbar = False
        Me.Text = "Host-Tabelle"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lvHosts As System.Windows.Forms.ListView
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colIp As System.Windows.Forms.ColumnHeader
    Friend WithEvents colServices As System.Windows.Forms.ColumnHeader
    Friend WithEvents colPort As System.Windows.Forms.ColumnHeader
End Class
