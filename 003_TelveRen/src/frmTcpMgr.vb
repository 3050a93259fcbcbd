' Manages a capacity-limited pool of ctlTcpRcp controls shown as rows on this form, handing out
' the first non-busy one for outgoing connects, listeners and accepted incoming calls. Controls
' are created either all at once by Init or on demand by GetFreeTcpCtl through
' CreateNewTcpInstance, which refuses to grow past m_lInstances. Each new control has its
' IP-check, connection-request and RCP-module events wired to private handlers that re-raise them
' as this form's public events, so callers subscribe here rather than to single controls. A
' listener's incoming connection is served by taking another free control from the same pool and
' calling Accept on it.
Option Strict Off
Option Explicit On

Imports System.Net
Imports AccVbLib
Imports AccVbLib.AccVbLib

Public Class frmTcpMgr
	Inherits AccVbForm

    ''' <summary>
    ''' Row pitch in pixels: the control at list index n is placed at y = 20 + 16*n and given this
    ''' height.
    ''' </summary>
    Private Const cnstTcpHeight As Integer = 16            ' distance between TCP-connections

    ''' <summary>
    ''' Default encoding for Connect and for accepted sockets; Init may replace it.
    ''' </summary>
    Private m_enc As Text.Encoding = AccVb_Encoding
    ''' <summary>
    ''' Upper bound on the pool size enforced by CreateNewTcpInstance; Init overwrites it and the
    ''' window title reports it.
    ''' </summary>
    Private m_lInstances As Integer = 200 ' default
    Private WithEvents m_oTcpList As New List(Of ctlTcpRcp)

#Region " public Events "
    Public Event evAddRcpModules(ByVal lstRcp As List(Of IRcp))
    <Obsolete("please use event evCheckIpAddressX instead")> Public Event evCheckIpAddress(ByVal cepIncomingTcpCall As IPEndPoint, ByRef bOk As Boolean)
    Public Event evCheckIpAddressX(ByVal sender As ctlTcpRcp, ByVal cepIncomingTcpCall As IPEndPoint, ByRef bOk As Boolean)
    Public Event evError(ByVal sender As ctlTcpRcp, ByRef sErrMsg As String)
    Public Event evTcpAccepted(ByVal oTcp As ctlTcpRcp)
#End Region

    Friend Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The loop calls CreateNewTcpInstance lInstances times, each adding one control until the list
    ''' holds m_lInstances, after which calls return Nothing; once Init finishes the pool is at
    ''' capacity and GetFreeTcpCtl can only reuse non-busy controls.
    ''' </summary>
    Public Sub Init(Optional ByVal StringEncoder As System.Text.Encoding = Nothing, Optional ByVal lInstances As Integer = 200)
        ' initialize TcpMgr with the required control array size (default: 200)

        If StringEncoder IsNot Nothing Then m_enc = StringEncoder

        LogMgr.LogMsg(Me, "TcpMgr.Init creates " & lInstances & " TCP-controls...", MSGLEVEL.LOG_VERBOSE)

        m_lInstances = lInstances
        For Z As Integer = 1 To m_lInstances
            CreateNewTcpInstance()
        Next
        Me.OnLoad(EventArgs.Empty)
        LogMgr.LogMsg(Me, "TcpMgr.Init OK!", MSGLEVEL.LOG_VERBOSE)
    End Sub

    Public Function Connect(ByVal oInitiator As IRcp, ByVal sIpAddress As String, ByVal sTcpPort As String, Optional ByVal StringEncoder As System.Text.Encoding = Nothing, Optional ByVal bNoDelay As Boolean = True) As ctlTcpRcp

        ' Label used in the pool-exhausted message; oInitiator may be Nothing, so the protocol
        ' part is only added when an initiator exists.
        Dim sCallingObj As String = "TcpMgr.Connect " & If(oInitiator Is Nothing, "to ", oInitiator.Protocol & " -> ") & sIpAddress & ":" & sTcpPort
        ' A per-call encoder overrides the manager default.
        If StringEncoder Is Nothing Then StringEncoder = m_enc
        Dim oTcp As ctlTcpRcp = GetFreeTcpCtl(sCallingObj)
        If oTcp Is Nothing Then
            RaiseEvent evError(oTcp, "No more TCP sockets available to connect to " & sIpAddress & ":" & sTcpPort & " as wanted by " & oInitiator?.Protocol)
        Else
            If oTcp.Connect(oInitiator, sIpAddress, sTcpPort, StringEncoder, bNoDelay) Then
                Return oTcp
            Else
                ' The control is not released here; it stays in the list and is handed out again
                ' whenever its IsBusy reports False.
                RaiseEvent evError(oTcp, "Could not connect TCP to " & sIpAddress & ":" & sTcpPort & " as wanted by " & oInitiator?.Protocol)
            End If
        End If
        ' Nothing is returned both when the pool is exhausted and when the connect fails; evError
        ' has been raised in either case.
        Return Nothing ' definitely an error
    End Function

    Public ReadOnly Property TcpList As List(Of ctlTcpRcp)
        Get
            Return m_oTcpList
        End Get
    End Property

    Public Event evHttpRequest(ByVal sender As RcpSvrHttp, ByRef sPath As String, ByRef sQuery As String, ByRef aby As Byte(), ByRef bHandled As Boolean)
    Friend Sub TelveRen_AnnounceHttpRequest(sender As RcpSvrHttp, ByRef sPath As String, ByRef sQuery As String, ByRef aby As Byte(), ByRef bHandled As Boolean)
        RaiseEvent evHttpRequest(sender, sPath, sQuery, aby, bHandled)
    End Sub

    ''' <summary>
    ''' The timeout goes to the listening control; ConnectionRequestHandler later receives a timeout
    ''' with each request and forwards it to Accept.
    ''' </summary>
    Public Function Listen(ByVal sTcpPort As String, Optional sHostNameOrAddress As String = "", Optional ByVal bNoDelay As Boolean = True, Optional ByVal i64ListenTimeoutSec As Int64 = 0) As ctlTcpRcp


        Dim sCallingObj As String = "Listen on TCP/IP-Port " & sTcpPort
        Dim oTcp As ctlTcpRcp = GetFreeTcpCtl(sCallingObj)
        If oTcp Is Nothing Then
            RaiseEvent evError(oTcp, "No more TCP sockets available to listen on TCP port " & sTcpPort)
        Else
            If oTcp.Listen(sTcpPort, sHostNameOrAddress, bNoDelay, i64ListenTimeoutSec) Then
                Return oTcp
            Else
                RaiseEvent evError(oTcp, "Could not listen on TCP port " & sTcpPort)
            End If

        End If
        Return Nothing ' definitely an error
    End Function
    ''' <summary>
    ''' Collects the dispatcher of each control that has one, in pool order; controls without one
    ''' are skipped, so the result may be empty.
    ''' </summary>
    Public Function GetDispatcherList() As List(Of cRcpDispatcher)
        Dim lstD As New List(Of cRcpDispatcher)
        For Each Tcp As ctlTcpRcp In m_oTcpList
            If Tcp.RcpDispatcher IsNot Nothing Then lstD.Add(Tcp.RcpDispatcher)
        Next
        Return lstD
    End Function
    ''' <summary>
    ''' bOk is ByRef, so a subscriber's verdict flows back to the control that asked.
    ''' </summary>
    Private Sub CheckIpAddressHandler(ByVal sender As ctlTcpRcp, ByVal cep As IPEndPoint, ByRef bOk As Boolean)
        RaiseEvent evCheckIpAddressX(sender, cep, bOk)
    End Sub

    ''' <summary>
    ''' A second free control takes over the incoming socket while the listener stays in place.
    ''' IndexOf(sender) gives the listener's position, which matches the number it got from Init
    ''' because controls are only appended.
    ''' </summary>
    Private Sub ConnectionRequestHandler(ByVal sender As ctlTcpRcp, ByVal sbc As ctlTcpSock.cSockBufCep, ByVal i64ListenTimeoutSec As Long)

        Dim oTcp As ctlTcpRcp = GetFreeTcpCtl("Connection Request from " & sbc.Socket.RemoteEndPoint.ToString)
        If oTcp Is Nothing Then
            RaiseEvent evError(oTcp, "No more TCP sockets available to accept incoming TCP request on port " & sender.LocalPort)
        Else
            If oTcp.Accept(m_oTcpList.IndexOf(sender), sbc, m_enc, i64ListenTimeoutSec) Then
                RaiseEvent evTcpAccepted(oTcp)
            Else
                RaiseEvent evError(oTcp, "Could not accept incoming TCP request on port " & sender.LocalPort)
            End If
        End If
    End Sub

    Private Sub AddRcpModulesHandler(ByVal sender As ctlTcpRcp, ByVal lstRcp As List(Of IRcp))
        RaiseEvent evAddRcpModules(lstRcp)
    End Sub

    ''' <summary>
    ''' Texts are fetched by number with a German fallback; %0 in text 106 is filled with the pool
    ''' capacity.
    ''' </summary>
    Private Sub Me_evLanguage() Handles Me.evLanguage
        ' language has changed or is chosen for the first time
        Me.Text = " " & AccVb_AppFamily & " " & AccVb_AppComponent & " - TCP/" & LanguageText.GetText(106, "IP Verbindungs-Liste (bis zu %0 Verbindungen)", {CStr(m_lInstances)})
        labNr.Text = LanguageText.GetRow(107, "Nr.")
        LabLocalIP.Text = LanguageText.GetRow(108, "lokale IP")
        labRemoteIP.Text = LanguageText.GetRow(109, "Gegenstelle IP")
        labRemoteHostName.Text = LanguageText.GetRow(116, "Remote hostname (DNS)")
        labTCPstatus.Text = "TCP " & LanguageText.GetRow(110, " Aktivität / Status")
        labRCPstatus.Text = LanguageText.GetRow(111, "Protokollmodule [home <--> guest]: RCP Status der verschiedenen Protokollebenen")
    End Sub

    Private Sub Me_evDispose(ByVal bDisposing As Boolean) Handles Me.evDispose
        ' Here you might dispose your objects

        For Each Tcp As ctlTcpRcp In m_oTcpList
            RemoveHandler Tcp.evCheckIpAddress, AddressOf CheckIpAddressHandler
            RemoveHandler Tcp.evConnectionRequest, AddressOf ConnectionRequestHandler
            RemoveHandler Tcp.evAddRcpModules, AddressOf AddRcpModulesHandler
        Next

    End Sub

    ''' <summary>
    ''' Unless the application is shutting down, closing only hides the form, so the pool and its
    ''' connections stay alive and the form can be shown again.
    ''' </summary>
    Private Sub frmTcpMgr_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If AccVb_AppStatus = APPSTATUS.VB_APP_CLOSING Then
            ' remove all Tcp-entries before the controls will be disposed, otherwise processes
            '	might already try to access disposed controls
            m_oTcpList.Clear()
        Else
            Me.Hide()
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Linear scan in list order, so lower-numbered controls are reused first; e.g. if controls 0
    ''' and 1 are busy and 2 is idle, 2 is returned without creating anything.
    ''' </summary>
    Private Function GetFreeTcpCtl(ByVal sRequester As String) As ctlTcpRcp
        ' returns the first free TCP control (or creates a new one if no free has been found)

        For Each Tcp As ctlTcpRcp In m_oTcpList
            If Tcp.IsBusy = False Then
                ' ok, we found it.
                Return Tcp
            End If
        Next

        ' we did not find a free control.
        '	change array size if required
        Dim oTcp As ctlTcpRcp = CreateNewTcpInstance()
        ' Nothing here means the pool has reached m_lInstances; the user is notified and the
        ' caller gets Nothing so it can raise its own error.
        If oTcp Is Nothing Then
            AccVb_Msg(Me, MSGLEVEL.LOG_MSG, LanguageText.GetRow(112, "TCP-Manager"), LanguageText.GetText(113, "Die maximale Anzahl %0/IP-Verbindungen ist erreicht.\rDie aktuelle Verbindungsanforderung von '%1' kann daher nicht mehr bedient werden.", {"TCP", sRequester}), LanguageText.GetRow(115, "Beenden Sie andere Verbindungen und versuchen Sie es dann erneut"), Nothing, "", "TcpErr_TcpMgr.GetFreeTcpCtl", MSG_ACCEPTSTAT.MSG_AUTOACCEPT, False, False)
        End If
        Return oTcp
    End Function

    ''' <summary>
    ''' The new control's number is the list count before adding, e.g. the fourth control gets lAnz
    ''' = 3, is placed at y = 20 + 16*3 = 68 and is initialised with 3.
    ''' </summary>
    Private Function CreateNewTcpInstance() As ctlTcpRcp

        Dim lAnz As Integer = m_oTcpList.Count

        If lAnz >= m_lInstances Then Return Nothing

        Dim aclTcp As New ctlTcpRcp

        m_oTcpList.Add(aclTcp)
        aclTcp.Parent = Me
        aclTcp.Location = New Point(2, 20 + (cnstTcpHeight * lAnz))
        aclTcp.Height = cnstTcpHeight
        aclTcp.Init(lAnz)
        aclTcp.Visible = True
        Me.Controls.Add(aclTcp)

        ' Matching RemoveHandler calls are made in Me_evDispose.
        AddHandler aclTcp.evCheckIpAddress, AddressOf CheckIpAddressHandler
        AddHandler aclTcp.evConnectionRequest, AddressOf ConnectionRequestHandler
        AddHandler aclTcp.evAddRcpModules, AddressOf AddRcpModulesHandler

        Return aclTcp
    End Function

End Class
