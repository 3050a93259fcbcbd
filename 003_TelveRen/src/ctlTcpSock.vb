Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports AccVbLib

''' <summary>
''' A user control around one TCP socket that either listens, adopts an accepted connection, or
''' connects out. Socket callbacks run on pool threads and only queue work onto the control's thread
''' with BeginInvoke. There StatusHandler records the state, paints the labels and raises the public
''' events. When an AES key is active, every send and receive is wrapped in a 4-byte length-prefixed
''' frame.
''' </summary>
Public Class ctlTcpSock


#Region "private stuff"

    ''' <summary>
    ''' While this is not Nothing, IsBusy reports the control as busy. ResetSocket disposes it.
    ''' Callbacks compare its Socket with the one in their async state, so completions from an older
    ''' socket are dropped.
    ''' </summary>
    Private m_sbc As cSockBufCep                                                            ' Socket, buffer  and CEP of TCP connection
    ''' <summary>
    ''' Each Send overwrites this. Disconnect therefore waits only for the most recent BeginSend,
    ''' never for the ones queued before it.
    ''' </summary>
    Private m_arLastSend As IAsyncResult = Nothing                                          ' the last send, which a disconnect waits for
    Private m_eStatus As TCP_SOCKET_STATUS = TCP_SOCKET_STATUS.TSS_IDLE                     ' current socket status
    Private m_bTcpAccepted As Boolean = False                                               ' True if created with Accept method  (for analysis only)
    ''' <summary>
    ''' InitConnection resets these counters, but Listen does not call it. SentHandler and
    ''' ReceiveHandler update them on the control's thread. The counts are per completed callback:
    ''' ReceiveHandler counts the raw received bytes before AES decoding, and SentHandler counts the
    ''' bytes reported by EndSend, which include the 4-byte frame prefix.
    ''' </summary>
    Private m_i64SndBytes As Long = 0, m_i64RcvBytes As Long = 0                            ' number of bytes sent and received
    Private m_i64SndPackets As Long = 0, m_i64RcvPackets As Long = 0                        '               packets
    ''' <summary>
    ''' These are DateTime tick values taken from Now.Ticks, and zero means nothing has happened
    ''' yet. The status window prints only the non-zero ones. "Last byte sent" is stamped when
    ''' BeginSend is issued, not when the send completes.
    ''' </summary>
    Private m_i64FirstByteSent As Long = 0, m_i64LastByteSent As Long = 0                   ' timestamps of first and last byte sent
    Private m_i64FirstByteReceived As Long = 0, m_i64LastByteReceived As Long = 0           '      of byte sent and received
    ''' <summary>
    ''' These stay at the Date default until StatusHandler sets them. The start time is set only
    ''' once the first BeginReceive succeeds after an accept or connect. The end time is set on
    ''' either kind of disconnect.
    ''' </summary>
    Private m_dtConnectionStart As Date = Nothing                                           ' timestamp of state, when connection (and/or AES) was established
    Private m_dtLastActivity As Date = Nothing                                              ' last activity of this tcp socket
    Private m_dtConnectionEnd As Date = Nothing                                             ' timestamp of state, when connection terminated
    ''' <summary>
    ''' LocalCep and RemoteCep overwrite these on every read. Read the matching error property right
    ''' after the endpoint property, or the text may belong to a different read.
    ''' </summary>
    Private m_sLocalCepError As String = Nothing                                            ' null or non-null error description on local cep
    Private m_sRemoteCepError As String = Nothing                                           ' null or non-null error description on remote cep
    Private m_eDisconnectReason As TCP_DISCONNECT_DETECTION = TCP_DISCONNECT_DETECTION.TDD_nothing                  ' how was the disconnect detected?
    Private m_bNoDelay As Boolean = True                                                    ' true if system shall not delay sent packets
    ''' <summary>
    ''' StartBlockingTime sets this after a disconnect, and the timBlockingTime tick clears it.
    ''' While it is set, IsBusy is true, so Listen and Connect refuse to start.
    ''' </summary>
    Private m_bBlockingTime As Boolean = False                                              ' true if window is blocked after tcp connection terminated

    Private m_aes As cAesManager = Nothing                                                  ' if <>nothing then this element is encrypted and the class is used as decrypter
    ''' <summary>
    ''' Zero means the next 4 bytes in m_abyAesBuf are a length header still to be read. A positive
    ''' value means the header has already been consumed and this many ciphertext bytes are awaited
    ''' at the start of the buffer.
    ''' </summary>
    Private m_iAesBytesToRead As Int32 = 0                                                  ' if >0 then x bytes length of encrypted data is expected to be read
    ''' <summary>
    ''' Holds received bytes that do not yet form a complete frame, so a frame split across several
    ''' TCP segments is put back together here. ResetSocket empties it.
    ''' </summary>
    Private m_abyAesBuf As Byte() = {}                                                      ' the not yet decrypted buffer for reading if the aes encrypter is initiated

    ''' <summary>
    ''' 2 ^ 16 is computed as a Double and converted to the Int32 constant 65536. The same value
    ''' sizes the socket buffers and, plus one element, the receive array in cSockBufCep.
    ''' </summary>
    Private Const RECEIVE_BUFSIZE As Int32 = (2 ^ 16) ' >1409                            ' max receive buf size on TCP/IP - socket (should be higher than 1408 because SMB packets <= 1408 bytes exist)  
    Private Const SEND_BUFSIZE As Int32 = (2 ^ 16) ' >1460                               ' max send buf size on TCP/IP - socket (should be higher than 1460 bytes because engine uses fixed length packets of this size)
    ''' <summary>
    ''' The backlog passed to Socket.Listen: pending connection attempts the system queues while no
    ''' BeginAccept is outstanding.
    ''' </summary>
    Private Const LISTEN_BACKLOG As Int32 = 10                                              ' maximum size of listen queue

#Region "delegates"

    Private Delegate Sub delegateAccept(ByVal sbc As cSockBufCep)

    Private Delegate Sub delegateBeginReceive(ByVal e As eBeginReceiveCaller)

    ''' <summary>
    ''' Only tells BeginReceiveHandler who called it, so its error text can name the origin. It does
    ''' not change behaviour.
    ''' </summary>
    Private Enum eBeginReceiveCaller As Integer
        BRC_ReceiveCallback
        BRC_StatusHandler_ACCEPTED
        BRC_StatusHandler_CONNECTED

    End Enum

    Private Delegate Sub delegateError _
            (ByVal iErrorCode As cNetworkError.eNetworkError, ByVal sCaller As String, ByVal sDescription As String, ByVal ex As Exception)

    Private Delegate Sub delegateNewStatus(ByVal eStatus As TCP_SOCKET_STATUS)

    Private Delegate Sub delegateReceiveData(ByVal bytes As Byte())

    Private Delegate Sub delegateSent(ByVal lCnt As Integer)

#End Region ' delegates

#End Region ' private stuff

#Region "event interface"

    Public Event evDnsResultLocal(ByVal sender As ctlDnsHostName, ByVal hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String)

    Public Event evDnsResultRemote(ByVal sender As ctlDnsHostName, ByVal hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String)

    Public Event evTcpRequest(ByVal sender As ctlTcpSock, ByVal sbc As cSockBufCep)

    Public Event evTcpConnected(ByVal sender As ctlTcpSock)

    Public Event evTcpClosed(ByVal sender As ctlTcpSock, ByRef sCloseInfo As String)

    Public Event evTcpSendComplete(ByVal sender As ctlTcpSock, ByVal lCnt As Integer)

    Public Event evAesDecoderStatus(ByVal sender As ctlTcpSock, _
                ByVal iAesPacketsDecoded As Integer, ByVal iAesBytesDecoded As Integer, ByVal iAesBytesWaiting As Integer, ByVal iAesNextPacketLength As Integer)
    Public Event evTcpDataArrival(ByVal sender As ctlTcpSock, ByVal bytes As Byte())

    Public Event evNetworkError(sender As Object, ByVal oNetworkError As cNetworkError)

    Public Event evTcpWarning(ByVal sender As ctlTcpSock, ByVal sMsg As String)

    Public Event evDnsHostNameResult(ByVal sender As ctlDnsHostName, ByVal hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sHostName As String)

#End Region ' event interface

#Region "public entries"

    ''' <summary>
    ''' OnLoad raises the Load event, which ctlTcp_Load turns into TSS_IDLE. CreateHandle gives the
    ''' control a window handle, without which every BeginInvoke from the callbacks is skipped and
    ''' Listen, Accept and Connect refuse to run. Call this before any of them when the control is
    ''' never shown on a form.
    ''' </summary>
    Friend Sub Init()
        Me.OnLoad(EventArgs.Empty)
        Me.CreateHandle()
    End Sub

    ''' <summary>
    ''' Returns True once the socket is bound, listening and has one BeginAccept outstanding. Every
    ''' failure raises evNetworkError and returns False. A bind failure also goes through
    ''' ErrorHandler, which moves the status to TSS_ERROR.
    ''' </summary>
    Public Function Listen _
            (ByVal sTcpPort As String, Optional ByVal sHostNameOrAddress As String = "", Optional ByVal bNoDelay As Boolean = True _
            ) As Boolean
        If Me.IsHandleCreated = False Then
            RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.ListenFailed_SocketNotCreated, 0, "", _
                                                "TcpSocket.Listen", "Cannot listen while handle for usercontrol 'TcpSocket' isn't created"))
            Return (False)
        End If

        Dim cep As IPEndPoint = GetCEP(If(Len(sHostNameOrAddress) = 0, IPAddress.Any.ToString, sHostNameOrAddress), sTcpPort, "Listen") ' no address: all interfaces
        If cep Is Nothing Then
            ' GetCEP() on failure has already raised the evNetworkError event
            Return (False)
        End If
        ' The endpoint is validated before the busy check, so bad port or host input is reported
        ' even while a connection is active.
        If IsBusy Then
            RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.ListenFailed_SocketIsBusy, 0, "", "TcpSocket.Listen", _
                                                            "Cannot listen while socket is busy"))
            Return (False)
        End If

        m_bNoDelay = bNoDelay
        ' The previous socket and any half-read AES frame are discarded here. The byte counters
        ' and timestamps are not reset, because InitConnection is not called for a listener.
        ResetSocket()
        m_sbc = New cSockBufCep
        m_sbc.Socket = New Socket(cep.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
        m_sbc.Socket.NoDelay = m_bNoDelay
        m_sbc.Socket.ReceiveBufferSize = RECEIVE_BUFSIZE
        m_sbc.Socket.SendBufferSize = SEND_BUFSIZE

        Try
            ' The endpoint is handed to ErrorHandler so that an AddressAlreadyInUse failure can
            ' start the lookup of the processes holding the port.
            m_sbc.Socket.Bind(cep)
        Catch ex As Exception
            ErrorHandler(cNetworkError.eNetworkError.ListenFailed_BindFailed, "TcpSock.Listen", "Bind failed on " & cep.ToString, ex, cep)
            Return (False)
        End Try

        m_sbc.Socket.Listen(LISTEN_BACKLOG)

        m_sbc.bTcpSvr = True
        m_sbc.Cep = cep
        ctlDnsRemote.SetIpAddress(RemoteCep.Address)
        ctlDnsLocal.SetIpAddress(LocalCep.Address)
        ctlDnsRemote.Visible = False
        ctlDnsLocal.Visible = True

        ' TSS_LISTENING is shown only after the first BeginAccept is armed. If arming fails,
        ' ErrorHandler has already switched to TSS_ERROR and disposed the socket just bound.
        If PrepareForNextConnectionRequest() Then
            StatusHandler(TCP_SOCKET_STATUS.TSS_LISTENING)
            Return (True)
        Else
            Return (False)
        End If
    End Function

    ''' <summary>
    ''' Adopts a connected cSockBufCep, such as the one evTcpRequest delivers, and takes ownership
    ''' of it. Without a handle the object is disposed at once. From then on this control owns the
    ''' socket and disposes it on disconnect, error or dispose.
    ''' </summary>
    Public Function Accept(ByVal sbc As cSockBufCep) As Boolean

        ' initial checks
        If Me.IsHandleCreated = False Then
            cObjectMgr.DisposeObj(sbc)
            RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.AcceptFailed_SocketNotCreated, 0, "", "TcpSocket.Accept", _
                                                            "Cannot accept while handle for usercontrol 'TcpSocket' isn't created"))
            Return (False)
        End If

        If sbc Is Nothing Then
            RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.AcceptFailed_SocketIsNothing, 0, "", "TcpSocket.Accept", _
                                                "Cannot accept because assigned socket is nothing"))
            Return (False)
        End If

        If sbc.Cep Is Nothing Then
            RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.AcceptFailed_SocketHasNoCEP, 0, "", "TcpSocket.Accept", _
                                                "Cannot accept because assigned socket has no cep"))
            Return (False)
        End If

        ' do accept
        ResetSocket()
        InitConnection()
        m_bTcpAccepted = True
        m_sbc = sbc
        ' TSS_ACCEPTED arms the first BeginReceive, so m_sbc has to be assigned before this call.
        ' If arming fails, the status ends as TSS_ERROR, yet the method still returns True.
        StatusHandler(TCP_SOCKET_STATUS.TSS_ACCEPTED)
        ctlDnsRemote.SetIpAddress(RemoteCep.Address)
        ctlDnsLocal.SetIpAddress(LocalCep.Address)
        ctlDnsRemote.Visible = True
        ctlDnsLocal.Visible = False
        Return (True)
    End Function

    ''' <summary>
    ''' Arms exactly one BeginAccept. AcceptCallback hands the new connection out but does not
    ''' re-arm, so the owner calls this again after each evTcpRequest to accept further clients.
    ''' </summary>
    Public Function PrepareForNextConnectionRequest() As Boolean
        ' this is for listen and - after an accept - for listen again...

        If m_sbc Is Nothing OrElse m_sbc.Socket Is Nothing Then
            Dim ex As New Exception("Socket is nothing in status " & m_eStatus.ToString)
            ErrorHandler(cNetworkError.eNetworkError.PrepareForNextConnectionRequest_SocketIsNothing, "TcpSock.PrepareForNextConnectionRequest.CheckSocket", "", ex)
            Return (False)
        End If

        Try
            ' Begin an asynchronous operation to accept an attempt
            m_sbc.Socket.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), m_sbc)
        Catch ex As Exception
            ErrorHandler(cNetworkError.eNetworkError.BeginAcceptFailed, "TcpSock.PrepareForNextConnectionRequest.BeginAccept", "BeginAccept failed", ex)
            Return (False)
        End Try

        ' function end with success
        Return (True)
    End Function

    ''' <summary>
    ''' Starts an asynchronous connect and returns True once it is under way. Success arrives later
    ''' through ConnectCallback and TSS_CONNECTED, and failure through ErrorHandler and TSS_ERROR.
    ''' Unlike Listen, an empty host is rejected by GetCEP, and the caller then gets two
    ''' evNetworkError events: GetCEP's own and ConnectFailed_CannotCreateCEP.
    ''' </summary>
    Public Function Connect(ByVal sHostNameOrAddress As String, ByVal sTcpPort As String, Optional ByVal bNoDelay As Boolean = True) As Boolean
        If Me.IsHandleCreated = False Then
            RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.ConnectFailed_SocketNotCreated, 0, "", _
                                                            "TcpSocket.Connect", "Cannot connect while handle for usercontrol 'TcpSocket' isn't created"))
            Return (False)
        End If

        Dim cep As IPEndPoint = GetCEP(sHostNameOrAddress, sTcpPort, "Connect")
        If cep Is Nothing Then
            RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.ConnectFailed_CannotCreateCEP, 0, _
                                                            sHostNameOrAddress & ":" & sTcpPort, "TcpSocket.Connect", _
                                                            "Cannot create CEP from parameters " & sHostNameOrAddress & ":" & sTcpPort))
            Return (False)
        End If
        If IsBusy Then
            RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.ConnectFailed_SocketIsBusy, 0, "", "TcpSocket.Connect", _
                                                            "Cannot connect while socket is busy"))
            Return (False)
        End If

        ' new connection request
        InitConnection()
        m_bNoDelay = bNoDelay
        ResetSocket()
        m_sbc = New cSockBufCep
        m_sbc.Socket = New Socket(cep.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
        m_sbc.Socket.NoDelay = m_bNoDelay
        m_sbc.Socket.ReceiveBufferSize = RECEIVE_BUFSIZE
        m_sbc.Socket.SendBufferSize = SEND_BUFSIZE
        m_sbc.Cep = cep

        ' Connect to remote endpoint
        Try
            m_sbc.Socket.BeginConnect(cep, AddressOf ConnectCallback, m_sbc)
        Catch ex As Exception
            ErrorHandler(cNetworkError.eNetworkError.BeginConnectFailed, "TcpSock.Connect", "BeginConnect failed", ex)
            Return (False)
        End Try

        ' ConnectCallback reports TSS_CONNECTED with BeginInvoke. When Connect runs on the
        ' control's thread, TSS_CONNECTING is therefore always set first, even if the connect
        ' completes immediately.
        StatusHandler(TCP_SOCKET_STATUS.TSS_CONNECTING)
        ctlDnsRemote.SetIpAddress(cep.Address)
        ctlDnsLocal.SetIpAddress(LocalCep.Address)
        ctlDnsRemote.Visible = True
        ctlDnsLocal.Visible = False
        Return (True)
    End Function

    ''' <summary>
    ''' Queues the bytes with one BeginSend and returns True once queued. Completion is reported
    ''' later through evTcpSendComplete. With AES active the caller's array is not sent. Example: if
    ''' Encrypt returns 32 bytes, a 36-byte array goes out, holding the Int32 value 32 in
    ''' BitConverter's byte order followed by the 32 ciphertext bytes.
    ''' </summary>
    Public Function Send(ByVal aby As Byte()) As Boolean
        If aby.Length = 0 Then
            RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.SendFailed_NoBytesToSend, 0, "", _
                                                "TcpSocket.Send", "No bytes to send"))
            Return (False)
        End If

        If m_sbc Is Nothing Then
            RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.SendFailed_SocketIsNothing, 0, "", _
                                                "TcpSocket.Send", "Socket is nothing"))
            Return (False)
        End If

        If m_sbc.Socket.Connected = False Then
            RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.SendFailed_SocketIsNotConnected, 0, "", _
                                    "TcpSocket.Send", "Socket is not connected"))
            Return (False)
        End If

        ' if aes then encrypt and pad encrypted bytes with 4 bytes (int32-value of encrypted byte length)
        If m_aes IsNot Nothing Then
            Dim abyEnc As Byte() = m_aes.Encrypt(aby)
            If abyEnc IsNot Nothing AndAlso abyEnc.Length > 0 Then
                Dim iBytesEnc As Int32 = abyEnc.Length
                ' ReDim replaces the local parameter variable only, so the caller's plaintext
                ' array is left unchanged.
                ReDim aby(0 To 4 + iBytesEnc - 1)
                BitConverter.GetBytes(iBytesEnc).CopyTo(aby, 0)
                abyEnc.CopyTo(aby, 4)
            Else
                RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.SendFailed_AESencryptFailed, 0, _
                    m_aes.LastError, "TcpSocket.Send", "AES Encrypt failed: " & m_aes.LastError))
                Return (False)
            End If
        End If


        Try
            ' Begin sending the data to the remote device.
            If m_i64FirstByteSent = 0 Then
                m_i64FirstByteSent = Now.Ticks
            End If
            m_i64LastByteSent = Now.Ticks
            ' The async result is kept so Disconnect can wait for this send. Completion goes to
            ' SendCallback with m_sbc as state.
            m_arLastSend = m_sbc.Socket.BeginSend(aby, 0, aby.Length, SocketFlags.None, AddressOf SendCallback, m_sbc)
        Catch ex As Exception
            ErrorHandler(cNetworkError.eNetworkError.BeginSendFailed, "TcpSock.Send", "BeginSend failed", ex)
            Return (False)
        End Try

        Return (True)
    End Function

    ''' <summary>
    ''' Returns True only when BeginDisconnect was started. The final TSS_DISCONNECTED_* status then
    ''' comes from DisconnectCallback or from the 0-byte receive. A Static local lives once per
    ''' instance, so the flag blocks re-entry from event handlers raised by StatusHandler during
    ''' this call.
    ''' </summary>
    Public Function Disconnect() As Boolean
        Static bInDisconnect As Boolean = False
        If bInDisconnect Then Return (False)
        bInDisconnect = True

        Dim bDisconnecting As Boolean = False
        ' With no socket, the control goes straight to TSS_IDLE and False is returned.
        If m_sbc Is Nothing OrElse m_sbc.Socket Is Nothing Then
            StatusHandler(TCP_SOCKET_STATUS.TSS_IDLE)
            ResetSocket()
            bInDisconnect = False
            Return (False)
        End If

        ' set "disconnecting" status - connection still to be terminated 
        m_sbc.bDisconnecting = True
        StatusHandler(TCP_SOCKET_STATUS.TSS_DISCONNECTING)

        ' disconnect if connected
        Try
            ' WaitOne(1000) blocks the calling thread for at most one second. If the send has not
            ' finished by then, BeginDisconnect starts anyway.
            If m_sbc.Socket.Connected Then
                ' Mono may carry out a pending send after the disconnect: let the last one go out first
                If m_arLastSend IsNot Nothing Then m_arLastSend.AsyncWaitHandle.WaitOne(1000)
                ' disconnect socket async - BeginDisconnect raises exception if networkadapter is disabled...
                m_sbc.Socket.BeginDisconnect(False, AddressOf DisconnectCallback, m_sbc)
                bDisconnecting = True
            Else
                ' A socket that is not connected, such as a listener or a connect still in
                ' progress, is closed immediately. The BY_MYSELF branch disposes it and starts the
                ' blocking time.
                StatusHandler(TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF)
            End If
        Catch ex As Exception
            ErrorHandler(cNetworkError.eNetworkError.BeginDisconnectFailed, "TcpSock.Disconnect", "BeginDisconnect failed", ex)
            ResetSocket()
        End Try

        bInDisconnect = False
        Return (bDisconnecting)
    End Function

    Public ReadOnly Property ConnectionStartTime As Date
        Get
            Return (m_dtConnectionStart)
        End Get
    End Property

    Public ReadOnly Property ConnectionEndTime As Date
        Get
            Return (m_dtConnectionEnd)
        End Get
    End Property

    Public ReadOnly Property LastActivityTime As Date
        Get
            Return (m_dtLastActivity)
        End Get
    End Property

    Public ReadOnly Property Status() As TCP_SOCKET_STATUS
        Get
            Return (m_eStatus)
        End Get
    End Property

    ''' <summary>
    ''' Reads Socket.Connected, which reflects the last I/O on the socket, so a peer that vanished
    ''' silently can still show as connected.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            If m_sbc Is Nothing Then
                Return (False)
            Else
                Return (m_sbc.Socket.Connected)
            End If
        End Get
    End Property

    Public ReadOnly Property TcpAccepted() As Boolean
        Get
            Return (m_bTcpAccepted)
        End Get
    End Property

    ''' <summary>
    ''' True while a socket is held or during the blocking period after a disconnect. Listen and
    ''' Connect refuse to start while it is true.
    ''' </summary>
    Public ReadOnly Property IsBusy() As Boolean
        Get
            Return (m_sbc IsNot Nothing OrElse m_bBlockingTime)
        End Get
    End Property

    Public ReadOnly Property IsTcpSvr() As Boolean
        Get
            If m_sbc Is Nothing Then Return (False)
            Return (m_sbc.bTcpSvr)
        End Get
    End Property

    Public ReadOnly Property LocalCep() As IPEndPoint
        Get
            m_sLocalCepError = Nothing
            If m_sbc IsNot Nothing Then
                If m_sbc.Socket IsNot Nothing Then
                    Try
                        If m_sbc.Socket.LocalEndPoint Is Nothing Then
                            m_sLocalCepError = "socket connected but no local cep available"
                        Else
                            Return (CType(m_sbc.Socket.LocalEndPoint, IPEndPoint))
                        End If
                    Catch ex As Exception
                        m_sLocalCepError = "exception when reading m_sbc.Socket.LocalEndPoint: " & ex.ToString
                    End Try
                End If
                If m_sbc.Cep IsNot Nothing Then
                    Try
                        If m_sbc.bTcpSvr Then
                            Return (m_sbc.Cep)
                        End If
                    Catch ex As Exception
                        m_sLocalCepError = "exception when reading m_sbc.Cep: " & ex.ToString
                    End Try
                End If
            End If
            Return (New IPEndPoint(0, 0))
        End Get

    End Property

    Public ReadOnly Property LocalCepError() As String
        Get
            Return (m_sLocalCepError)
        End Get
    End Property

    Public ReadOnly Property RemoteCep() As IPEndPoint
        Get
            m_sRemoteCepError = Nothing
            If m_sbc IsNot Nothing Then
                If m_sbc.Socket IsNot Nothing AndAlso m_sbc.Socket.Connected() Then
                    Try
                        If m_sbc.Socket.RemoteEndPoint Is Nothing Then
                            m_sRemoteCepError = "socket connected but no remote cep available"
                        Else
                            Return (CType(m_sbc.Socket.RemoteEndPoint, IPEndPoint))
                        End If
                    Catch ex As Exception
                        m_sRemoteCepError = "exception when reading m_sbc.Socket.RemoteEndPoint: " & ex.ToString
                    End Try
                End If
                If m_sbc.Cep IsNot Nothing Then
                    Try
                        If m_sbc.bTcpSvr = False Then
                            Return (m_sbc.Cep)
                        End If
                    Catch ex As Exception
                        m_sRemoteCepError = "exception when reading m_sbc.Cep: " & ex.ToString
                    End Try
                End If
            End If
            Return (New IPEndPoint(0, 0))
        End Get

    End Property

    Public ReadOnly Property RemoteCepError() As String
        Get
            Return (m_sRemoteCepError)
        End Get
    End Property

    Public ReadOnly Property LocalHostName() As String
        Get
            Return (ctlDnsLocal.GetHostName)
        End Get
    End Property

    Public ReadOnly Property LocalHostNameStatus() As ctlDnsHostName.GETHOSTNAMESTAT
        Get
            Return (ctlDnsLocal.GetHostNameStatus)
        End Get
    End Property

    Public ReadOnly Property RemoteHostName() As String
        Get
            Return (ctlDnsRemote.GetHostName)
        End Get
    End Property

    Public ReadOnly Property RemoteHostNameStatus() As ctlDnsHostName.GETHOSTNAMESTAT
        Get
            Return (ctlDnsRemote.GetHostNameStatus)
        End Get
    End Property

    ''' <summary>
    ''' Disposes any existing manager and builds a new one from a non-empty key. The framing state
    ''' is not cleared here; ResetSocket does that. In the direction label, the middle character
    ''' becomes § or -, except when it is '#'. Example: "&lt;--" becomes "&lt;§-", while "-#-" is
    ''' kept.
    ''' </summary>
    Public Function ActivateAes(Optional ByVal aby As Byte() = Nothing) As Boolean
        cObjectMgr.DisposeObj(m_aes)
        If aby IsNot Nothing AndAlso aby.Length <> 0 Then
            m_aes = New cAesManager(aby)
        End If
        Dim sEnc As String = If(IsEncrypted, "§", "-")
        If labDirection.Text.Length > 1 AndAlso labDirection.Text.Substring(1, 1) <> "#" Then
            With labDirection
                Mid(.Text, 2) = sEnc
            End With
        End If
        Return (IsEncrypted)
    End Function

    Public ReadOnly Property IsEncrypted As Boolean
        Get
            Return (m_aes IsNot Nothing)
        End Get
    End Property
#End Region ' public entries


#Region "callbacks"


    '-----------------------------------------------------------------------
    'Function Name   : AcceptCallback
    'Description     : connection request from a remote host
    'Date Created    : 25.02.2008 09:10:53
    '-----------------------------------------------------------------------
    Private Sub AcceptCallback(ByVal ar As IAsyncResult)

        ' check
        If IsDisposed Then Exit Sub

        ' Declared outside the Try so every Catch can dispose a half-built connection object. On
        ' success, ownership passes through BeginInvoke to RequestHandler.
        Dim acceptedSbc As cSockBufCep = Nothing
        Try
            ' Get the socket that handles the client request.
            Dim asbc As cSockBufCep = CType(ar.AsyncState, cSockBufCep)
            acceptedSbc = New cSockBufCep()
            If (asbc Is Nothing) Then
                acceptedSbc.Dispose()

                ' This error occures if the server listener socket was closed in the meantime -> stop accept callback
                Exit Sub
            End If
            If asbc.Socket Is Nothing Then
                acceptedSbc.Dispose()

                ' This error occures if the server listener socket was closed in the meantime -> stop accept callback
                Exit Sub
            End If
            ' When the listener has been closed meanwhile, EndAccept throws
            ' ObjectDisposedException, which the first Catch handles quietly.
            acceptedSbc.Socket = asbc.Socket.EndAccept(ar)
            acceptedSbc.Socket.NoDelay = m_bNoDelay
            acceptedSbc.Socket.ReceiveBufferSize = RECEIVE_BUFSIZE
            acceptedSbc.Socket.SendBufferSize = SEND_BUFSIZE
            ' The accepted object copies the listener's Cep and its bTcpSvr flag of True. LocalCep
            ' then falls back to the bound endpoint, and RemoteCep comes from the connected
            ' socket.
            acceptedSbc.Cep = asbc.Cep
            acceptedSbc.bTcpSvr = asbc.bTcpSvr

            ' Acknowledge the connection request by the remote device.
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New delegateAccept(AddressOf RequestHandler), acceptedSbc)
            Else
                cObjectMgr.DisposeObj(acceptedSbc)
            End If

        Catch exdisp As System.ObjectDisposedException

            ' This error occures if the server listener socket was closed in the meantime -> stop accept callback
            cObjectMgr.DisposeObj(acceptedSbc)
            Exit Sub

        Catch exnullref As NullReferenceException

            ' This error occures if the server listener socket was closed in the meantime or an error occured in the app
            cObjectMgr.DisposeObj(acceptedSbc)
            Exit Sub

        Catch ex As Exception
            cObjectMgr.DisposeObj(acceptedSbc)
            ' Exceptions other than these two are reported only while a listener is still held.
            ' Once m_sbc is Nothing, the listener was closed on purpose and the failure is
            ' ignored.
            If Me.m_sbc IsNot Nothing AndAlso Me.IsHandleCreated Then
                ' Do this test for Listener Socket if m_sbc is nothing the server closed voluntary
                Me.BeginInvoke(New delegateError(AddressOf ErrorHandler), _
                cNetworkError.eNetworkError.ExceptionInAcceptCallback, "TcpSock.AcceptCallback", "", ex)
            End If
        End Try

    End Sub


    '-----------------------------------------------------------------------
    'Function Name   : ConnectCallback
    'Description     : connect request by accepted remote host
    'Date Created    : 25.02.2008 09:11:49
    '-----------------------------------------------------------------------
    Private Sub ConnectCallback(ByVal ar As IAsyncResult)

        ' The callbacks run on pool threads and may complete after the control has been disposed.
        ' Each one stops early in that case.
        If IsDisposed Then Exit Sub

        Try

            ' Retrieve the socket from the state object.
            Dim sbc As cSockBufCep = CType(ar.AsyncState, cSockBufCep)
            If sbc IsNot Nothing AndAlso sbc.Socket IsNot Nothing Then
                ' A connect completing after the user has already disconnected, with its socket
                ' disposed, is dropped without calling EndConnect.
                If m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF And _
                    sbc.IsDisposed() Then Exit Sub

                ' Complete the connection.
                sbc.Socket.EndConnect(ar)

                'must save the sockbuf again for future receives
                If m_sbc IsNot Nothing AndAlso m_sbc.Socket Is sbc.Socket AndAlso Me.IsHandleCreated Then
                    ' The status is reported only if this socket is still the current one, so a
                    ' connect from an earlier attempt cannot mark a newer socket as connected.
                    Me.BeginInvoke(New delegateNewStatus(AddressOf StatusHandler), TCP_SOCKET_STATUS.TSS_CONNECTED)
                End If
            End If

        Catch ex As Exception
            If Me.IsHandleCreated Then
                ' A refused or unreachable connect throws from EndConnect. ErrorHandler then sets
                ' TSS_ERROR, or a remote-disconnect status for ConnectionReset or
                ' ConnectionAborted.
                Me.BeginInvoke(New delegateError(AddressOf ErrorHandler), _
                cNetworkError.eNetworkError.ExceptionInConnectCallback, "TcpSock.ConnectCallback", "", ex)
            End If
        End Try

    End Sub


    '-----------------------------------------------------------------------
    'Function Name   : DisconnectCallback
    'Description     : disconnect request api function
    'Date Created    : 25.02.2008 09:12:31
    '-----------------------------------------------------------------------
    Private Sub DisconnectCallback(ByVal ar As IAsyncResult)

        If IsDisposed Then Exit Sub

        Try

            ' Retrieve the socket from the state object.
            Dim sbc As cSockBufCep = CType(ar.AsyncState, cSockBufCep)
            If sbc IsNot Nothing AndAlso sbc.Socket IsNot Nothing Then

                sbc.Socket.EndDisconnect(ar)
            End If

            'must save the sockbuf again for future receives

            If m_sbc IsNot Nothing AndAlso m_sbc.Socket Is sbc.Socket AndAlso Me.IsHandleCreated Then
                ' bDisconnecting decides the status. It is set by Disconnect, so the result is
                ' normally TSS_DISCONNECTED_BY_MYSELF; the remote-host status here would need a
                ' disconnect started without that flag.
                m_eDisconnectReason = TCP_DISCONNECT_DETECTION.TDD_disconnect_handler
                If m_sbc Is Nothing OrElse m_sbc.bDisconnecting Then
                    Me.BeginInvoke(New delegateNewStatus(AddressOf StatusHandler), TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF)
                Else
                    Me.BeginInvoke(New delegateNewStatus(AddressOf StatusHandler), TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST)
                End If
            End If

        Catch ex As Exception
            ' eine Ausnahme deutet meistens darauf hin, dass eine der Netzwerkkarten deaktiviert wurde
            ' => ignorieren
            If m_sbc Is Nothing Then Exit Sub

            ' Exceptions are reported only when the control is not in TSS_DISCONNECTING and still
            ' holds a socket. A failed EndDisconnect during its own disconnect is therefore
            ' ignored.
            If m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTING Then Exit Sub

            If Me.IsHandleCreated Then
                Me.BeginInvoke(New delegateError(AddressOf ErrorHandler), _
                cNetworkError.eNetworkError.ExceptionInDisconnectCallback, "TcpSock.DisconnectCallback", "", ex)
            End If
            Exit Sub
        End Try

    End Sub


    '-----------------------------------------------------------------------
    'Function Name   : SendCallback
    'Description     : send method callback function
    'Date Created    : 25.02.2008 09:10:00
    '-----------------------------------------------------------------------
    Private Sub SendCallback(ByVal ar As IAsyncResult)

        If IsDisposed Then Exit Sub
        ' Completions arriving after a disconnect or error are ignored, because StatusHandler has
        ' already disposed the socket in those states.
        If (m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST) Then Exit Sub
        If (m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF) Then Exit Sub

        If (m_eStatus = TCP_SOCKET_STATUS.TSS_ERROR) Then Exit Sub

        Try
            ' Retrieve the socket from the state object.
            Dim sbc As cSockBufCep = CType(ar.AsyncState, cSockBufCep)

            If sbc.IsDisposed Then
                Me.BeginInvoke(New delegateError(AddressOf ErrorHandler), _
                cNetworkError.eNetworkError.ExceptionInSendCallback, "TcpSock.SendCallback", "", _
                New Exception("Socket was already disposed in status " & m_eStatus.ToString))
                Exit Sub
            End If

            ' Complete sending the data to the remote device.
            Dim iCnt As Integer = sbc.Socket.EndSend(ar)

            ' Only completions of the current socket reach SentHandler, which counts bytes and
            ' raises evTcpSendComplete on the control's thread.
            If m_sbc IsNot Nothing AndAlso m_sbc.Socket Is sbc.Socket AndAlso Me.IsHandleCreated Then
                ' data were sent -> let me know this
                Me.BeginInvoke(New delegateSent(AddressOf SentHandler), iCnt)
            End If

        Catch ex As Exception
            If m_sbc IsNot Nothing AndAlso Me.IsHandleCreated Then
                Me.BeginInvoke(New delegateError(AddressOf ErrorHandler), _
                cNetworkError.eNetworkError.ExceptionInSendCallback, "TcpSock.SendCallback", "", ex)
            End If
            Exit Sub
        End Try

    End Sub

    '-----------------------------------------------------------------------
    'Function Name   : ReceiveCallback
    'Description     : receive data function
    'Date Created    : 25.02.2008 09:05:39
    '-----------------------------------------------------------------------
    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)

        ' Without TSS_DISCONNECTED_BY_MYSELF in this list, a receive that completes during an own
        ' disconnect still runs. It then takes the 0-byte or exception path below.
        If IsDisposed Then Exit Sub
        If m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST Then Exit Sub
        If m_eStatus = TCP_SOCKET_STATUS.TSS_ERROR Then Exit Sub

        ' Retrieve the data = the socket from the state object.
        Try
            Dim iCntRecv As Int32 = 0
            Dim sbc As cSockBufCep = CType(ar.AsyncState, cSockBufCep)

            ' If the state object is missing or already disposed, iCntRecv stays 0 and the case is
            ' handled below as a disconnect.
            If sbc IsNot Nothing AndAlso sbc.Socket IsNot Nothing AndAlso sbc.IsDisposed() = False Then
                If m_i64FirstByteReceived = 0 Then
                    m_i64FirstByteReceived = Now.Ticks
                End If
                iCntRecv = sbc.Socket.EndReceive(ar)
                m_i64LastByteReceived = Now.Ticks
            End If


            ' client has disconnected
            If iCntRecv = 0 Then
                If Me.IsHandleCreated Then
                    m_eDisconnectReason = TCP_DISCONNECT_DETECTION.TDD_0_bytes_received
                    If m_sbc Is Nothing OrElse m_sbc.bDisconnecting Then
                        Me.BeginInvoke(New delegateNewStatus(AddressOf StatusHandler), TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF)
                    Else
                        Me.BeginInvoke(New delegateNewStatus(AddressOf StatusHandler), TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST)
                    End If
                End If
                Exit Sub
            Else
                ' data arrived
                If (m_sbc IsNot Nothing AndAlso m_sbc.Socket Is sbc.Socket) Then ' should also reject usage of a disconnected socket 
                    ' The data must be copied out because the same buffer is handed to the next
                    ' BeginReceive. Example: 1500 bytes received gives a 1500-element array.
                    Dim aby(0 To iCntRecv - 1) As Byte
                    Array.Copy(sbc.Buffer, aby, iCntRecv)
                    If Me.IsHandleCreated Then
                        ' data were received -> let me know this
                        Me.BeginInvoke(New delegateReceiveData(AddressOf ReceiveHandler), aby)

                        If m_sbc IsNot Nothing AndAlso (Not m_sbc.bDisconnecting) Then
                            ' The next receive is queued after the data handler on the control's
                            ' thread, so chunks reach ReceiveHandler in arrival order. No new
                            ' receive is armed while disconnecting.
                            Me.BeginInvoke(New delegateBeginReceive(AddressOf BeginReceiveHandler), eBeginReceiveCaller.BRC_ReceiveCallback)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            If m_sbc IsNot Nothing AndAlso m_sbc?.bDisconnecting = False AndAlso (Not (m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF)) AndAlso Me.IsHandleCreated Then ' not while I disconnect
                Me.BeginInvoke(New delegateError(AddressOf ErrorHandler), _
                cNetworkError.eNetworkError.ExceptionInReceiveCallback, "TcpSock.ReceiveCallback", "", ex)
            End If
        End Try

    End Sub

#End Region ' callbacks


#Region "class stuff"

    ''' <summary>
    ''' Runs on the control's thread. While this control still holds a socket that is not
    ''' disconnecting, the accepted connection goes to the evTcpRequest handler, which then owns it.
    ''' Otherwise it is disposed, so a closing listener never leaks sockets.
    ''' </summary>
    Private Sub RequestHandler(ByVal sbc As cSockBufCep)
        If IsDisposed Then Exit Sub

        'check that we are not in disconnecting process

        If m_sbc IsNot Nothing AndAlso (Not m_sbc.bDisconnecting) Then
            RaiseEvent evTcpRequest(Me, sbc)
        Else
            cObjectMgr.DisposeObj(sbc)
        End If
    End Sub

    Private Sub SentHandler(ByVal iCnt As Integer)
        If IsDisposed Then Exit Sub

        ' Byte and packet counts change only while the connection is active. The status becomes
        ' TSS_SENT only from an active state, so a late completion cannot overwrite LISTENING,
        ' DISCONNECTING or ERROR.
        If m_sbc IsNot Nothing AndAlso (Not m_sbc.bDisconnecting) Then
            m_i64SndBytes += iCnt
            m_i64SndPackets += 1
            RaiseEvent evTcpSendComplete(Me, iCnt)
            Select Case m_eStatus
                Case TCP_SOCKET_STATUS.TSS_CONNECTED, TCP_SOCKET_STATUS.TSS_SENDING, TCP_SOCKET_STATUS.TSS_ACCEPTED, _
                     TCP_SOCKET_STATUS.TSS_SENT, TCP_SOCKET_STATUS.TSS_RECEIVED, TCP_SOCKET_STATUS.TSS_CONNECTING
                    StatusHandler(TCP_SOCKET_STATUS.TSS_SENT)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Arms one BeginReceive into m_sbc.Buffer. It is re-armed after every chunk from
    ''' ReceiveCallback and started first by the ACCEPTED and CONNECTED branches of StatusHandler.
    ''' It returns False when no socket is held; that is reported as an error unless the control is
    ''' already disconnected.
    ''' </summary>
    Private Function BeginReceiveHandler(ByVal e As eBeginReceiveCaller) As Boolean

        If IsDisposed Then Return (False)

        If m_sbc Is Nothing Then
            If m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST OrElse _
                m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF Then
                ' ignore
            Else
                Dim ex As New Exception("Socket was nothing in status " & m_eStatus.ToString)
                ErrorHandler(cNetworkError.eNetworkError.ExceptionInBeginReceiveHandler, "TcpSock.BeginReceiveHandler", "BeginReceiveHandler called from " & e.ToString & " failed", ex)
            End If
            Return (False)
        End If

        Try
            ' data can now be received 
            m_sbc.Socket.BeginReceive(m_sbc.Buffer, 0, m_sbc.Buffer.Length, SocketFlags.None, AddressOf ReceiveCallback, m_sbc)
        Catch ex As Exception
            ErrorHandler(cNetworkError.eNetworkError.ExceptionInBeginReceiveHandler, "TcpSock.BeginReceiveHandler", "BeginReceiveHandler called from " & e.ToString & " failed in status " & m_eStatus.ToString, ex)
            Return (False)
        End Try
        Return (True)
    End Function

    ''' <summary>
    ''' Counts each raw chunk, then, with AES active, replaces it with the plaintext of all frames
    ''' completed so far. It raises evTcpDataArrival only when there is something to deliver.
    ''' </summary>
    Private Sub ReceiveHandler(ByVal aby As Byte())
        If IsDisposed Then Exit Sub

        If m_sbc Is Nothing OrElse m_sbc.bDisconnecting Then Exit Sub

        ' count data received
        m_i64RcvBytes += aby.Length
        m_i64RcvPackets += 1

        ' if this socket is an encrypted AES connection the aes decoding mechanism must be performed
        If m_aes IsNot Nothing Then
            Dim iNumMsg As Int32 = 0
            Dim iNumBytes As Int32 = 0

            ' add new block of received bytes to already received bytes which do not begin with the message length
            Dim i0 As Int32 = m_abyAesBuf.Length
            ReDim Preserve m_abyAesBuf(0 To i0 + aby.Length - 1)
            aby.CopyTo(m_abyAesBuf, i0)
            aby = {}

            ' decode all received AES messages
            Dim ofs As Int32 = 0
            ' Example: the buffer is empty and the header is unread (BytesToRead 0), and 6 bytes
            ' arrive: a header holding 16, then 2 ciphertext bytes. The header sets BytesToRead to
            ' 16 and ofs to 4; 4 + 16 > 6 ends the loop, and 2 bytes are kept. Then 14 bytes
            ' arrive: the buffer holds 16, so 0 + 16 <= 16 decodes one frame, and fewer than 4
            ' bytes remain, so BytesToRead resets to 0.
            Do While ofs + m_iAesBytesToRead <= m_abyAesBuf.Length
                If m_iAesBytesToRead < 0 Then
                    RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.ReceiveFailed_AESbytesToReadAreNegative, m_iAesBytesToRead, _
                            "", "TcpSocket.ReceiveHandler.AesDecode", "AES Decrypt failed: BytesToRead is " & m_iAesBytesToRead))
                    m_iAesBytesToRead = 0
                    Exit Do
                ElseIf m_iAesBytesToRead > 0 Then
                    Dim abyMsgEnc(0 To m_iAesBytesToRead - 1) As Byte
                    Array.Copy(m_abyAesBuf, ofs, abyMsgEnc, 0, m_iAesBytesToRead)
                    ofs += m_iAesBytesToRead
                    Dim abyMsgDec As Byte() = m_aes.Decrypt(abyMsgEnc)
                    ' A frame that fails to decrypt is reported and dropped. The loop carries on
                    ' with the following frame, because ofs has already moved past it.
                    If abyMsgDec IsNot Nothing AndAlso abyMsgDec.Length <> 0 Then
                        iNumMsg += 1
                        iNumBytes += abyMsgDec.Length
                        Dim i0_Msg As Int32 = aby.Length
                        ReDim Preserve aby(0 To i0_Msg + abyMsgDec.Length - 1)
                        abyMsgDec.CopyTo(aby, i0_Msg)
                    Else
                        RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.ReceiveFailed_AESdecryptFailed, m_iAesBytesToRead, _
                                    m_aes.LastError, "TcpSocket.ReceiveHandler.AesDecode", "AES Decrypt failed: " & m_aes.LastError))
                    End If
                End If

                ' get number of bytes to receive
                If m_abyAesBuf.Length - ofs >= 4 Then
                    m_iAesBytesToRead = BitConverter.ToInt32(m_abyAesBuf, ofs)
                    ' A length below 1 is reported and BytesToRead reset. ofs is not advanced, so
                    ' the same 4 bytes remain at the buffer start and are read as a header again
                    ' when the next chunk arrives.
                    If m_iAesBytesToRead < 1 Then
                        RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.ReceiveFailed_AESbytesToReadInvalidValue, m_iAesBytesToRead, _
                            "", "TcpSocket.ReceiveHandler.AesDecode", "AES Decrypt failed: Invalid value " & m_iAesBytesToRead & " received for BytesToRead"))
                        m_iAesBytesToRead = 0
                        Exit Do
                    End If
                    ofs += 4
                Else
                    m_iAesBytesToRead = 0
                    Exit Do
                End If
            Loop

            ' sort left bytes of received data to buffer begin
            Dim aby2(0 To m_abyAesBuf.Length - ofs - 1) As Byte
            Array.Copy(m_abyAesBuf, ofs, aby2, 0, m_abyAesBuf.Length - ofs)
            m_abyAesBuf = aby2

            RaiseEvent evAesDecoderStatus(Me, iNumMsg, iNumBytes, m_abyAesBuf.Length, m_iAesBytesToRead)
        End If

        ' In AES mode a chunk holding only part of a frame yields no plaintext, so no data event
        ' is raised, though the status below still becomes TSS_RECEIVED.
        If aby.Length <> 0 Then
            RaiseEvent evTcpDataArrival(Me, aby)
        End If
        Select Case m_eStatus
            Case TCP_SOCKET_STATUS.TSS_CONNECTED, TCP_SOCKET_STATUS.TSS_SENDING, TCP_SOCKET_STATUS.TSS_ACCEPTED, _
                 TCP_SOCKET_STATUS.TSS_SENT, TCP_SOCKET_STATUS.TSS_RECEIVED, TCP_SOCKET_STATUS.TSS_CONNECTING
                StatusHandler(TCP_SOCKET_STATUS.TSS_RECEIVED)
        End Select
    End Sub

    ''' <summary>
    ''' Turns an exception into one cNetworkError and then TSS_ERROR, which disposes the socket. A
    ''' SocketException with ConnectionAborted or ConnectionReset is treated instead as a disconnect
    ''' by the remote host, raising no error event. The type check is exact, so subclasses of
    ''' SocketException take the general path.
    ''' </summary>
    Private Sub ErrorHandler _
            (ByVal iErrorCode As cNetworkError.eNetworkError, ByVal sCaller As String, ByVal sDescription As String, ByVal ex As Exception, _
             Optional ByVal cep As IPEndPoint = Nothing _
            )
        If IsDisposed Then Exit Sub

        ' derive error code and reformat the description string if the error was sent by winsock
        Dim iWinsockErr As Integer = 0
        Dim sWinsockErr As String = ""
        If ex IsNot Nothing Then

            If Len(sDescription) <> 0 Then
                sDescription &= " - "
            End If

            ' The caller's error code is replaced by SocketException, and the socket's error
            ' number is stored separately as the Winsock error.
            If ex.GetType Is GetType(SocketException) Then
                Dim ws As SocketException = CType(ex, SocketException)
                iErrorCode = cNetworkError.eNetworkError.SocketException
                iWinsockErr = ws.ErrorCode
                sDescription &= "Error " & ws.ErrorCode & ": "
                Select Case ws.ErrorCode
                    Case SocketError.AddressAlreadyInUse
                        ' TCP/IP Listen on port failed (normally) => find out owners of this port
                        If cep IsNot Nothing Then
                            ' The port-owner lookup runs asynchronously and reports through
                            ' PortInfoHandler. Its result arrives after this method has already
                            ' raised the error and set TSS_ERROR.
                            Dim ns As New cNetStat(Me)
                            AddHandler ns.evPortInfo, AddressOf PortInfoHandler
                            ns.GetPortInfoAsync(cep.Port, "TCP", "TCP/IP Listen failed on " & cep.ToString)
                        End If

                        ' the standard text 'only one usage of each socket address' is not a good description; we will give the user more information
                        sWinsockErr = ws.Message
                        sDescription &= sWinsockErr
                    Case SocketError.ConnectionAborted
                        ' remote host detected the disconnect with WinSockExc 10053
                        m_eDisconnectReason = TCP_DISCONNECT_DETECTION.TDD_error_10053
                        StatusHandler(TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST)
                        Exit Sub
                    Case SocketError.ConnectionReset
                        ' remote host detected the disconnect with WinSockExc 10054
                        m_eDisconnectReason = TCP_DISCONNECT_DETECTION.TDD_error_10054
                        StatusHandler(TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST)
                        Exit Sub
                    Case Else
                        ' use the default text
                        sWinsockErr = ws.Message
                        sDescription &= sWinsockErr
                End Select
            Else
                sDescription &= ex.ToString & " in status=" & m_eStatus.ToString
            End If
        End If

        ' raise errorstatus in any case
        Dim et As New cNetworkError(iErrorCode, iWinsockErr, sWinsockErr, sCaller, sDescription, cNetworkError.eOsiLayer4Protocol.TCP)
        RaiseEvent evNetworkError(Me, et)
        StatusHandler(TCP_SOCKET_STATUS.TSS_ERROR, sDescription)
    End Sub

    ''' <summary>
    ''' Completes the port-owner lookup started for a failed bind. It lists every process found on
    ''' the port in one caption, disposes the cNetStat, and raises a second error with that caption.
    ''' If this control has meanwhile taken on another socket, the caption is only logged.
    ''' </summary>
    Private Sub PortInfoHandler(ByVal sender As cNetStat, ByVal iPort As Integer, ByVal sTransportLayerProtocol As String, _
                                ByVal loci As List(Of cNetStat.cConnectionInfo), ByVal oUserData As Object)
        Dim eErrCode As cNetworkError.eNetworkError = cNetworkError.eNetworkError.ListenFailed_OnPort
        Dim iWinsockErr As Integer = SocketError.AddressAlreadyInUse
        Dim sWinsockErr As String = oUserData.ToString
        Dim sCaption As String = sWinsockErr
        Dim sCaller As String = "TcpSocket.PortInfoHandler"

        Try
            If loci.Count <> 0 Then
                sCaption &= ": TCP/IP-Port " & iPort & " wird belegt von" & vbNewLine
                For Each ci As cNetStat.cConnectionInfo In loci
                    sCaption &= "- Prozess " & ci.sProcessName & " (PID: " & ci.iProcessId & ") im Status " & ci.sNetworkStatus & " von " & ci.sLocalCep & " mit " & ci.sRemoteCep & vbNewLine
                Next
            End If
        Catch ex As Exception
            LogMgr.LogMsg(Me, "TcpSocket.PortInfoHandler: " & ex.ToString, eLogLevel.LL_ERROR)
        End Try

        ' cleanup
        cObjectMgr.DisposeObj(sender)
        ' a slot that serves another connection by now must not take this error: the owners only go to the log
        If m_sbc IsNot Nothing Then LogMgr.LogMsg(Me, sCaller & ": " & sCaption, eLogLevel.LL_ERROR) : Exit Sub

        Dim et As New cNetworkError(eErrCode, iWinsockErr, sWinsockErr, sCaller, sCaption, cNetworkError.eOsiLayer4Protocol.TCP)
        RaiseEvent evNetworkError(Me, et)
        StatusHandler(TCP_SOCKET_STATUS.TSS_ERROR, sCaption)
    End Sub

    ''' <summary>
    ''' The only place that changes m_eStatus. Each call stamps the last-activity time and paints
    ''' the labels. The status-specific branches arm receiving, start the blocking time, dispose the
    ''' socket and raise evTcpConnected and evTcpClosed. A non-empty comment is appended to the
    ''' status text.
    ''' </summary>
    Private Sub StatusHandler(ByVal eStatus As TCP_SOCKET_STATUS, Optional ByVal sCmt As String = "")
        If IsDisposed Then Exit Sub

        m_eStatus = eStatus
        m_dtLastActivity = Now
        labLastActivityTime.ForeColor = Color.Black
        labLastActivityTime.Text = DateAndTimeLib.DAT_DateTimeToDisplayFormat(m_dtLastActivity)
        Dim sDirSep As String = If(IsEncrypted, "§", "-")
        Dim bSendLocalStr As Boolean = False

        Select Case m_eStatus
            Case TCP_SOCKET_STATUS.TSS_IDLE
                labLastActivityTime.BackColor = SystemColors.Control
            Case TCP_SOCKET_STATUS.TSS_LISTENING
                labLastActivityTime.BackColor = Color.Blue
                labLastActivityTime.ForeColor = Color.White
                labStatus.Text = "Listening..."
                labDirection.Text = "<" & sDirSep & "-"
                bSendLocalStr = True
            Case TCP_SOCKET_STATUS.TSS_ACCEPTED
                ' If the first BeginReceive fails, ErrorHandler has already switched to TSS_ERROR
                ' in a nested call. This branch then leaves the start time and the green display
                ' unset.
                If BeginReceiveHandler(eBeginReceiveCaller.BRC_StatusHandler_ACCEPTED) Then
                    m_dtConnectionStart = Now
                    labLastActivityTime.BackColor = Color.Lime
                    labStatus.Text = "Connection accepted"
                    labDirection.Text = "<" & sDirSep & "-"
                    bSendLocalStr = True
                End If
            Case TCP_SOCKET_STATUS.TSS_CONNECTING
                labLastActivityTime.BackColor = Color.Yellow
                labStatus.Text = "Connecting..."
                labDirection.Text = "-" & sDirSep & ">"
                bSendLocalStr = True
            Case TCP_SOCKET_STATUS.TSS_CONNECTED
                If BeginReceiveHandler(eBeginReceiveCaller.BRC_StatusHandler_CONNECTED) Then
                    m_dtConnectionStart = Now
                    labLastActivityTime.BackColor = Color.Lime
                    labStatus.Text = "Connect OK"
                    labDirection.Text = "-" & sDirSep & ">"
                    bSendLocalStr = True
                    ctlDnsLocal.SetIpAddress(LocalCep.Address)          ' Connect may have set it before the socket was bound (0.0.0.0)
                    RaiseEvent evTcpConnected(Me)
                End If
            Case TCP_SOCKET_STATUS.TSS_RECEIVED
                labLastActivityTime.BackColor = Color.Yellow
                labStatus.Text = "Receive OK"
                timResetActivity.Start()
            Case TCP_SOCKET_STATUS.TSS_SENDING
                labLastActivityTime.BackColor = Color.Yellow
                labStatus.Text = "Sending..."
            Case TCP_SOCKET_STATUS.TSS_SENT
                labLastActivityTime.BackColor = Color.Yellow
                labStatus.Text = "Send OK"
                timResetActivity.Start()
            Case TCP_SOCKET_STATUS.TSS_DISCONNECTING
                labLastActivityTime.BackColor = Color.DarkGray
                labStatus.Text = "Disconnecting..."
                labDirection.Text = "-#-"
            Case TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST
                ' Example of the close text: TDD_0_bytes_received loses its four-character prefix
                ' and its underscores become spaces, giving "from remote host detected by 0 bytes
                ' received".
                m_dtConnectionEnd = Now
                StartBlockingTime()
                Dim sCloseInfo As String = "from remote host detected by " & Replace(m_eDisconnectReason.ToString.Substring(4), "_", " ")
                labStatus.Text = "Disconnected " & sCloseInfo
                labDirection.Text = "--#"
                ' Here evTcpClosed is raised before the socket is closed and reset, so handlers
                ' can still read the endpoints. In the BY_MYSELF branch below, the reset happens
                ' first.
                RaiseEvent evTcpClosed(Me, sCloseInfo)
                m_sbc?.Socket.Close()
                ResetSocket()

            Case TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF
                m_dtConnectionEnd = Now
                StartBlockingTime()
                Dim sCloseInfo As String = "from myself detected by " & Replace(m_eDisconnectReason.ToString.Substring(4), "_", " ")
                labStatus.Text = "Disconnected " & sCloseInfo
                labDirection.Text = "#--"
                ResetSocket()
                RaiseEvent evTcpClosed(Me, sCloseInfo)

            Case TCP_SOCKET_STATUS.TSS_ERROR
                ' An error always ends the connection: the socket and any partial AES frame are
                ' discarded, and the event and status show the description.
                ResetSocket()
                labLastActivityTime.BackColor = Color.Red
                labStatus.BackColor = Color.Red
                labStatus.Text = "Error"
                labDirection.Text = "Err"
        End Select
        If Len(sCmt) <> 0 Then
            With labStatus
                .Text &= " " & sCmt
            End With
        End If
        If bSendLocalStr Then
            labStatus.BackColor = SystemColors.Control
            labLocalAddress.Text = If(LocalCep Is Nothing, "no local CEP available" & If(LocalCepError Is Nothing, "", ": " & LocalCepError), LocalCep.ToString)
            labRemoteAddress.Text = If(RemoteCep Is Nothing, "no remote CEP available" & If(RemoteCepError Is Nothing, "", ": " & RemoteCepError), RemoteCep.ToString)
        End If

    End Sub

    Private Sub ctlDnsLocal_evDnsHostNameResult(ByVal sender As ctlDnsHostName, ByVal hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String) _
        Handles ctlDnsLocal.evDnsHostNameResult
        ' for catching: hooking up an event during runtime
        ' for sending: raising an event

        RaiseEvent evDnsResultLocal(sender, hostnamestatus, sIpa, sDnsName)
    End Sub

    Private Sub ctlDnsRemote_evDnsHostNameResult(ByVal sender As ctlDnsHostName, ByVal hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String) _
        Handles ctlDnsRemote.evDnsHostNameResult
        ' for catching: hooking up an event during runtime
        ' for sending: raising an event

        RaiseEvent evDnsResultRemote(sender, hostnamestatus, sIpa, sDnsName)
    End Sub


#End Region ' class stuff


#Region "event handler"

    ''' <summary>
    ''' Ends the post-disconnect blocking period started by StartBlockingTime, after which IsBusy
    ''' can return False again.
    ''' </summary>
    Private Sub timBlockingTime_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timBlockingTime.Tick
        timBlockingTime.Stop()
        labLastActivityTime.BackColor = Color.White
        labLastActivityTime.ForeColor = Color.Black
        m_bBlockingTime = False
    End Sub

    ''' <summary>
    ''' Turns the activity label back to green only if no other status has replaced TSS_RECEIVED or
    ''' TSS_SENT while the timer ran.
    ''' </summary>
    Private Sub timResetActivity_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timResetActivity.Tick
        timResetActivity.Stop()
        Select Case m_eStatus
            Case TCP_SOCKET_STATUS.TSS_RECEIVED
                labLastActivityTime.BackColor = Color.Lime
            Case TCP_SOCKET_STATUS.TSS_SENT
                labLastActivityTime.BackColor = Color.Lime
        End Select
    End Sub

    Private Sub ctlTcp_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        StatusHandler(TCP_SOCKET_STATUS.TSS_IDLE)
    End Sub

    ''' <summary>
    ''' Releases the socket, which cSockBufCep shuts down and closes, and the AES manager when the
    ''' control itself is disposed.
    ''' </summary>
    Private Sub Me_evDispose(bDisposing As Boolean) Handles MyBase.evDispose
        cObjectMgr.DisposeObj(m_sbc)
        cObjectMgr.DisposeObj(m_aes)
    End Sub

    Private Sub labStatus_Click(sender As Object, e As EventArgs) Handles labStatus.Click, labRemoteAddress.Click, _
        labLocalAddress.Click, labLastActivityTime.Click
        ' shows a textwindow with the status of this TCP connection

        ' get data of cep
        Dim sToCep As String
        Dim sFromCep As String
        ' For a server side, the remote peer is the "from" end and the local endpoint the "to"
        ' end. For a client it is the other way round, so the text always reads from the initiator
        ' to the listener.
        If Me.IsTcpSvr Then
            sToCep = FormatCepDescription(LocalCep, LocalCepError, ctlDnsLocal.GetHostName)
            sFromCep = FormatCepDescription(RemoteCep, RemoteCepError, ctlDnsRemote.GetHostName)
        Else
            sToCep = FormatCepDescription(RemoteCep, RemoteCepError, ctlDnsRemote.GetHostName)
            sFromCep = FormatCepDescription(LocalCep, LocalCepError, ctlDnsLocal.GetHostName)
        End If

        ' build string
        Dim sb As New StringBuilder
        sb.AppendLine("TCP/IP connection on " & Environment.MachineName & " at " & Now.ToString("dd.MM.yyyy HH:mm:ss"))
        sb.AppendLine("  from " & sFromCep)
        sb.AppendLine("    to " & sToCep)
        sb.AppendLine("    established at:    " & DateAndTimeLib.DAT_DateTimeToDisplayFormat(m_dtConnectionStart))
        sb.AppendLine("    last activity:     " & DateAndTimeLib.DAT_DateTimeToDisplayFormat(m_dtLastActivity) & ": " & labStatus.Text)
        ' A disconnect line is printed once a reason has been recorded or an end time has been
        ' set, even if the other value is still empty.
        If m_eDisconnectReason <> TCP_DISCONNECT_DETECTION.TDD_nothing OrElse m_dtConnectionEnd <> Nothing Then
            sb.AppendLine("    disconnected at    " & DateAndTimeLib.DAT_DateTimeToDisplayFormat(m_dtConnectionEnd) & ": " & m_eDisconnectReason.ToString)
        End If
        If m_i64FirstByteSent <> 0 Then
            sb.AppendLine("  First byte sent:     " & DateAndTimeLib.DAT_i64ToDisplayFormat(m_i64FirstByteSent))
        End If
        If m_i64FirstByteReceived <> 0 Then
            sb.AppendLine("  First byte received: " & DateAndTimeLib.DAT_i64ToDisplayFormat(m_i64FirstByteReceived))
        End If
        If m_i64LastByteSent <> 0 Then
            sb.AppendLine("  Last  byte sent:     " & DateAndTimeLib.DAT_i64ToDisplayFormat(m_i64LastByteSent))
        End If
        If m_i64LastByteReceived <> 0 Then
            sb.AppendLine("  Last  byte received: " & DateAndTimeLib.DAT_i64ToDisplayFormat(m_i64LastByteReceived))
        End If
        sb.AppendLine("")
        sb.AppendLine(m_i64SndBytes.ToString.PadLeft(10) & " bytes sent in  " & m_i64SndPackets.ToString.PadLeft(8) & " packets")
        sb.AppendLine(m_i64RcvBytes.ToString.PadLeft(10) & " bytes received " & m_i64RcvPackets.ToString.PadLeft(8) & " packets")
        If Me.IsConnected Then
            sb.AppendLine("- connection is connected")
        End If
        If Me.IsEncrypted Then
            sb.AppendLine("- connection is encrypted §")
        End If
        If Me.IsTcpSvr Then
            sb.AppendLine("- local socket is the TCP server <--")
        End If
        If Len(m_sLocalCepError) <> 0 Then
            sb.AppendLine("Local CEP: " & m_sLocalCepError)
        End If
        If Len(m_sRemoteCepError) <> 0 Then
            sb.AppendLine("Remote CEP: " & m_sRemoteCepError)
        End If
        sb.AppendLine("")
        ' The first four characters of each DNS status enum name are dropped for display.
        sb.AppendLine("Status of  local DNS query: " & LocalHostNameStatus.ToString.Substring(4))
        sb.AppendLine("Status of remote DNS query: " & RemoteHostNameStatus.ToString.Substring(4))

        AccVb_TextDisplay(sb.ToString, "TCP/IP socket status", 10, -36, 640, 360, True, 0D).rtb.Font = New Font(FontFamily.GenericMonospace, 10)
    End Sub


#End Region ' event handler


#Region "help functions"

    ''' <summary>
    ''' The port must be numeric and within 1 to 65535. Example: " 97 " is trimmed and accepted,
    ''' "abc" fails as not numeric, and "70000" fails as an invalid number. A literal IP address,
    ''' IPv6 included, is used as given. Any other text is resolved through a blocking DNS query, of
    ''' which only IPv4 results are used.
    ''' </summary>
    Private Function GetCEP(ByVal sHostNameOrAddress As String, ByVal sTcpPort As String, ByVal sCaller As String) As IPEndPoint
        ' checks the parameters of a CEP and generate IPEndPoint parameter in case of no error
        ' values for sCaller:  "Listen"  or "Connect"
        ' on error: null is returned and the evNetworkError event fires
        ' on success: the specified IPEndPoint parameter is returned

        sCaller &= ".GetCEP"
        ' validate port
        Dim iTcpPort As Integer
        Try
            sTcpPort = Trim(sTcpPort) ' Trim to avoid Conversion from string "   97 " to type 'Short' is not valid
            If IsNumeric(sTcpPort) Then
                iTcpPort = CType(sTcpPort, Integer)
            Else
                RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.TcpPortIsNotNumeric, 0, sTcpPort, sCaller, "TCP-Port '" & sTcpPort & "' is not numeric", _
                                                    cNetworkError.eOsiLayer4Protocol.TCP))
                Return (Nothing)
            End If
        Catch ex As Exception
            RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.TcpPortInvalidFormat, 0, sTcpPort, sCaller, "Invalid TCP-Port format '" & sTcpPort & "'", _
                                                    cNetworkError.eOsiLayer4Protocol.TCP))
            Return (Nothing)
        End Try
        If iTcpPort < 1 Or iTcpPort > 65535 Then
            RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.TcpPortInvalidNumber, iTcpPort, "", sCaller, _
                                                            "Invalid TCP-Port number " & iTcpPort, cNetworkError.eOsiLayer4Protocol.TCP))
            Return (Nothing)
        End If

        ' validate host name or address
        If Len(sHostNameOrAddress) = 0 Then
            RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.NoIPaddressSpecified, 0, "", sCaller, _
                                    "No IP address specified", cNetworkError.eOsiLayer4Protocol.TCP))
            Return (Nothing)
        End If

        ' get ip address - use a dns query if the string cannot be immediately interpreted as an ip address
        Dim ipa As New IPAddress(0)
        If IPAddress.TryParse(sHostNameOrAddress, ipa) = False Then
            Try
                Dim bHasBeenSet As Boolean = False
                Dim bHasMultiplicities As Boolean = False
                Dim sb As New StringBuilder
                ' The first IPv4 address returned is used. When several exist, all of them are
                ' joined with ";" into a warning event, while the connection still uses the first.
                For Each ip As IPAddress In Dns.GetHostAddresses(sHostNameOrAddress)
                    If ip.AddressFamily = AddressFamily.InterNetwork Then
                        If bHasBeenSet Then
                            ' second or more entry
                            bHasMultiplicities = True
                            sb.Append(";")
                        Else
                            ' first occurance
                            bHasBeenSet = True
                            ipa = ip
                        End If
                        sb.Append(ip.ToString)
                    End If
                Next
                If bHasBeenSet = False Then
                    ' no ipv4-address entry found
                    RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.NoSuitableIPaddressEntryFoundInDNS, 0, sHostNameOrAddress, sCaller, _
                              "No suitable IP address entry found in DNS for host '" & sHostNameOrAddress & "'", cNetworkError.eOsiLayer4Protocol.TCP))
                    Return (Nothing)
                ElseIf bHasMultiplicities Then
                    ' several entries found - we take the first one
                    RaiseEvent evTcpWarning(Me, "TcpSocket.GetCEP for " & sCaller & ": Multiple IP addresses available for '" & sHostNameOrAddress & "': " & sb.ToString & " - we are using the first one!")
                End If
            Catch ex As Exception
                ' seems to be an invalid host name or IP address
                RaiseEvent evNetworkError(Me, New cNetworkError(cNetworkError.eNetworkError.InvalidHostNameOrIPaddress, 0, sHostNameOrAddress, sCaller, _
                                          "Invalid host name or IP address '" & sHostNameOrAddress & "': " & ex.ToString, cNetworkError.eOsiLayer4Protocol.TCP))
                Return (Nothing)
            End Try
        End If

        ' return success
        Return (New IPEndPoint(ipa, iTcpPort))
    End Function

    Private Function FormatCepDescription(ByVal cep As IPEndPoint, ByRef sErr As String, ByRef sHostName As String) As String
        Return (cep.AddressFamily.ToString & " " & cep.Address.ToString & ":" & cep.Port & If(sErr Is Nothing, "", ": " & sErr) & " (" & sHostName & ")")
    End Function


    ''' <summary>
    ''' Marks the control busy and paints the activity label black until timBlockingTime fires, so a
    ''' disconnected slot is not reused at once.
    ''' </summary>
    Private Sub StartBlockingTime()
        m_bBlockingTime = True
        labLastActivityTime.BackColor = Color.Black
        labLastActivityTime.ForeColor = Color.White
        timBlockingTime.Start()
    End Sub

    ''' <summary>
    ''' Clears everything that describes a single connection. Accept and Connect call it, but Listen
    ''' does not.
    ''' </summary>
    Private Sub InitConnection()
        m_bTcpAccepted = False
        m_i64SndBytes = 0
        m_i64RcvBytes = 0
        m_i64SndPackets = 0
        m_i64RcvPackets = 0
        m_i64FirstByteSent = 0
        m_i64LastByteSent = 0
        m_i64FirstByteReceived = 0
        m_i64LastByteReceived = 0
        m_dtConnectionStart = Nothing
        m_dtLastActivity = Nothing
        m_dtConnectionEnd = Nothing
        m_eDisconnectReason = TCP_DISCONNECT_DETECTION.TDD_nothing
    End Sub

    ''' <summary>
    ''' Drops any partly received AES frame, so the next connection starts with a header. ReDim with
    ''' upper bound -1 yields an empty array.
    ''' </summary>
    Private Sub ResetSocket()
        m_iAesBytesToRead = 0
        ReDim m_abyAesBuf(-1)
        cObjectMgr.DisposeObj(m_sbc)
    End Sub

#End Region ' help functions


#Region "enumerations"

    ''' <summary>
    ''' Every name carries a four-character prefix that StatusHandler strips with Substring(4) to
    ''' build the close text.
    ''' </summary>
    Public Enum TCP_DISCONNECT_DETECTION
        TDD_nothing = 0
        TDD_disconnect_handler    ' detect TCP disconnect with callback.disconnect
        TDD_0_bytes_received      '                               0 byte received
        TDD_error_10053         '                               with WinSockExc 10053
        TDD_error_10054         '                               with WinSockExc 10054
    End Enum

    ''' <summary>
    ''' SentHandler and ReceiveHandler move to TSS_SENT or TSS_RECEIVED only from CONNECTING,
    ''' CONNECTED, ACCEPTED, RECEIVED, SENDING or SENT.
    ''' </summary>
    Public Enum TCP_SOCKET_STATUS
        TSS_IDLE
        TSS_LISTENING
        TSS_ACCEPTED
        TSS_CONNECTING
        TSS_CONNECTED
        TSS_RECEIVED
        TSS_SENDING
        TSS_SENT
        TSS_DISCONNECTING
        TSS_DISCONNECTED_BY_MYSELF          ' socket was acceptedand finally disconnected was normal disconnect
        TSS_DISCONNECTED_BY_REMOTE_HOST     ' socket was acceptedand finally disconnected by remote host
        TSS_ERROR
    End Enum

#End Region ' enumerations

#Region "class cSockBufCep"

    ''' <summary>
    ''' Travels as the async state of every Begin call, and is the object evTcpRequest hands out.
    ''' Cep is the bound endpoint for a listener or accepted connection, and the target endpoint for
    ''' an outgoing one. bTcpSvr tells the endpoint properties which of the two it holds.
    ''' </summary>
    Public Class cSockBufCep
        Inherits cAccVbClass

#Region "class elements"

        Public Socket As Socket
        ''' <summary>
        ''' The bounds 0 To RECEIVE_BUFSIZE give 65537 elements. BeginReceive uses the full
        ''' Buffer.Length.
        ''' </summary>
        Public Buffer(0 To RECEIVE_BUFSIZE) As Byte
        Public Cep As IPEndPoint = New IPEndPoint(0, 0)
        Public bTcpSvr As Boolean = False
        ''' <summary>
        ''' Set by Disconnect and during disposal. Callbacks and handlers read it to tell an own
        ''' disconnect from a remote one and to drop late data.
        ''' </summary>
        Public bDisconnecting As Boolean = False


#End Region ' class elements

#Region "event handler"

        ''' <summary>
        ''' Shuts a connected socket down in both directions before closing it. The buffer and
        ''' endpoint are then released, so any receive that completes later finds no buffer.
        ''' </summary>
        Private Sub Me_evDispose() Handles MyBase.evDispose
            Try
                If Socket IsNot Nothing Then
                    ' disconnect and dispose socket
                    bDisconnecting = True
                    If Socket.Connected Then
                        Socket.Shutdown(SocketShutdown.Both)
                    End If
                    Socket.Close()
                    Socket.Dispose()
                    Socket = Nothing
                    bDisconnecting = False
                End If
                Buffer = Nothing
                Cep = Nothing
            Catch ex As Exception
                AccVb_AppError("SockBufCep.Dispose", ex.ToString)
            End Try
        End Sub


#End Region ' event handler
    End Class

#End Region ' class cSockBufCep


End Class
