Imports AccVbLib
Imports AccVbLib.AccVbLib

''' <summary>
''' Base of all protocol modules (RCP clients and servers, HTTP, SMTP). It binds the module to one
''' pooled TCP connection (ctlTcpRcp, handed out by TcpMgr) and raises the events of that connection
''' as its own. A module that claims incoming data (bThisIsForMe) becomes the module of the
''' connection. Slots are reused, so the handlers are removed again when the connection ends or the
''' module is disposed.
''' </summary>
Public Class cRcpBase
    Inherits cAccVbClass
    Implements IRcp

    ''' <summary>
    ''' Default timeout in seconds for RCP commands.
    ''' </summary>
    Public Const RCPTIMEOUT As Long = 30

    Public Enum DISCONNECTREASON
        DCR_TCPCLOSED
        DCR_TCPERROR
        DCR_CONNECTFAILED
        DCR_SENDOKFAILED
        DCR_AUTHFAILED
        DCR_CMDTIMEOUT
        DCR_LOGOUTOK
        DCR_LOGOUTFORCED
        DCR_DISCONNECTRECEIVED
        DR_err
    End Enum

    ' One entry per class level; each class writes only its own index.
    Protected p_losStatus As New List(Of String)
    Protected p_sRcpName As String = ""
    Protected p_sLocalRcpEndpoint As String = ""
    Protected p_sRemoteRcpEndpoint As String = ""
    Protected p_sRemoteHostName As String = ""
    Protected p_sLocalHostName As String = Environment.MachineName
    ' True while TcpDisconnect runs
    Protected p_bDisconnecting As Boolean = False

    Private m_oTcp As ctlTcpRcp = Nothing
    Private m_bDisconnectTcpAtDispose As Boolean = True

    Protected Event evTcpConnected()
    Protected Event evTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
    Protected Event evNetworkError(ByVal Sender As Object, ByVal oNetworkError As cNetworkError)
    Protected Event evTcpClosed()

    Public Sub New(ByVal sLocalRcpEndpoint As String, ByVal sRcpName As String, ByVal bDisconnectTcpAtDispose As Boolean)
        MyBase.New()
        p_sLocalRcpEndpoint = sLocalRcpEndpoint
        p_sRcpName = sRcpName
        m_bDisconnectTcpAtDispose = bDisconnectTcpAtDispose
    End Sub

#Region " IRcp "
    Public Sub Init(ByVal oTcp As ctlTcpRcp) Implements IRcp.Init
        ' a module that moves to another slot leaves the old one
        If m_oTcp IsNot Nothing AndAlso m_oTcp IsNot oTcp Then DetachTcp()
        If oTcp Is Nothing OrElse m_oTcp Is oTcp Then Exit Sub
        m_oTcp = oTcp
        AddHandler m_oTcp.evTcpConnected, AddressOf TcpConnectedHandler
        AddHandler m_oTcp.evTcpReceiveString, AddressOf TcpReceiveStringHandler
        AddHandler m_oTcp.evNetworkError, AddressOf TcpNetworkErrorHandler
        AddHandler m_oTcp.evTcpClosed, AddressOf TcpClosedHandler
        AddHandler m_oTcp.evGetRcpStatus, AddressOf GetRcpStatusHandler
        AddHandler m_oTcp.evGetRcpLocalProtocol, AddressOf GetRcpLocalProtocolHandler
        AddHandler m_oTcp.evGetRcpRemoteProtocol, AddressOf GetRcpRemoteProtocolHandler
    End Sub

    Public ReadOnly Property Protocol As String Implements IRcp.Protocol
        Get
            Return p_sRcpName
        End Get
    End Property

    Public Property DisconnectTcpAtDispose As Boolean Implements IRcp.DisconnectTcpAtDispose
        Get
            Return m_bDisconnectTcpAtDispose
        End Get
        Set(value As Boolean)
            m_bDisconnectTcpAtDispose = value
        End Set
    End Property

    Private Sub IRcp_Dispose() Implements IRcp.Dispose
        Dispose()
    End Sub
#End Region

    Private Sub cRcpBase_evDispose() Handles MyBase.evDispose
        If m_bDisconnectTcpAtDispose Then TcpDisconnect()
        DetachTcp()
    End Sub

#Region " TCP "
    ''' <summary>
    ''' Nothing while the module has no connection.
    ''' </summary>
    Protected ReadOnly Property Tcp As ctlTcpRcp
        Get
            Return m_oTcp
        End Get
    End Property

    ''' <summary>
    ''' Takes a free slot of TcpMgr and starts connecting; the result arrives as evTcpConnected or
    ''' evNetworkError. enc Nothing = the encoding of TcpMgr.
    ''' </summary>
    Protected Function TcpConnect(ByVal sIpAddress As String, ByVal sTcpPort As String, ByVal enc As System.Text.Encoding, ByVal bNoDelay As Boolean) As Boolean
        If TcpMgr.Connect(Me, sIpAddress, sTcpPort, enc, bNoDelay) Is Nothing Then
            DetachTcp()
            Return False
        End If
        Return True
    End Function

    Protected Overridable Function TcpSend(ByVal sData As String) As Boolean
        If m_oTcp Is Nothing Then Return False
        Return m_oTcp.Send(sData)
    End Function

    Protected Function TcpSend(ByVal aby As Byte()) As Boolean
        If m_oTcp Is Nothing Then Return False
        Return m_oTcp.Send(aby)
    End Function

    ''' <summary>
    ''' Closes the connection and leaves the slot. A call while it runs (the slot disposes a server
    ''' module, which comes back here) does nothing.
    ''' </summary>
    Protected Function TcpDisconnect() As Boolean
        If p_bDisconnecting OrElse m_oTcp Is Nothing Then Return False
        p_bDisconnecting = True
        Dim oTcp As ctlTcpRcp = m_oTcp
        oTcp.Disconnect()
        DetachTcp()
        p_bDisconnecting = False
        Return True
    End Function

    ''' <summary>
    ''' Connect, Listen and Accept switch logging on again, so call it once connected.
    ''' </summary>
    Protected Sub TcpDisableLogging()
        If m_oTcp IsNot Nothing Then m_oTcp.Logging = False
    End Sub

    Public Function IsTcpConnected() As Boolean
        Return m_oTcp IsNot Nothing AndAlso m_oTcp.IsConnected
    End Function

    Protected ReadOnly Property TcpIndex As Integer
        Get
            Return If(m_oTcp Is Nothing, -1, m_oTcp.index)
        End Get
    End Property

    ''' <summary>
    ''' Shown in the status of the connection.
    ''' </summary>
    Protected Property TcpCloseReason As String
        Get
            Return If(m_oTcp Is Nothing, "", m_oTcp.CloseReason)
        End Get
        Set(value As String)
            If m_oTcp IsNot Nothing Then m_oTcp.CloseReason = value
        End Set
    End Property

    Private Sub DetachTcp()
        If m_oTcp Is Nothing Then Exit Sub
        RemoveHandler m_oTcp.evTcpConnected, AddressOf TcpConnectedHandler
        RemoveHandler m_oTcp.evTcpReceiveString, AddressOf TcpReceiveStringHandler
        RemoveHandler m_oTcp.evNetworkError, AddressOf TcpNetworkErrorHandler
        RemoveHandler m_oTcp.evTcpClosed, AddressOf TcpClosedHandler
        RemoveHandler m_oTcp.evGetRcpStatus, AddressOf GetRcpStatusHandler
        RemoveHandler m_oTcp.evGetRcpLocalProtocol, AddressOf GetRcpLocalProtocolHandler
        RemoveHandler m_oTcp.evGetRcpRemoteProtocol, AddressOf GetRcpRemoteProtocolHandler
        m_oTcp = Nothing
    End Sub
#End Region

#Region " Events of the slot "
    Private Sub TcpConnectedHandler(ByVal Sender As ctlTcpRcp, ByRef bHandled As Boolean)
        RaiseEvent evTcpConnected()
    End Sub

    Private Sub TcpReceiveStringHandler(ByVal Sender As ctlTcpRcp, ByRef sData As String, ByRef oRcp As IRcp)
        Dim bThisIsForMe As Boolean = False
        RaiseEvent evTcpIncomingData(sData, bThisIsForMe)
        ' the dispatcher hands the connection to the module that claims the data
        If bThisIsForMe Then oRcp = Me
    End Sub

    Private Sub TcpNetworkErrorHandler(ByVal Sender As Object, ByVal oNetworkError As cNetworkError)
        RaiseEvent evNetworkError(Sender, oNetworkError)
        ' a connection that failed (e.g. refused) frees the slot as a close does
        If Not IsTcpConnected() Then DetachTcp()
    End Sub

    Private Sub TcpClosedHandler(ByVal Sender As ctlTcpRcp)
        RaiseEvent evTcpClosed()
        ' the slot is free for the next connection
        DetachTcp()
    End Sub

    ' Only the module of the connection answers; while a dispatcher still looks for it, the slot shows the received data.
    Private Sub GetRcpStatusHandler(ByVal Sender As ctlTcpRcp, ByRef sStatus As String)
        If Sender.Rcp Is Me Then sStatus = GetStatus()
    End Sub

    Private Sub GetRcpLocalProtocolHandler(ByVal Sender As ctlTcpRcp, ByRef s As String)
        If Sender.Rcp Is Me Then s = p_sLocalRcpEndpoint
    End Sub

    Private Sub GetRcpRemoteProtocolHandler(ByVal Sender As ctlTcpRcp, ByRef s As String)
        If Sender.Rcp Is Me Then s = p_sRemoteRcpEndpoint
    End Sub
#End Region

#Region " Status and descriptions "
    ''' <summary>
    ''' The status entry of index i, or with -1 all non-empty entries joined.
    ''' </summary>
    Public Function GetStatus(Optional ByVal i As Integer = -1) As String
        If i >= 0 AndAlso i < p_losStatus.Count Then Return p_losStatus(i)
        Return String.Join(" / ", p_losStatus.Where(Function(s) Len(s) <> 0))
    End Function

    ''' <summary>
    ''' e.g. "AMS_RCP@host(10.1.2.3:23)"
    ''' </summary>
    Public ReadOnly Property RemoteRcpEndpointDescription As String
        Get
            Return If(Len(p_sRemoteRcpEndpoint) <> 0, p_sRemoteRcpEndpoint, p_sRcpName) & "@" & p_sRemoteHostName & "(" & If(m_oTcp Is Nothing, "", m_oTcp.RemoteIP & ":" & m_oTcp.RemotePort) & ")"
        End Get
    End Property

    Public ReadOnly Property RemoteRcpEndpointDescriptionWithoutPort As String
        Get
            Return If(Len(p_sRemoteRcpEndpoint) <> 0, p_sRemoteRcpEndpoint, p_sRcpName) & "@" & p_sRemoteHostName & "(" & If(m_oTcp Is Nothing, "", m_oTcp.RemoteIP) & ")"
        End Get
    End Property

    Public ReadOnly Property LocalRcpEndpointDescription As String
        Get
            Return p_sLocalRcpEndpoint & "@" & p_sLocalHostName & "(" & If(m_oTcp Is Nothing, "", m_oTcp.LocalIP & ":" & m_oTcp.LocalPort) & ")"
        End Get
    End Property
#End Region

End Class
