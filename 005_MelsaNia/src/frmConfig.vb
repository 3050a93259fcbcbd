''' <summary>
''' Configuration form that forwards each edit in its text boxes to CommandApp.ChangeParam under a
''' fixed parameter name. Its help button opens the shared help view with one extra document link,
''' and each language event rebuilds the title.
''' </summary>
Friend Class frmConfig
    Inherits AccVbLib.AccVbForm

    ''' <summary>
    ''' Stays False while InitializeComponent runs, so change events raised by the designer's
    ''' initial values are ignored.
    ''' </summary>
    Private m_bFormInitialized As Boolean = False


    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' This code must follow the InitializeComponent method.

        m_bFormInitialized = True
    End Sub

    Private Sub Me_evLanguage() Handles MyBase.evLanguage
        Me.Text = AccVbLib.AccVb_AppFamily & "_" & AccVbLib.AccVb_AppComponent & " - " & AccVbLib.MultiLang_Row(33, "Konfiguration")
    End Sub

    Private Sub tbRcpListenPort_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tbRcpListenPort.TextChanged
        ' Skips the initial text set by the designer, so it is not sent as a parameter change.
        If Not m_bFormInitialized Then Exit Sub
        CommandApp.ChangeParam("amsrcpport", tbRcpListenPort.Text)
    End Sub

    Private Sub tbRcpPwd_Changed(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles tbRcpPwd.TextChanged
        CommandApp.ChangeParam("amsrcppwd", tbRcpPwd.Text)
    End Sub

    Private Sub cbShowHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbShowHelp.Click
        ShowHelp("http://www.product.example/KommandoInterpreter.pdf")
    End Sub
End Class
