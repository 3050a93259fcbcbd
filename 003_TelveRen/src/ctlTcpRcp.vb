' Wraps one socket control (ctlTcpSock1) as a pooled connection entity that either connects out,
' listens, or takes over a queued request, and it forwards the socket's events to its owner with
' itself as sender. Init must run once to wire the socket handlers. Connect, Listen or Accept then
' reset the per-connection state and subscribe to the timer, whose ticks refresh the status label,
' enforce the listen and alive deadlines and unsubscribe once the socket is idle. Until a protocol
' module (IRcp) is attached, received text builds up in a buffer where "connect ... to ..."
' headers and alive probes are recognised. Meanwhile a dispatcher built from evAddRcpModules waits
' for a subscriber to nominate the module. A close, whether from the socket event or from
' Disconnect, releases the dispatcher and module and clears the buffer and deadlines.
Imports System.Text
Imports System.Net
Imports AccVbLib
Imports System.Net.Sockets
Imports System.ComponentModel

Public Class ctlTcpRcp : Inherits AccVbUserControl

    ''' <summary>
    ''' Pool index set by Init; it appears as "TCP[n]" in every log line and on labIndex.
    ''' </summary>
    Private m_lIdx As Integer = 0
    ''' <summary>
    ''' Protocol module that owns this connection's data. Nothing means it is still undetermined,
    ''' which turns on buffering, alive handling and both timeouts. Connect or
    ''' RegisterRcpForThisSocket sets it, and ResetConnectionParams clears it.
    ''' </summary>
    Private m_oRcp As IRcp = Nothing
    ''' <summary>
    ''' Echo and Logging are forced back to False and True by InitConnectionParams at every Connect,
    ''' Listen and Accept.
    ''' </summary>
    Private m_bEcho As Boolean = False
    Private m_bLogging As Boolean = True
    ''' <summary>
    ''' Set once any alive probe has been answered. It is only displayed, and only
    ''' InitConnectionParams clears it, so it survives a close.
    ''' </summary>
    Private m_bAliveCheck As Boolean = False
    ''' <summary>
    ''' Client and server names taken from a first line "connect &lt;from&gt; to &lt;to&gt;"; they
    ''' are only displayed.
    ''' </summary>
    Private m_sRcpFrom As String = Nothing
    Private m_sRcpTo As String = Nothing
    ''' <summary>
    ''' Used in both directions: Send(String) encodes with it and ReceiveHandler decodes with it. It
    ''' is kept across connections unless replaced.
    ''' </summary>
    Private m_enc As Encoding = AccVbLib.AccVb_Encoding
    ''' <summary>
    ''' Text received while no module is attached, with answered alive lines removed. It is cleared
    ''' on close.
    ''' </summary>
    Private ReadOnly m_sbReceivedData As New StringBuilder
    ''' <summary>
    ''' Seconds given to Listen. This listening entity never turns them into its own deadline; they
    ''' are handed on with evConnectionRequest.
    ''' </summary>
    Private m_i64ListenTimeoutSec As Long = 0
    ''' <summary>
    ''' Absolute deadline in DAT_GetCurrentSecond seconds, set by Accept; 0 means no deadline.
    ''' </summary>
    Private m_i64ListenTimeout As Long = 0
    ''' <summary>
    ''' 1.5 * 60 gives 90 seconds of grace after each answered alive probe.
    ''' </summary>
    Private Const cnstAliveTimeoutSec As Long = 1.5 * 60
    ''' <summary>
    ''' Second of the last answered probe plus 90, and 0 before the first probe. For a probe at
    ''' second 1000, the first timer tick after 1090 disconnects unless a module has been attached.
    ''' </summary>
    Private m_i64AliveTimeout As Long = 0
    ''' <summary>
    ''' Last non-empty status text. DisplayConStatus keeps it when a tick produces no new text.
    ''' </summary>
    Private m_sStatus As String = ""
    ''' <summary>
    ''' Byte counters are reset per connection and shown in DisplayStatusInfo.
    ''' </summary>
    Private m_i64BytesSent As Long = 0
    Private m_i64BytesReceived As Long = 0
    ''' <summary>
    ''' CloseInfo comes from the socket's closed event or from Disconnect. CloseReason is set by
    ''' callers before they disconnect and appears in the log and the status.
    ''' </summary>
    Private m_sCloseInfo As String = Nothing
    Private m_sCloseReason As String = Nothing
    ''' <summary>
    ''' Recreated on every right-click on the status label. It is declared WithEvents so that
    ''' selections reach m_oPopupMenu_evSelected.
    ''' </summary>
    Private WithEvents m_oPopupMenu As AccVbLib.frmPopupMenu
    Private m_oRcpDispatcher As cRcpDispatcher    ' Auflistung von Rcp's, welche für die Protokoll-Erkennung auf eingehenden Daten dieser Verbindung herangezogen werden
    ''' <summary>
    ''' True from a successful Accept until the first data arrives, so ReceiveHandler creates the
    ''' dispatcher exactly then. Outgoing connections never set it.
    ''' </summary>
    Private m_bAccepting As Boolean = False
    ''' <summary>
    ''' Maximum number of characters of escaped buffer text shown in the status while the dispatcher
    ''' is active.
    ''' </summary>
    Private Const cnstMaxLenReceivedDataInStatus As Integer = 100
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Disposes the module and removes every handler that Init added, so the socket's events no
    ''' longer reach this instance.
    ''' </summary>
    Private Sub Me_evDispose(bDisposing As Boolean) Handles Me.evDispose
        AccVbLib.cObjectMgr.DisposeObj(m_oRcp)
        RemoveHandler ctlTcpSock1.evTcpRequest, AddressOf RequestHandler
        RemoveHandler ctlTcpSock1.evTcpConnected, AddressOf ConnectedHandler
        RemoveHandler ctlTcpSock1.evTcpClosed, AddressOf ClosedHandler
        RemoveHandler ctlTcpSock1.evTcpSendComplete, AddressOf SentHandler
        RemoveHandler ctlTcpSock1.evTcpDataArrival, AddressOf ReceiveHandler
        RemoveHandler ctlTcpSock1.evAesDecoderStatus, AddressOf AesDecoderStatusHandler
        RemoveHandler ctlTcpSock1.evTcpWarning, AddressOf WarningHandler
        RemoveHandler ctlTcpSock1.evNetworkError, AddressOf ErrorHandler
    End Sub
    '######################################################################################################################################
    'Rcp-Events, also Protocol(Service(Request Provider(here: ctlTcpRcp)))
    '------------------------------------------------------------------
    ' Events von tcpsock
    Public Event evTcpConnected(Sender As ctlTcpRcp, ByRef bHandled As Boolean)
    ''' <summary>
    ''' Raised at the end of a successful Accept, after logging.
    ''' </summary>
    Public Event evTcpAccepted(Sender As ctlTcpRcp)
    Public Event evTcpClosed(Sender As ctlTcpRcp)
    Public Event evTcpSent(Sender As ctlTcpRcp)                                                   ' Wird noch ausgelöst wenn Empfangspuffer voll, so dass bei 'Flow Control' das Sendeend warted bis Empfangsende Puffer leert
    ''' <summary>
    ''' Carries the byte count of the completed send; evTcpSent is raised just before it without the
    ''' count.
    ''' </summary>
    Public Event evTcpSentX(Sender As ctlTcpRcp, iCnt As Integer)
    Public Event evAesDecoderStatus(sender As ctlTcpRcp, iTcpIdx As Integer, _
                                               iAesPacketsDecoded As Integer, iAesBytesDecoded As Integer, _
                                               iAesBytesWaiting As Integer, iAesNextPacketLength As Integer)
    ''' <summary>
    ''' Raised with the raw bytes before decoding and before alive stripping. A subscriber may set
    ''' oRcp to nominate a module; the same variable then goes to evTcpReceiveString and finally to
    ''' RegisterRcpForThisSocket.
    ''' </summary>
    Public Event evTcpReceive(Sender As ctlTcpRcp, ByRef bytes() As Byte, ByRef oRcp As IRcp)
    ''' <summary>
    ''' Receives the whole decoded chunk, including alive lines, because only the internal buffer is
    ''' stripped.
    ''' </summary>
    Public Event evTcpReceiveString(Sender As ctlTcpRcp, ByRef sData As String, ByRef oRcp As IRcp)
    ''' <summary>
    ''' Its Caller has already been prefixed with "TCP[n]." by ErrorHandler.
    ''' </summary>
    Public Event evNetworkError(Sender As Object, oNetworkError As cNetworkError)
    Public Event evDnsResultLocal(sender As ctlDnsHostName, hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String)
    Public Event evDnsResultRemote(sender As ctlDnsHostName, hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String)

    'Stati etc. abfragen
    Public Event evGetRcpStatus(ByVal Sender As ctlTcpRcp, ByRef sStatus As String)
    ''' <summary>
    ''' Queried on every timer tick by DisplayConStatus and by Connect for its log line. An empty
    ''' answer leaves the last known name in the label.
    ''' </summary>
    Public Event evGetRcpLocalProtocol(ByVal Sender As ctlTcpRcp, ByRef s As String)
    Public Event evGetRcpRemoteProtocol(ByVal Sender As ctlTcpRcp, ByRef s As String)

    '######################################################################################################################################
    'Request Provider Events
    '------------------------------------------------------------------
    Public Event evConnectionRequest(ByVal sender As ctlTcpRcp, ByVal sbc As ctlTcpSock.cSockBufCep, ByVal i64ListenTimeoutSec As Long)
    ''' <summary>
    ''' bOk starts as True, and a subscriber setting it to False makes RequestHandler dispose the
    ''' request.
    ''' </summary>
    Public Event evCheckIpAddress(ByVal sender As ctlTcpRcp, ByVal cep As IPEndPoint, ByRef bOk As Boolean)
    ' Vom Protokoll-Dispatcher, für die Protokoll-Analyse auf eingehenden Daten aktivvierte Services
    Public Event evAddRcpModules(ByVal sender As ctlTcpRcp, ByVal lstRcp As List(Of IRcp))


    ' Secure protocol activation
    Public Function ActivateAes(abyAcryt As Byte()) As Boolean
        ' Returns the socket's result. ResetConnectionParams passes Nothing here on every close.
        Return ctlTcpSock1.ActivateAes(abyAcryt)
    End Function
    ' Kann als Filter verwendet werden
    Public ReadOnly Property IsEncrypted As Boolean
        Get
            Return ctlTcpSock1.IsEncrypted
        End Get
    End Property
    '-Sender side----------------------------------------------------------------
    Public Function Send(aby As Byte()) As Boolean
        ' Dieses Wrapping nur für direkten Durchgriff
        Return ctlTcpSock1.Send(aby)
    End Function

    ''' <summary>
    ''' A string with Len 0, which includes Nothing, is rejected with a log entry and False.
    ''' Otherwise the text is logged escaped, encoded with StringEncoder and sent through the byte
    ''' overload, whose result is returned.
    ''' </summary>
    Public Function Send(sData As String) As Boolean
        If Len(sData) = 0 Then
            LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Send was called with empty string", 2)
            Return False
        Else
            If m_bLogging Then LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "] --> " & AccVb_Escaping(sData), 14)
            Dim aby As Byte() = m_enc.GetBytes(sData)
            Return Send(aby)
        End If
    End Function
    '###
    Public Sub Disconnect(Optional bDontDisposeRcp As Boolean = False)
        ' Static locals in an instance method are per instance. This flag turns a nested call made
        ' while this Disconnect is running into a no-op, so the reset runs only once.
        Static s_bDisconnecting As Boolean = False
        If Not s_bDisconnecting Then
            s_bDisconnecting = True
            LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Disconnect" & If(m_sCloseReason Is Nothing, "", " by " & m_sCloseReason), 13)
            ' The socket is closed first. ResetConnectionParams then disposes the dispatcher and,
            ' on a server socket unless bDontDisposeRcp is set, the module.
            ctlTcpSock1.Disconnect()
            ResetConnectionParams(bDontDisposeRcp)
            ' Set after the reset, so this text replaces any close info stored while the socket
            ' was closing.
            m_sCloseInfo = "disconnected by calling Disconnect" & If(m_sCloseReason Is Nothing, "", " by " & m_sCloseReason)
            s_bDisconnecting = False
        End If
    End Sub
    'Parameter des Objektes
    '----------------------
    'Echo als Antwort senden (gilt als DebugHilfe für Testabläufe!)
    Public Property Echo() As Boolean
        Get
            Return m_bEcho
        End Get
        Set(Value As Boolean)
            m_bEcho = Value
        End Set
    End Property
    'Logging on/off
    Public Property Logging As Boolean
        Get
            Return m_bLogging
        End Get
        Set(Value As Boolean)
            m_bLogging = Value
        End Set
    End Property
    'Text encoding
    Public Property StringEncoder As Encoding
        Get
            Return m_enc
        End Get
        Set(Value As Encoding)
            ' Nothing is ignored, so the encoding can never be cleared.
            If Value IsNot Nothing Then m_enc = Value
        End Set
    End Property
    '-Informations----------------------------------------------------------------
    Public ReadOnly Property Rcp() As IRcp
        Get
            Return m_oRcp
        End Get
    End Property
    Public ReadOnly Property RcpDispatcher() As cRcpDispatcher
        Get
            Return m_oRcpDispatcher
        End Get
    End Property
    'Verbindungsaufbau oder schon Verbindung?
    Public ReadOnly Property IsConnected As Boolean
        Get
            If ctlTcpSock1 Is Nothing Then Return False
            Return ctlTcpSock1.IsConnected
        End Get
    End Property
    'TcpServer befindet sich im Status Listen?
    Public ReadOnly Property IsTcpSvr As Boolean
        Get
            If ctlTcpSock1 Is Nothing Then Return False
            Return ctlTcpSock1.IsTcpSvr
        End Get
    End Property
    'Verbindung wurde von TCP-Manager/ListenSchleifeirgendwann akzeptiert?
    Public ReadOnly Property TcpAccepted As Boolean
        Get
            If ctlTcpSock1 Is Nothing Then Return False
            Return ctlTcpSock1.TcpAccepted
        End Get
    End Property
    Public ReadOnly Property ConnectionStartTime As Date
        Get
            Return ctlTcpSock1.ConnectionStartTime
        End Get
    End Property
    Public ReadOnly Property ConnectionEndTime As Date
        Get
            Return ctlTcpSock1.ConnectionEndTime
        End Get
    End Property
    Public ReadOnly Property LastActivityTime As Date
        Get
            Return ctlTcpSock1.LastActivityTime
        End Get
    End Property
    'Konkreter Status
    Public ReadOnly Property Status As String
        Get
            ' Joins the socket control's own status label and this control's label with " - ".
            Return ctlTcpSock1.labStatus.Text & " - " & labStatus.Text
        End Get
    End Property
    'Die IP-Adresse der Gegenstelle
    Public ReadOnly Property RemoteIP As String
        Get
            Try
                ' Any exception while reading the remote endpoint is logged and gives an empty
                ' string.
                Return ctlTcpSock1.RemoteCep.Address.ToString()
            Catch ex As Exception
                LogMgr.LogMsg(Me, "TCP[" & index & "]: Could not evaluate RemoteIP:" & ex.Message, 2)
                Return ""
            End Try
        End Get
    End Property
    'Port der Gegenstelle
    Public ReadOnly Property RemotePort As Integer
        Get
            Try
                ' Any exception is logged and gives port 0.
                Return ctlTcpSock1.RemoteCep.Port
            Catch ex As Exception
                LogMgr.LogMsg(Me, "TCP[" & index & "]: Could not evaluate RemotePort:" & ex.Message, 2)
                Return 0
            End Try
        End Get
    End Property
    'HostNamen der Gegenstelle
    Public ReadOnly Property RemoteHost As String
        Get
            Return ctlTcpSock1.RemoteHostName ' Set when Endpoint exists, while ip address value is set as well
        End Get
    End Property
    'Ergebnis des namensauflösungsvorgangs der entferntenstelle
    Public ReadOnly Property RemoteHostNameStatus As ctlDnsHostName.GETHOSTNAMESTAT
        Get
            Return ctlTcpSock1.RemoteHostNameStatus ' Set when Endpoint exists, while ip address value is set as well
        End Get
    End Property
    'Die IP-Adresse des Gerätes über das die Verbindung läuft
    Public ReadOnly Property LocalIP As String
        Get
            Try
                ' Any exception is logged and gives an empty string.
                Return ctlTcpSock1.LocalCep.Address.ToString()
            Catch ex As Exception
                LogMgr.LogMsg(Me, "LocalIP:" & ex.Message, 2)
                Return ""
            End Try
        End Get
    End Property
    'Port über unsere Seite der Verbindung
    Public ReadOnly Property LocalPort As Integer
        Get
            Try
                ' Any exception is logged and gives port 0.
                Return ctlTcpSock1.LocalCep.Port
            Catch ex As Exception
                LogMgr.LogMsg(Me, "TelveRen.TcpRcp.LocalPort: " & ex.Message, 2)
                Return 0
            End Try
        End Get
    End Property
    'HostNamen der lokalen Stelle
    Public ReadOnly Property LocalHost As String
        Get
            Return ctlTcpSock1.LocalHostName ' Set when Endpoint exists, while ip address value is set as well
        End Get
    End Property
    'Ergebnis des namensauflösungsvorgangs der lokalen Stelle
    Public ReadOnly Property LocalHostNameStatus As ctlDnsHostName.GETHOSTNAMESTAT
        Get
            Return ctlTcpSock1.LocalHostNameStatus ' Set when Endpoint exists, while ip address value is set as well
        End Get
    End Property

    Public ReadOnly Property CloseInfo As String
        Get
            Return m_sCloseInfo
        End Get
    End Property
    ' Dient nur für die Anzeige, welche Operation schiefgelaufen ist
    Public Property CloseReason As String
        Get
            Return m_sCloseReason
        End Get
        Set(value As String)
            ' A reason set before a disconnect shows up in Disconnect's log, in CloseInfo and in
            ' the status. Only InitConnectionParams clears it.
            m_sCloseReason = value
        End Set
    End Property
    Public Function ReceivedStringsUntilNow() As String
        ' Holds only text received while no module is attached, minus answered alive lines. It is
        ' empty after a close.
        Return m_sbReceivedData.ToString()
    End Function
    ' Die Protokolleinheiten werden in mehreren Stufen aufgebaut, bei eingehenden Daten muss daher geprüft hwerden, von wem diese weiterzubearbeiten sind
    Public Function RegisterRcpForThisSocket(oRcp As IRcp, Optional bForceRegistering As Boolean = False) As Boolean
        ' A module is accepted only while a dispatcher exists, or when forced. The dispatcher is
        ' then disposed with the winner passed in and dropped, so later calls fall into the
        ' logging branches. Nothing, or the module already attached, returns False silently, and
        ' True is returned only on registration.
        Dim bOk As Boolean = False
        Dim sProt As String = ""
        If oRcp IsNot Nothing Then
            If m_oRcpDispatcher IsNot Nothing OrElse bForceRegistering Then
                m_oRcp = oRcp
                bOk = True
                If m_oRcpDispatcher IsNot Nothing Then
                    m_oRcpDispatcher.Dispose(m_oRcp)
                    m_oRcpDispatcher = Nothing
                End If
                RaiseEvent evGetRcpRemoteProtocol(Me, sProt)
                LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Dispatcher: Protocol module '" & m_oRcp.Protocol & "' will handle data from " & sProt & "(" & Me.RemoteIP & ").", 13)
            ElseIf m_oRcp Is Nothing Then
                LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Dispatcher: Protocol module '" & oRcp.Protocol & "' would like to handle data from this connection, but connection was terminated already.", 2)
            ElseIf m_oRcp IsNot oRcp Then
                LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Dispatcher: Protocol module '" & oRcp.Protocol & "' would like to handle data from this connection, but protocol module '" & m_oRcp.Protocol & "' is already attached to this connection.", 2)
            End If
        End If
        Return bOk
    End Function
    '0 Based index
    Public ReadOnly Property index As Integer
        Get
            Return m_lIdx
        End Get
    End Property
    ' called after allocating new entity from pool
    Friend Sub Init(iIndex As Integer)
        ' Per-instance static, so each pooled entity initialises once; a second call reports an
        ' app error and returns.
        Static s_bInitialized As Boolean = False
        If s_bInitialized Then
            AccVb_AppError(Me.GetType().Name, "Multiple call of Sub 'Init' is not allowed!")
            Exit Sub
        End If
        s_bInitialized = True
        Me.OnLoad(EventArgs.Empty)
        Me.CreateHandle()
        m_lIdx = iIndex
        labIndex.Text = iIndex & ":"
        labStatus.Text = ""
        'Pass on events
        ctlTcpSock1.Init()
        ' Each AddHandler here is matched by a RemoveHandler in Me_evDispose.
        AddHandler ctlTcpSock1.evTcpRequest, AddressOf RequestHandler
        AddHandler ctlTcpSock1.evTcpConnected, AddressOf ConnectedHandler
        AddHandler ctlTcpSock1.evTcpClosed, AddressOf ClosedHandler
        AddHandler ctlTcpSock1.evTcpSendComplete, AddressOf SentHandler
        AddHandler ctlTcpSock1.evTcpDataArrival, AddressOf ReceiveHandler
        AddHandler ctlTcpSock1.evAesDecoderStatus, AddressOf AesDecoderStatusHandler
        AddHandler ctlTcpSock1.evTcpWarning, AddressOf WarningHandler
        AddHandler ctlTcpSock1.evNetworkError, AddressOf ErrorHandler
    End Sub
    Friend Function IsBusy() As Boolean
        Return ctlTcpSock1.IsBusy
    End Function
    ' Connect to remote endpoint
    Friend Function Connect(oRcp As IRcp, sIpAddress As String, sTcpPort As String, Optional StringEncoder As Encoding = Nothing, Optional bNoDelay As Boolean = True) As Boolean
        ' Resets counters, echo, logging and close info. A module left from an earlier connection
        ' is cleared only by ResetConnectionParams.
        InitConnectionParams()
        m_sStatus = "Connecting..."
        m_oRcp = oRcp
        ' The module is attached and initialised before the socket connects. An outgoing
        ' connection therefore never gets a dispatcher, and its data skips the buffer.
        If m_oRcp IsNot Nothing Then m_oRcp.Init(Me)
        If StringEncoder IsNot Nothing Then m_enc = StringEncoder
        Dim sLocalProt As String = ""
        RaiseEvent evGetRcpLocalProtocol(Me, sLocalProt)
        LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Connect " & sLocalProt & " -> " & sIpAddress & ":" & sTcpPort, 13)
        ' This subscription drives status refresh, the socket error check and the timeouts until
        ' the socket is no longer busy.
        TimerMgr.Subscribe(Me, AccVbLib.frmTimerMgr.TIMER_TYPE.WaitingForProtocolVar, AccVbLib.frmTimerMgr.eTimerEventsDependingOnAppStatus.None)
        ' Returns the socket's result. Later failures arrive through ErrorHandler or the closed
        ' event.
        Return ctlTcpSock1.Connect(sIpAddress, sTcpPort, bNoDelay)
    End Function
    ' Listen
    '-Listener--------------------------
    Friend Function Listen(sTcpPort As String, Optional sHostNameOrAddress As String = "", Optional bNoDelay As Boolean = True, Optional i64ListenTimeoutSec As Long = 0) As Boolean
        InitConnectionParams()
        m_sStatus = "Listening..."
        TimerMgr.Subscribe(Me, AccVbLib.frmTimerMgr.TIMER_TYPE.WaitingForProtocolVar, AccVbLib.frmTimerMgr.eTimerEventsDependingOnAppStatus.None)
        ' Only stored here; the deadline itself is created by Accept from its own argument.
        m_i64ListenTimeoutSec = i64ListenTimeoutSec
        ' On success the log includes the socket's local address and any LocalCepError. On failure
        ' a ListenFailed_OnPort error goes through ErrorHandler, so subscribers or the fallback
        ' message see it.
        If ctlTcpSock1.Listen(sTcpPort, sHostNameOrAddress, bNoDelay) Then
            LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Listen on port " & sTcpPort & ", IP address from TCP/IP socket: " & ctlTcpSock1.LocalCep.Address.ToString() & If(ctlTcpSock1.LocalCepError Is Nothing, "", " " & ctlTcpSock1.LocalCepError) & ", windows machine name: " & Environment.MachineName, 13)
            Return True
        Else
            ErrorHandler(Me, New cNetworkError(cNetworkError.eNetworkError.ListenFailed_OnPort, 0, sTcpPort, "TcpRcp.Listen", "Listen failed on Port '" & sTcpPort & "'", cNetworkError.eOsiLayer4Protocol.TCP, cNetworkError.eOsiLayer3Protocol.IP))
            Return False
        End If
    End Function
    '-Listener--------------------------
    'Verbindung aus Warteschlange entgegennehmen
    Friend Function Accept(lIndexOfListenCon As Integer, sbc As ctlTcpSock.cSockBufCep, Optional StringEncoder As Encoding = Nothing, Optional i64ListenTimeoutSec As Long = 0) As Boolean
        InitConnectionParams()
        TimerMgr.Subscribe(Me, AccVbLib.frmTimerMgr.TIMER_TYPE.WaitingForProtocolVar, AccVbLib.frmTimerMgr.eTimerEventsDependingOnAppStatus.None)
        ' 0 keeps the deadline off. Example: Accept at second 5000 with 30 gives 5030; without a
        ' module by then, the timer disconnects with reason ListenTimeout.
        If i64ListenTimeoutSec <> 0 Then
            m_i64ListenTimeout = DateAndTimeLib.DAT_GetCurrentSecond() + i64ListenTimeoutSec
        End If
        If StringEncoder IsNot Nothing Then
            m_enc = StringEncoder
        End If
        ' The pending request sbc is taken over by this entity's socket. lIndexOfListenCon is used
        ' only in the log.
        If ctlTcpSock1.Accept(sbc) Then
            LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Accept connection from " & Me.RemoteIP & ":" & Me.RemotePort & " -> " & System.Net.Dns.GetHostName() & "(" & Me.LocalIP & ":" & Me.LocalPort & ") from listening socket TCP[" & lIndexOfListenCon & "]" & TimerMgr.CheckTimerStatus(100), 13)
            ' Set only after success, so the dispatcher is built on the first data of an accepted
            ' connection.
            m_bAccepting = True
            RaiseEvent evTcpAccepted(Me)
            Return True
        Else
            ' RemoteIP and RemotePort may yield "" and 0 here, because their getters catch
            ' failures.
            Dim sRemote As String = Me.RemoteIP & ":" & Me.RemotePort
            ErrorHandler(Me, New cNetworkError(cNetworkError.eNetworkError.AcceptFailed, 0, sRemote, "TcpRcp.Accept", "Accept from '" & sRemote & "' failed", cNetworkError.eOsiLayer4Protocol.TCP, cNetworkError.eOsiLayer3Protocol.IP))
            Return False
        End If
    End Function
    'Anruf an Server(IP,Port), der von unser Listener entgegengenommen werden kann
    Private Sub RequestHandler(ByVal sender As Object, ByVal sbc As ctlTcpSock.cSockBufCep)
        ' Requests are handled only while AccVb_AppStatus is at most APPSTATUS_Closing.
        If AccVb_AppStatus <= AccVbLib.AccVbLib.APPSTATUS_Closing Then
            Try
                ' IP-Address prüfen
                Dim ipep As IPEndPoint = CType(sbc.Socket.RemoteEndPoint, IPEndPoint)
                Dim bOk As Boolean = True
                LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].RequestHandler - Check connection request from " & ipep.ToString & TimerMgr.CheckTimerStatus(100), 13)
                RaiseEvent evCheckIpAddress(Me, ipep, bOk)
                If bOk Then
                    ' The request and the listening entity's timeout seconds go to subscribers;
                    ' accepting it is left to them.
                    RaiseEvent evConnectionRequest(Me, sbc, m_i64ListenTimeoutSec)
                Else
                    ' Rejected requests are disposed here and never reach evConnectionRequest.
                    cObjectMgr.DisposeObj(sbc)
                End If
            Catch ex As Exception
                AccVb_Msg(Me, AccVbLib.AccVbLib.MSGLEVEL_Warning, "Annahme von TCP Verbindungen", "IP-Adresse des Anrufers konnte nicht ermittelt werden." & vbLf, "", Nothing, ex.ToString(), "TcpErrAcceptFailed_NoIpaAvailable", AccVbLib.AccVbLib.MSG_ACCEPTSTAT_Ok, True, True)
            Finally
                ' In Finally, so the listener is re-armed after every request, whether accepted,
                ' rejected or failed.
                ctlTcpSock1.PrepareForNextConnectionRequest()
            End Try
        End If
    End Sub
    '###
    Private Sub ConnectedHandler(sender As Object)
        ' The default log line is written unless a subscriber sets bHandled.
        Dim bHandled As Boolean = False
        RaiseEvent evTcpConnected(Me, bHandled)
        If Not bHandled Then
            LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Connected to " & ctlTcpSock1.RemoteCep.ToString() & If(ctlTcpSock1.RemoteCepError Is Nothing, "", " " & ctlTcpSock1.RemoteCepError), 13)
        End If
    End Sub
    Private Sub SentHandler(sender As Object, iCnt As Integer)
        ' Bytes are counted before either event is raised.
        m_i64BytesSent += iCnt
        RaiseEvent evTcpSent(Me)
        RaiseEvent evTcpSentX(Me, iCnt)
    End Sub
    Private Sub AesDecoderStatusHandler(sender As ctlTcpSock, iAesPacketsDecoded As Integer, iAesBytesDecoded As Integer, iAesBytesWaiting As Integer, iAesNextPacketLength As Integer)
        ' The text is built only when log type 18 is enabled, but the event below is always
        ' raised. Example: 32 bytes from 2 packets, 5 waiting, next length 48 gives "32 bytes
        ' decrypted from 2 AES packets, 5 unencrypted bytes are waiting for next IP packets,
        ' because 48 is the length of next AES packet".
        If LogMgr.IsLogEntryTypeEnabled(18) Then
            Dim sb As New StringBuilder()
            If iAesBytesDecoded <> 0 Then
                sb.Append(iAesBytesDecoded & " bytes decrypted from " & iAesPacketsDecoded & " AES packets")
            End If
            If iAesBytesWaiting <> 0 OrElse iAesNextPacketLength <> 0 Then
                If sb.Length <> 0 Then sb.Append(", ")
                sb.Append(iAesBytesWaiting & " unencrypted bytes are waiting for next IP packets, because " & iAesNextPacketLength & " is the length of next AES packet")
            End If
            ' Reached only when decoded bytes, waiting bytes and next length are all 0.
            If sb.Length = 0 Then
                LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].AesDecoderStatusHandler: Event without any relevant data", 2)
            Else
                LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].AES " & sb.ToString(), 18)
            End If
        End If
        RaiseEvent evAesDecoderStatus(Me, m_lIdx, iAesPacketsDecoded, iAesBytesDecoded, iAesBytesWaiting, iAesNextPacketLength)
    End Sub
    Private Sub ReceiveHandler(ByVal sender As Object, ByVal aby As Byte())
        ' Data arriving after the app status has passed Closing is dropped entirely: it is not
        ' counted, echoed or raised.
        If AccVb_AppStatus <= AccVbLib.AccVbLib.APPSTATUS_Closing Then
            ' Daten für tiefere Programmebenen empfangen
            If m_bAccepting Then
                m_bAccepting = False
                If m_oRcp Is Nothing Then
                    Dim lstRcp As New List(Of IRcp)
                    RaiseEvent evAddRcpModules(Me, lstRcp)
                    m_oRcpDispatcher = New cRcpDispatcher(Me, lstRcp)
                End If
            End If

            m_i64BytesReceived += aby.Count
            ' Echo returns the raw bytes before any subscriber sees them.
            If m_bEcho Then ctlTcpSock1.Send(aby)
            Dim oRcp As IRcp = Nothing
            RaiseEvent evTcpReceive(Me, aby, oRcp)
            ' Each chunk is decoded on its own with the current encoding.
            Dim sData As String = m_enc.GetString(aby)
            If m_bLogging Then LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "] <-- " & AccVb_Escaping(sData), 14)
            ' Buffered only while no module is attached; once a module is attached, text goes only
            ' to subscribers.
            If m_oRcp Is Nothing Then
                m_sbReceivedData.Append(sData)
                Dim s As String = m_sbReceivedData.ToString()
                ' CheckDestination always reads the first line of the whole buffer. CheckAlive can
                ' only shorten s, so a length change means probe lines were removed and the
                ' stripped text is written back.
                CheckDestination(s)
                CheckAlive(s)
                If s.Length <> m_sbReceivedData.Length Then
                    m_sbReceivedData.Clear()
                    m_sbReceivedData.Append(s)
                End If
            End If
            RaiseEvent evTcpReceiveString(Me, sData, oRcp)
            ' Registers whatever module the events nominated. When oRcp is Nothing or no
            ' dispatcher exists, this does nothing or only logs.
            RegisterRcpForThisSocket(oRcp, False)
        End If
    End Sub
    Const tokenConnect As String = "connect"
    Const tokenTo As String = "to"
    ''' <summary>
    ''' Runs on every chunk while no module is attached, and always looks at the buffer's first
    ''' line; before the first CR or LF arrives nothing happens. Example: "connect clientA to
    ''' serverB" followed by CRLF stores clientA and serverB.
    ''' </summary>
    Private Sub CheckDestination(sData As String)
        Dim iPosCR As Integer = AccVbLib.AccVb_InstrMultiple(1, sData, {vbCr, vbLf})
        If iPosCR > 0 Then
            ' Text before the first CR or LF.
            Dim sLine As String = AccVb_Substring(sData, 0, iPosCR - 1)
            Dim lst As New List(Of String)
            Dim arr As String() = Split(sLine, " ")
            For Each s As String In arr
                ' Empty pieces from repeated spaces are dropped, so "connect  a   to b" still
                ' yields four tokens.
                If Len(s) Then lst.Add(s)
            Next
            ' Requires exactly four tokens, with "connect" and "to" matched case-sensitively; any
            ' other first line leaves the names unchanged.
            If lst.Count = 4 AndAlso lst(0) = tokenConnect AndAlso lst(2) = tokenTo Then
                m_sRcpFrom = lst(1)
                m_sRcpTo = lst(3)
            End If
        End If
    End Sub
    Const tokenAlive As String = "alive"
    ''' <summary>
    ''' Checks every "alive" in the text. A probe counts only when its line, up to the end of the
    ''' token, is exactly "alive", "cmd=alive" or "cmd=test alive", followed by CR and/or LF,
    ''' optionally after a tab and more text. Each accepted probe is answered, extends the alive
    ''' deadline and is removed from sData, which is ByRef.
    ''' </summary>
    Private Sub CheckAlive(ByRef sData As String)
        Dim iPos As Integer = InStr(1, sData, tokenAlive)
        While iPos > 0
            Dim bOk As Boolean = False
            Dim iPosAfter As Integer = iPos + tokenAlive.Length
            ' After a tab, the search jumps to the line terminator, so whatever follows the tab is
            ' ignored and removed with the line.
            If AccVb_Substring(sData, iPosAfter - 1, 1) = vbTab Then iPosAfter = AccVb_InstrMultiple(iPosAfter, sData, {vbCr, vbLf})
            ' Accepts CR, LF or CRLF, leaving iPosAfter just past the terminator. A probe whose
            ' terminator has not arrived yet stays in the buffer for a later chunk.
            If AccVb_Substring(sData, iPosAfter - 1, 1) = vbCr Then bOk = True : iPosAfter += 1
            If AccVb_Substring(sData, iPosAfter - 1, 1) = vbLf Then bOk = True : iPosAfter += 1
            If bOk Then
                Dim iKey As Integer = iPos
                ' Walks back to the line start, that is just after the previous CR or LF, or to
                ' the start of the text.
                While iKey > 0
                    If AccVb_Substring(sData, iKey - 1, 1) = vbCr OrElse AccVb_Substring(sData, iKey - 1, 1) = vbLf Then Exit While
                    iKey -= 1
                End While
                iKey += 1
                Dim sSubStr As String = AccVb_Substring(sData, iKey - 1, iPos + tokenAlive.Length - iKey)
                ' Trace for "cmd=alive" + CRLF + "HELLO": iPos is 5, iPosAfter becomes 12, iKey 1
                ' and sSubStr "cmd=alive". The reply is "rsp=alive OK" + CRLF and sData becomes
                ' "HELLO".
                If sSubStr = tokenAlive OrElse
                   sSubStr = "cmd=alive" OrElse
                   sSubStr = "cmd=test alive" Then
                    m_bAliveCheck = True
                    m_i64AliveTimeout = DateAndTimeLib.DAT_GetCurrentSecond() + cnstAliveTimeoutSec
                    ' A plain "alive" contains no "cmd=", so its reply is "alive OK".
                    sSubStr = Replace(sSubStr, "cmd=", "rsp=")
                    Send(sSubStr & " OK" & vbCrLf)
                    ' Removes the line from its first character through its terminator, so
                    ' protocol detection never sees the probe; the search goes on where it began.
                    sData = AccVb_Substring(sData, 0, iKey - 1) & AccVb_Substring(sData, iPosAfter - 1, -1)
                    iPos = iKey - 1
                End If
            End If
            ' Occurrences that do not match, such as "alive" in mid-line, stay in the text, and
            ' the search continues after them.
            iPos = InStr(iPos + 1, sData, tokenAlive)
        End While
    End Sub

    ''' <summary>
    ''' Close info is stored and subscribers are told before the reset, so the module, dispatcher
    ''' and buffer are still intact during evTcpClosed. Passing False lets a server-side module be
    ''' disposed.
    ''' </summary>
    Private Sub ClosedHandler(ByVal sender As Object, ByRef sCloseInfo As String)
        m_sCloseInfo = sCloseInfo
        LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "] was closed " & sCloseInfo & TimerMgr.CheckTimerStatus(100), 13)
        RaiseEvent evTcpClosed(Me)
        ResetConnectionParams(False)
    End Sub

    Private Sub WarningHandler(ByVal sender As Object, ByVal sMsg As String)
        LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Warning " & sMsg & TimerMgr.CheckTimerStatus(100), 2)
    End Sub

    Private Sub ErrorHandler(ByVal sender As Object, ByVal oNetworkError As cNetworkError)
        ' The message is built before Caller is prefixed; subscribers then see the prefixed Caller
        ' that names this entity.
        Dim sMsg As String = oNetworkError.ErrorCode.ToString & " from " & oNetworkError.Caller & ": " & oNetworkError.ErrorDescription
        LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "]." & sMsg, 2)
        oNetworkError.Caller = "TCP[" & m_lIdx & "]." & oNetworkError.Caller
        RaiseEvent evNetworkError(Me, oNetworkError)
        ' If HandledBy is still empty after the event, a generic error message is shown.
        If oNetworkError.HandledBy.Count = 0 Then
            ' Wenn kein Handler, zumindest allgemeine GUI-Darstellung
            AccVb_Msg(Me, AccVbLib.AccVbLib.MSGLEVEL_Error, "TCP[" & m_lIdx & "]", sMsg, "?", Nothing, "", "TcpErrHandler", AccVbLib.AccVbLib.MSG_ACCEPTSTAT_Ok, True, True)
        End If
    End Sub
    'Ergebnis der Namensauflösung weiterleiten
    Private Sub ctlTcpSock1_evDnsResultLocal(ByVal sender As ctlDnsHostName, ByVal hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String) Handles ctlTcpSock1.evDnsResultLocal
        ' Only valid names are logged, but every result is forwarded with the original sender. The
        ' ByRef strings carry subscriber changes back to the socket control.
        If hostnamestatus = ctlDnsHostName.GETHOSTNAMESTAT.HNS_HostNameValid Then
            LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].LocalHostName(" & sIpa & ") = '" & sDnsName & "'", 13)
        End If
        RaiseEvent evDnsResultLocal(sender, hostnamestatus, sIpa, sDnsName)
    End Sub

    Private Sub ctlTcpSock1_evDnsResultRemote(ByVal sender As ctlDnsHostName, ByVal hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String) Handles ctlTcpSock1.evDnsResultRemote
        If hostnamestatus = ctlDnsHostName.GETHOSTNAMESTAT.HNS_HostNameValid Then
            LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].RemoteHostName(" & sIpa & ") = '" & sDnsName & "'", 13)
        End If
        RaiseEvent evDnsResultRemote(sender, hostnamestatus, sIpa, sDnsName)
    End Sub

    Private Sub labStatus_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles labStatus.MouseClick
        ' Left click shows the details directly; right click rebuilds the popup menu, disposing
        ' the previous one.
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                DisplayStatusInfo()
            Case Windows.Forms.MouseButtons.Right
                cObjectMgr.DisposeObj(m_oPopupMenu)
                m_oPopupMenu = New frmPopupMenu("")
                m_oPopupMenu.Clear()
                ' The order of AddItem sets the indexes 0, 1 and 2 handled in
                ' m_oPopupMenu_evSelected.
                m_oPopupMenu.AddItem("Detaillierte Verbindungsdaten anzeigen", &HFF00)
                ' Reads "deaktivieren" while logging is on and "aktivieren" while it is off.
                m_oPopupMenu.AddItem("Logbuch " & If(m_bLogging, "de", "") & "aktivieren", &HFFFF)
                m_oPopupMenu.AddItem("Verbindung manuell trennen", &HFF)
                AccVb_Display(m_oPopupMenu, True, -30, -40, False)
        End Select
    End Sub
    Private Sub m_oPopupMenu_evSelected(eventSender As Object, iItemNr As Integer) Handles m_oPopupMenu.evSelected
        LogMgr.LogMsg(Me, "User has selected menu entry '" & AccVb_Substring(m_oPopupMenu.ItemText(iItemNr), 1, -1) & "' for TCP[" & m_lIdx & "]", 6)
        Select Case iItemNr
            Case 0 'detaillierte Verbindungsdaten anzeigen
                DisplayStatusInfo()
            Case 1 'Logbuch (de)aktivieren
                m_bLogging = Not m_bLogging
            Case 2 ' Verbindung trennen
                CloseReason = "user via popup menu in TCP manager"
                ' CloseReason is set first, so Disconnect's log and CloseInfo name the user as the
                ' cause.
                Disconnect(False)
        End Select
    End Sub
    Private Sub DisplayStatusInfo()
        ' Measured from connection start to now, even after the connection has ended.
        Dim tmGap As TimeSpan = Now() - ctlTcpSock1.ConnectionStartTime
        Dim sAliveCheck As String = ""
        Dim sWaitingConTxt As String = ""
        Dim sClosedTxt As String = ""
        sAliveCheck = vbCrLf & "Alive check:   " & m_bAliveCheck
        ' Len is used as a Boolean: both names must be non-empty.
        If Len(m_sRcpFrom) AndAlso Len(m_sRcpTo) Then
            sWaitingConTxt = vbCrLf & "TCP client '" & m_sRcpFrom & "' is waiting for connection to server protocol '" & m_sRcpTo & "'"
        End If
        If m_sCloseReason IsNot Nothing Then
            sClosedTxt = vbCrLf & "Closed by " & m_sCloseReason
        End If
        ' A ConnectionEndTime equal to the default Date means no end is shown. "accepted" or
        ' "established" follows TcpAccepted.
        With AccVb_TextDisplay(labStatus.Text & vbCrLf &
                               "Connection " & If(ctlTcpSock1.TcpAccepted, "accepted", "established") & ": " & ctlTcpSock1.ConnectionStartTime.ToString() & If(ctlTcpSock1.ConnectionEndTime = Nothing, "", " - " & ctlTcpSock1.ConnectionEndTime.ToString()) & " (" & tmGap.ToString() & ")" & vbCrLf &
                               m_i64BytesSent & " bytes sent, " & m_i64BytesReceived & " bytes received" & vbCrLf &
                               "Text encoding: " & m_enc.CodePage & " - " & m_enc.EncodingName & vbCrLf &
                               "Logging:       " & m_bLogging & vbCrLf &
                               "Encryption:    " & ctlTcpSock1.IsEncrypted & sAliveCheck & sWaitingConTxt & sClosedTxt, "RCP status for TCP[" & m_lIdx & "]", 10, -36, 1024, 220, True, 0D)
            .rtb.Font = New System.Drawing.Font(FontFamily.GenericMonospace, 10)
        End With
    End Sub
    Private Sub Me_evTimer(eTimerType As AccVbLib.frmTimerMgr.TIMER_TYPE, dblTimerValue As Double) Handles Me.evTimer
        ' Only the socket is disconnected here; CloseReason is set first so the status and log
        ' show the error text.
        If ctlTcpSock1.Status = ctlTcpSock.TCP_SOCKET_STATUS.TSS_ERROR Then
            CloseReason = ("Error " & ctlTcpSock1.labStatus.Text)
            LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "]: Disconnect cause socket is in error status '" & ctlTcpSock1.labStatus.Text & "'", 2)
            ctlTcpSock1.Disconnect()
        End If
        DisplayConStatus()
        ' Both timeouts apply only while no module is attached; after a reset, both deadlines are
        ' 0.
        If m_oRcp Is Nothing AndAlso Not m_i64ListenTimeout = 0 Then
            If DateAndTimeLib.DAT_GetCurrentSecond() > m_i64ListenTimeout Then
                CloseReason = "ListenTimeout"
                LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "]: Disconnect cause ListenTimeout", 2)
                Disconnect(False)
            End If
        End If
        If m_oRcp Is Nothing AndAlso Not m_i64AliveTimeout = 0 Then
            If DateAndTimeLib.DAT_GetCurrentSecond() > m_i64AliveTimeout Then
                CloseReason = "AliveTimeout"
                LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "]: Disconnect cause AliveTimeout", 2)
                Disconnect(False)
            End If
        End If
        ' Unsubscribing ends the ticks until the next Connect, Listen or Accept subscribes again.
        If ctlTcpSock1.IsBusy = False Then
            TimerMgr.Unsubscribe(Me, AccVbLib.frmTimerMgr.TIMER_TYPE.WaitingForProtocolVar)
        End If
    End Sub
    Private Sub DisplayConStatus()
        ' Per-instance statics remember the last non-empty protocol names and arrow. A tick whose
        ' events return empty keeps the previous label, and the values carry over into later
        ' connections.
        Static s_sLocalProt As String = ""
        Static s_sRemoteProt As String = ""
        Static s_sDirection As String = ""
        Dim sStat As String = ""
        Dim sRcpStatus As String = ""
        Dim sRemoteProt As String = ""
        Dim sDirection As String
        RaiseEvent evGetRcpStatus(Me, sRcpStatus)
        RaiseEvent evGetRcpLocalProtocol(Me, sStat)
        RaiseEvent evGetRcpRemoteProtocol(Me, sRemoteProt)
        ' While the dispatcher is active, the local name becomes "Dispatcher" and the status shows
        ' the escaped buffer, truncated to 100 characters after escaping.
        If m_oRcpDispatcher IsNot Nothing Then
            sStat = "Dispatcher"
            sRcpStatus = AccVb_Escaping(m_sbReceivedData.ToString)
            If sRcpStatus.Length > cnstMaxLenReceivedDataInStatus Then
                sRcpStatus = sRcpStatus.Substring(0, cnstMaxLenReceivedDataInStatus)
            End If
            sRcpStatus = "Unknown data received: " & sRcpStatus
        End If
        'Timeouts ergänzen
        If m_oRcp Is Nothing AndAlso Not m_i64ListenTimeout = 0 Then
            ' Example: deadline 5030 at second 5010 gives "ListenTimeout in 20 s"; from 5030 on it
            ' shows just "ListenTimeout".
            Dim i64Distance As Long = m_i64ListenTimeout - DateAndTimeLib.DAT_GetCurrentSecond()
            If i64Distance > 0 Then
                If Len(sRcpStatus) Then sRcpStatus &= " "
                sRcpStatus &= "ListenTimeout in " & i64Distance & " s"
            ElseIf i64Distance <= 0 Then
                If Len(sRcpStatus) Then sRcpStatus &= " "
                sRcpStatus &= "ListenTimeout"
            End If
        End If
        If m_oRcp Is Nothing AndAlso Not m_i64AliveTimeout = 0 Then
            ' Same scheme as the listen deadline, counted from the last answered probe.
            Dim i64Distance As Long = m_i64AliveTimeout - DateAndTimeLib.DAT_GetCurrentSecond()
            If i64Distance > 0 Then
                If Len(sRcpStatus) Then sRcpStatus &= " "
                sRcpStatus &= "AliveTimeout in " & i64Distance & " s"
            ElseIf i64Distance <= 0 Then
                If Len(sRcpStatus) Then sRcpStatus &= " "
                sRcpStatus &= "AliveTimeout"
            End If
        End If
        'Status an echten oder hypothetischen Close anführen
        If m_sCloseReason IsNot Nothing Then
            If Len(sRcpStatus) Then sRcpStatus &= " "
            sRcpStatus &= "Closed by " & m_sCloseReason
        End If
        'Connection etc.
        sDirection = ""
        With ctlTcpSock1
            ' The arrow is set only while the socket is busy: " <-- " for accepted and " --> " for
            ' outgoing connections, with § inside when encrypted, such as " <-§- ".
            If .IsBusy Then
                Dim sEnc As String = If(IsEncrypted, "§", "")
                If .TcpAccepted Then
                    sDirection = " <-" & sEnc & "- "
                Else
                    sDirection = " -" & sEnc & "-> "
                End If
            End If
        End With
        If Len(sRcpStatus) Then m_sStatus = sRcpStatus
        If Len(sStat) Then s_sLocalProt = sStat
        If Len(sRemoteProt) Then s_sRemoteProt = sRemoteProt
        If Len(sDirection) Then s_sDirection = sDirection
        sStat = ""
        ' The protocol prefix is shown only once a local name is known. Example: local "A", no
        ' remote name, outgoing and unencrypted gives "A --> ?:    Connecting...".
        If Len(s_sLocalProt) Then
            If Len(s_sRemoteProt) = 0 Then s_sRemoteProt = "?"
            sStat = s_sLocalProt & s_sDirection & s_sRemoteProt & ":    "
        End If
        labStatus.Text = sStat & m_sStatus
    End Sub
    ''' <summary>
    ''' Leaves the alive flag, the destination names and CloseReason untouched, so DisplayStatusInfo
    ''' can still show them after a close.
    ''' </summary>
    Private Sub ResetConnectionParams(bDontDisposeRcp As Boolean)
        If m_oRcpDispatcher IsNot Nothing Then
            m_oRcpDispatcher.Dispose(Nothing)
            m_oRcpDispatcher = Nothing
        End If
        m_bAccepting = False
        ' The module is disposed only for a server-side socket, and only when bDontDisposeRcp is
        ' False; otherwise it is just dropped below.
        If ctlTcpSock1.IsTcpSvr AndAlso m_oRcp IsNot Nothing AndAlso Not bDontDisposeRcp Then  'Wird der Rcp evtl. ausser bei TCP-client zerstört auch bei Server(restart listen)?
            m_oRcp.Dispose()
        End If
        ctlTcpSock1.ActivateAes(Nothing)
        m_sbReceivedData.Clear()
        ' Cleared after the possible dispose, so the next data for this entity is buffered and
        ' checked for probes again.
        m_oRcp = Nothing
        m_i64ListenTimeout = 0
        m_i64AliveTimeout = 0
    End Sub
    ''' <summary>
    ''' Called at the start of Connect, Listen and Accept. Echo and Logging are reset here, so set
    ''' them after those calls; the encoding is kept.
    ''' </summary>
    Private Sub InitConnectionParams()
        m_i64BytesSent = 0
        m_i64BytesReceived = 0
        m_bEcho = False
        m_bLogging = True
        m_bAliveCheck = False
        m_sRcpFrom = ""
        m_sRcpTo = ""
        m_sCloseReason = Nothing
        m_sCloseInfo = Nothing
    End Sub
End Class
