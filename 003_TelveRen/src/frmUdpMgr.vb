' Keeps a bounded pool of ctlUdpSock controls stacked as rows on this form and hands out the first
' one that is not busy. Init fills the pool up to the instance limit. Connect asks GetFreeUdpCtl,
' which scans for a free control, otherwise tries CreateNewUdpInstance, and the chosen control is
' marked busy. Each pooled control's evCheckIpAddress is forwarded as evCheckIpAddressX together
' with the sending control, and these handlers are detached on evDispose. Closing the form only
' hides it unless the application is terminating.
Partial Public Class frmUdpMgr
    Inherits AccVbLib.AccVbForm
    ''' <summary>
    ''' Row height in pixels; with the 20-pixel top offset, control index iC sits at y = 20 + 16*iC,
    ''' so the third control (iC = 2) lands at y = 52.
    ''' </summary>
    Private Const cnstUdpHeight As Integer = 16
    Private m_enc As System.Text.Encoding = AccVbLib.AccVbLib.AccVb_Encoding
    ''' <summary>
    ''' Upper bound on the pool size checked by CreateNewUdpInstance, and the number shown in the
    ''' form caption.
    ''' </summary>
    Private m_lInstances As Integer = 200
    <Obsolete("please use event evCheckIpAddressX instead")>
    Public Shadows Event evCheckIpAddress(ByVal cepIncomingUdpData As Net.IPEndPoint, ByRef bOk As Boolean)
    Public Event evCheckIpAddressX(ByVal sender As ctlUdpSock, ByVal cepIncomingUdpData As Net.IPEndPoint, ByRef bOk As Boolean)
    Public Event evError(ByVal sender As ctlUdpSock, ByRef sErrMsg As String)

    Friend Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The limit is stored before the loop so that CreateNewUdpInstance checks against the new
    ''' value; a value of 0 or less creates no controls, and passing Nothing keeps the current
    ''' encoding.
    ''' </summary>
    Public Sub Init(Optional StringEncoder As System.Text.Encoding = Nothing, Optional lInstances As Integer = 200)
        If StringEncoder IsNot Nothing Then
            m_enc = StringEncoder
        End If
        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "UdpMgr.Init creates " & lInstances & " UDP-controls...", 1)
        m_lInstances = lInstances
        For i As Integer = 1 To m_lInstances
            CreateNewUdpInstance()
        Next
        ' OnLoad is invoked directly so that load handlers run after the pool controls exist.
        Me.OnLoad(System.EventArgs.Empty)
        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "UdpMgr.Init OK!", 1)
    End Sub


    ''' <summary>
    ''' On an exhausted pool it raises evError with a Nothing sender and returns Nothing; sCaller is
    ''' used only in the log and error texts.
    ''' </summary>
    Public Function Connect(ByVal sIpAddress As String, ByVal sUdpPort As String, Optional ByRef sCaller As String = "") As ctlUdpSock
        Dim sLogMsg As String = "UdpMgr.Connect " & If(Len(sCaller) = 0, "to ", sCaller & " -> ") & sIpAddress & ":" & sUdpPort
        Dim oUdpCtl As ctlUdpSock = GetFreeUdpCtl(sLogMsg)
        If oUdpCtl Is Nothing Then
            RaiseEvent evError(oUdpCtl, "No more UDP sockets available to connect to " & sIpAddress & ":" & sUdpPort & " as wanted by " & sCaller)
        Else
            oUdpCtl.IsBusy = True
            Return oUdpCtl
        End If
        Return Nothing
    End Function

    Private WithEvents m_oUdpList As New List(Of ctlUdpSock)
    Public ReadOnly Property UdpList As List(Of ctlUdpSock)
        Get
            Return m_oUdpList
        End Get
    End Property

    ''' <summary>
    ''' The sender is added so subscribers know which socket is asking, and because bOk is ByRef, a
    ''' subscriber's decision flows back to the control.
    ''' </summary>
    Private Sub CheckIpAddressHandler(ByVal sender As ctlUdpSock, ByVal cep As Net.IPEndPoint, ByRef bOk As Boolean)
        RaiseEvent evCheckIpAddressX(sender, cep, bOk)
    End Sub

    Private Sub Me_evLanguage() Handles Me.evLanguage
        Me.Text = " " & AccVbLib.AccVbLib.AccVb_AppFamily & " " & AccVbLib.AccVbLib.AccVb_AppComponent & " - UDP/" & LanguageText.GetText(106, "IP Verbindungs-Liste (bis zu %0 Verbindungen)", {m_lInstances})
        labNr.Text = LanguageText.GetRow(107, "Nr.")
        LabLocalIP.Text = LanguageText.GetRow(108, "lokale IP")
        labRemoteIP.Text = LanguageText.GetRow(109, "Gegenstelle IP")
        labRemoteHostName.Text = LanguageText.GetRow(116, "Remote hostname (DNS)")
        labUDPstatus.Text = "UDP " & LanguageText.GetRow(110, " Aktivität / Status")
    End Sub

    Private Sub Me_evDispose(ByVal bDisposing As Boolean) Handles Me.evDispose
        For Each Udp As ctlUdpSock In m_oUdpList
            RemoveHandler Udp.evCheckIpAddress, AddressOf CheckIpAddressHandler
        Next
    End Sub

    ''' <summary>
    ''' Outside termination the close is cancelled and the form is hidden, so the pool survives; on
    ''' termination the list is emptied.
    ''' </summary>
    Private Sub frmUdpMgr_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If AccVbLib.AccVbLib.AccVb_AppStatus = AccVbLib.AccVbLib.APPSTATUS.PROG_TERMINATE Then
            m_oUdpList.Clear()
        Else
            Me.Hide()
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' The scan returns the first free control in creation order; only if none is free does it try
    ''' to grow the pool, and at the limit it shows a message naming the requester.
    ''' </summary>
    Private Function GetFreeUdpCtl(ByVal sRequester As String) As ctlUdpSock
        For Each oUdpCtl As ctlUdpSock In m_oUdpList
            If Not oUdpCtl.IsBusy Then
                Return oUdpCtl
            End If
        Next
        Dim oUdpCtlX As ctlUdpSock = CreateNewUdpInstance()
        If oUdpCtlX Is Nothing Then
            AccVbLib.AccVbLib.AccVb_Msg(Me, 4, "UDP" & LanguageText.GetRow(112, "-Manager"), _
                LanguageText.GetText(113, "Die maximale Anzahl %0/IP-Verbindungen ist erreicht.\rDie aktuelle Verbindungsanforderung von '%1' kann daher nicht mehr bedient werden.", {"UDP", sRequester}), _
                LanguageText.GetRow(115, "Beenden Sie andere Verbindungen und versuchen Sie es dann erneut"), Nothing, "", _
                "UdpErr_UdpMgr.GetFreeUdpCtl", 4, False, False)
            Return Nothing
        Else
            oUdpCtlX.IsBusy = True
            Return oUdpCtlX
        End If
    End Function

    Private Function CreateNewUdpInstance() As ctlUdpSock
        Dim iC As Integer = m_oUdpList.Count
        ' iC is the count before adding, so control indices run from 0 to the limit minus one.
        If iC >= m_lInstances Then Return Nothing

        Dim ctl As New ctlUdpSock
        m_oUdpList.Add(ctl)
        ctl.Parent = Me
        ctl.Location = New System.Drawing.Point(2, 20 + (cnstUdpHeight * iC))
        ctl.Height = cnstUdpHeight
        ctl.Init(iC)
        ctl.Visible = True
        Me.Controls.Add(ctl)

        ' The forwarding handler is attached here so every control is covered, whether it was
        ' created by Init or on demand.
        AddHandler ctl.evCheckIpAddress, AddressOf CheckIpAddressHandler
        Return ctl
    End Function

End Class
