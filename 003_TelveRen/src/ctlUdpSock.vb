' A user control that owns one UdpClient and either sends byte arrays to a host and port or
' listens on a local port, showing progress and errors on its labels. Send resolves the target,
' then sends at once when idle, or splits and gathers the bytes into cUdpFragment packets of at
' most Mtu bytes, held in m_qDataSnd and m_ufGather. TrySend is called from Send, after each send
' completion and on each timWork tick; it sends one packet at a time from the queue and sends the
' partly filled gather packet only once the queue is empty. Socket callbacks run off the UI thread
' and pass their results through BeginInvoke to SentHandler, ReceiveHandler and ErrorHandler,
' which update counters and labels and raise the public events. Init must run once first so that a
' window handle exists for that marshalling. Receive calls StopUdp before binding, and StopUdp
' resets the queue, counters and labels.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports AccVbLib
Imports AccVbLib.DateAndTimeLib

Imports AccVbLib.AccVbLib
Imports TelveRen.cNetworkError

Public Class ctlUdpSock

    Inherits AccVbUserControl

    Public Sub New()
        'call designer generated procedure
        InitializeComponent()
    End Sub


#Region "Private fields"

    ''' <summary>
    ''' Set once by Init, shown in labIndex and returned by the index property.
    ''' </summary>
    Private m_lIdx As Integer = 0
    ''' <summary>
    ''' The single current client and endpoint. UdpState is a Structure, so BeginSend and
    ''' BeginReceive each get a boxed copy of it. iep holds the last send destination after
    ''' SendPacket, or the bound local endpoint after Receive.
    ''' </summary>
    Private m_us As UdpState = Nothing
    ''' <summary>
    ''' Fragments ready to go out, in the order they must be sent; TrySend dequeues one per
    ''' completed send.
    ''' </summary>
    Private ReadOnly m_qDataSnd As New Queue(Of cUdpFragment)
    ''' <summary>
    ''' Set just before BeginSend and cleared when SendPacket fails or SendCallback finishes; while
    ''' it is True, TrySend sends nothing and Send queues instead of sending directly.
    ''' </summary>
    Private m_bBusySnd As Boolean = False
    Private m_bListenAfterSend As Boolean = False

    ''' <summary>
    ''' Byte and packet totals and first/last activity ticks (DateTime ticks from Now); a tick value
    ''' of 0 means "not recorded yet". StopUdp resets all of them.
    ''' </summary>
    Private m_i64SndBytes As Long = 0
    Private m_i64RcvBytes As Long = 0
    Private m_i64SndPackets As Long = 0
    Private m_i64RcvPackets As Long = 0
    Private m_i64FirstByteSent As Long = 0
    Private m_i64LastByteSent As Long = 0
    Private m_i64FirstByteReceived As Long = 0
    Private m_i64LastByteReceived As Long = 0
    Private m_dtLastActivity As Date = Nothing

    ' these maximum number of bytes values are not necessarily MTU values
    Private m_iMtu As Integer = 1454
    ''' <summary>
    ''' Largest datagram size actually sent and received so far, shown as "MTU" in the status text.
    ''' </summary>
    Private m_iMtuSnd As Integer = 0
    Private m_iMtuRcv As Integer = 0

    ''' <summary>
    ''' Partly filled fragment that later Send calls to the same endpoint keep appending to until it
    ''' holds exactly Mtu bytes; otherwise TrySend sends it once the queue is empty.
    ''' </summary>
    Private m_ufGather As cUdpFragment = Nothing
    ''' <summary>
    ''' Claim flag that only callers set, through IsBusy; StopUdp clears it, and Receive keeps it
    ''' across its own StopUdp call.
    ''' </summary>
    Private m_bBusy As Boolean = False

    ''' <summary>
    ''' True only while StopUdp is inside UdpClient.Close, so that a receive callback fired by the
    ''' close returns without reporting an error.
    ''' </summary>
    Private m_bClosing As Boolean = False

#End Region

    ''' <summary>
    ''' Raised on the UI thread by ReceiveHandler, before the receive counters are updated.
    ''' </summary>
    Public Event evUdpDataArrival(sender As ctlUdpSock, aby() As Byte)
    ''' <summary>
    ''' Raised on the UI thread by SentHandler with the byte count EndSend returned, before the send
    ''' counters are updated.
    ''' </summary>
    Public Event evUdpSendComplete(sender As ctlUdpSock, iCnt As Integer)
    Public Event evNetworkError(sender As Object, oNetworkError As cNetworkError)

    ''' <summary>
    ''' Handed as the async state to BeginSend and BeginReceive; the callbacks unbox their own copy.
    ''' Changing m_us later does not change a copy already in flight.
    ''' </summary>
    Private Structure UdpState
        Public uc As UdpClient
        Public iep As IPEndPoint
    End Structure

    ''' <summary>
    ''' Signatures used with BeginInvoke to move results from the socket callback threads onto the
    ''' control's UI thread.
    ''' </summary>
    Private Delegate Sub delegateSent(lCnt As Integer, us As UdpState)
    Private Delegate Sub delegateReceiveData(aby() As Byte, us As UdpState)
    Private Delegate Sub delegateError(
            iErrorCode As eNetworkError, 'connection aborted or lost
            sCaller As String,           'Name of of sub where error occurred
            sDescription As String,      'Description
            ex As Exception)             'Exception

    ''' <summary>
    ''' Must run exactly once per instance before Send or Receive, because the callbacks only
    ''' marshal results when IsHandleCreated is True.
    ''' </summary>
    Friend Sub Init(iIndex As Integer)

        ' A Static local in an instance method is kept per instance, so each control can be
        ' initialised once, and a second call is reported and ignored.
        Static st_bCalled As Boolean = False
        If st_bCalled Then
            AccVb_AppError(Me.GetType().Name,
                           "Multiple call of Sub 'Init' is not allowed!")
            Exit Sub
        End If
        st_bCalled = True

        'call the OnLoad method of the base class AccVbUserControl
        'this will call internal initialization activities in the base class
        Me.OnLoad(EventArgs.Empty)
        ' Forces a window handle even if the control is never shown, so BeginInvoke from the
        ' socket callbacks has a target.
        Me.CreateHandle()

        m_lIdx = iIndex
        labIndex.Text = CStr(iIndex) + ":"

        labStatus.Text = ""
    End Sub

#Region "Public Events"
    Public Event evCheckIpAddress(
            sender As ctlUdpSock,      'the UDP socket instance invoking this event
            cep As IPEndPoint,         'Client End Point including the IP address
            ByRef bOk As Boolean       'Return value: False to close the connection
          )

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Plain flag for the parent form; no send or receive path in this control reads it.
    ''' </summary>
    Public Property IsBusy As Boolean
        Get
            Return m_bBusy
        End Get
        Set(value As Boolean)
            m_bBusy = value
        End Set
    End Property

    'Called from the parent form to start sending on this socket
    ' or to enqueue sending data in case sending is currently busy
    Public Function Send(aby() As Byte,
                         sHostNameOrAddress As String,
                         iUdpPort As Integer,
                         Optional bBroadcast As Boolean = False) As Boolean

        ' Send shows no direction arrow until SendPacket actually starts a send.
        labDirection.Text = ""

        'First check if we have a valid destination host name or IP address
        If Len(sHostNameOrAddress) = 0 Then
            ' Len of Nothing is 0, so a Nothing host is rejected here too; each early failure
            ' returns False with red status and queues nothing.
            labStatus.Text = "No target IP address specified!"
            labLastActivityTime.BackColor = Drawing.Color.Red
            Return False
        End If

        Dim ipaHostNameOrAddress As IPAddress = Nothing
        ' A literal address of any family is used as is; only text that does not parse as an
        ' address goes to DNS.
        If Not IPAddress.TryParse(sHostNameOrAddress, ipaHostNameOrAddress) Then
            Try
                Dim bOneSeen As Boolean = False
                Dim bMoreThanOneSeen As Boolean = False
                Dim sList As New Text.StringBuilder
                Dim hostTmp As IPAddress
                ' Only IPv4 (InterNetwork) results count; the first one becomes the target and all
                ' of them are listed in the status. For example, a name resolving to two IPv4
                ' addresses and one IPv6 address sends to the first IPv4 address and lists both.
                For Each hostTmp In Dns.GetHostAddresses(sHostNameOrAddress)
                    If hostTmp.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                        If bOneSeen Then
                            bMoreThanOneSeen = True
                            sList.Append(";")
                        Else
                            bOneSeen = True
                            ipaHostNameOrAddress = hostTmp
                        End If
                        sList.Append(hostTmp.ToString)
                    End If
                Next
                ' A name that resolves only to IPv6 addresses ends up here as well and is
                ' rejected.
                If Not bOneSeen Then
                    labStatus.Text = "No suitable IP address entry found in DNS for host '" + sHostNameOrAddress + "'"
                    labLastActivityTime.BackColor = Drawing.Color.Red
                    Return False
                Else
                    If bMoreThanOneSeen Then
                        labStatus.Text = "Multiple IP addresses available for '" + sHostNameOrAddress +
                                         "': " + sList.ToString + " - we are using the first one!"
                    End If
                End If
            Catch ex As Exception
                labStatus.Text = "Invalid host name or IP address '" + sHostNameOrAddress +
                                    "': " + ex.ToString
                labLastActivityTime.BackColor = Drawing.Color.Red
                Return False
            End Try
        End If

        If ipaHostNameOrAddress Is Nothing Then
            labStatus.Text = "Invalid IP address '" + sHostNameOrAddress + "'"
            labLastActivityTime.BackColor = Drawing.Color.Red
            Return False
        End If

        ' Port 0 is refused for sending, although Receive accepts 0.
        If iUdpPort = 0 Then
            labStatus.Text = "Sending UDP data to port 0 is not allowed!"
            labLastActivityTime.BackColor = Drawing.Color.Red
            Return False
        End If

        If iUdpPort < 0 OrElse iUdpPort > 65535 Then
            labStatus.Text = "UDP port '" + CStr(iUdpPort) + "' is out of range!"
            labLastActivityTime.BackColor = Drawing.Color.Red
            Return False
        End If

        Dim iep As IPEndPoint
        Try
            ' An IPEndPoint constructor failure is caught and reported in the status label instead
            ' of being thrown to the caller.
            iep = New IPEndPoint(ipaHostNameOrAddress, iUdpPort)
        Catch ex As Exception
            labStatus.Text = "Exception at ctlUdpSock.Receive.IPEndPoint(" +
                                (If(Len(sHostNameOrAddress) <> 0, sHostNameOrAddress + ":", "")) +
                                CStr(iUdpPort) + "): " + ex.ToString
            labLastActivityTime.BackColor = Drawing.Color.Red
            Return False
        End Try

        ' Uses one snapshot of Mtu for the whole call, so changing the Mtu property mid-call
        ' cannot mix packet sizes.
        Dim iMtu As Integer = m_iMtu

        'Check if we have enough bytes like maximum segment size ('m_iMtu' bytes) of data for something
        If m_ufGather Is Nothing Then
            ' no gathering of data is in progress
            If m_bBusySnd OrElse m_qDataSnd.Count <> 0 OrElse aby.Length > iMtu Then
                ' either sending is busy or 
                GoTo Enqueue
            End If
            ' Fast path: idle, empty queue and data no larger than Mtu, so the caller's own array
            ' becomes one datagram. Zero-length data also takes this path and is sent as an empty
            ' datagram.
            Dim uf As New cUdpFragment(aby,
                                       iep,
                                       sHostNameOrAddress,
                                       bBroadcast)
            ' Returns without starting timWork, because nothing is waiting in the queue.
            Return SendPacket(uf)
        Else
            ' we are in the process of gathering data and we may be able to copy here
            If m_ufGather.RemoteEndPoint.Port <> iep.Port OrElse
               Not m_ufGather.RemoteEndPoint.Equals(iep) Then
                'Target port and/or  IP address of the currently
                ' gathered packet is different from the recipient
                ' of data being sent here: we need to start a new
                ' UDP packet here
                m_qDataSnd.Enqueue(m_ufGather)
                ' The unfinished gather packet for the other endpoint is queued as it is, so
                ' packets keep their order. The new data then starts its own fragments at Enqueue.
                m_ufGather = Nothing
            Else
                'Both the IP address and IP port values of the recipient
                ' of data being sent are the same as in the packet being
                ' copied to at the moment, so we can copy data here
                Dim iCopy As Integer =
                    Math.Min(aby.Length,
                             iMtu - m_ufGather.Data.Length)
                ' Fills the gather packet only up to Mtu. For example, with Mtu 1454, 92 bytes
                ' already gathered and 2000 new bytes, iCopy = Min(2000, 1362) = 1362. That brings
                ' the packet to 1454 bytes and leaves 638 bytes for Enqueue. The broadcast flag
                ' and host text stay those of the call that opened this fragment.
                m_ufGather.AddData(aby,
                                   iCopy)
                If iCopy < aby.Length Then
                    ' if we had to allocate more bytes for 'm_aby' than 'bytes.Length'
                    'then remove the first 'bytes.length' bytes from 'm_aby'
                    Dim iLen As Integer = aby.Length - iCopy
                    ' Keeps only the bytes that did not fit, as a fresh array, for the splitting
                    ' loop below.
                    Dim byTmp(iLen - 1) As Byte
                    Array.Copy(aby,
                               iCopy,
                               byTmp,
                               0,
                               iLen)
                    aby = byTmp
                Else
                    ' Everything fitted, so the data becomes an empty array and the Enqueue block
                    ' below adds nothing.
                    ReDim aby(-1)
                End If
                ' A full packet is queued and gathering ends, so the next Send to this endpoint
                ' opens a new fragment.
                If m_ufGather.Data.Length = iMtu Then
                    ' gathering is completed: enqueue the filled UDP packet
                    ' 'm_ufGather' is set to Nothing in 'SendPacket()' - see below
                    m_qDataSnd.Enqueue(m_ufGather)
                    m_ufGather = Nothing
                End If
            End If
        End If

' Reached directly when a send is busy, the queue is not empty or the data exceeds Mtu. It is also
' reached after the gather branch above.
Enqueue:
        ' if the gathering process 'm_ufGather' has not completed yet
        '  then we do NOT send data now but start gathering data here
        If m_ufGather Is Nothing AndAlso aby.Length <> 0 Then
            ' No gathering is currently in progress and we have bytes not yet sent
            Dim iOffs As Integer = 0
            ' Splits the data into copies of Mtu bytes. For example, 3000 bytes with Mtu 1454
            ' queue two fragments of 1454 bytes, and the last 92 bytes become the new gather
            ' fragment instead of being queued.
            Do
                Dim iLen As Integer = Math.Min(iMtu,
                                               aby.Length - iOffs)
                Dim byTmp(iLen - 1) As Byte
                Array.Copy(aby,
                           iOffs,
                           byTmp,
                           0,
                           iLen)
                Dim uf As New cUdpFragment(byTmp,
                                                iep,
                                                sHostNameOrAddress,
                                                bBroadcast)
                ' Only the final piece can be shorter than Mtu, so at most one gather fragment is
                ' opened per call.
                If uf.Data.Length < iMtu Then
                    ' the new fragment has not been filled completely
                    '  => use it as the storage for data to be gathered
                    m_ufGather = uf
                    Exit Do
                End If
                m_qDataSnd.Enqueue(uf)
                ' Steps by the full Mtu; this is exact because every piece before the last has Mtu
                ' bytes.
                iOffs += iMtu
            Loop While iOffs < aby.Length
        End If

        ' Keeps TrySend polling so the queue and any gather fragment still drain, even if a
        ' completion finds the busy flag set.
        timWork.Start()

        ' Returns True when a send is already running or one is started now; False only when
        ' SendPacket fails.
        Return TrySend()
    End Function

    ''' <summary>
    ''' Starts one asynchronous datagram send. It reuses the client created by Receive, so sends
    ''' leave from the bound listening port, and it creates a client only if none exists. Returns
    ''' False with red status on a synchronous failure.
    ''' </summary>
    Private Function SendPacket(uf As cUdpFragment) As Boolean

        ' A closed client has no Client socket, so after StopUdp a new unbound client is made for
        ' sending.
        If m_us.uc Is Nothing OrElse m_us.uc.Client Is Nothing Then
            m_us.uc = New UdpClient
        End If
        ' Overwrites the stored endpoint, so RemoteIP, RemotePort and the ErrorHandler unreachable
        ' message then refer to this destination.
        m_us.iep = uf.RemoteEndPoint

        ' The broadcast option is set per packet from the fragment, so one client can alternate
        ' between broadcast and normal targets.
        m_us.uc.EnableBroadcast = uf.bBroadcast

        Try
            ' Set before BeginSend so TrySend cannot start a second send while this one is in
            ' progress.
            m_bBusySnd = True
            If m_i64FirstByteSent = 0 Then
                m_i64FirstByteSent = Now.Ticks
            End If
            m_i64LastByteSent = Now.Ticks
            ' The state argument is a boxed copy of m_us taken now; SendCallback ends the send on
            ' the client in that copy.
            m_us.uc.BeginSend(uf.Data,
                              uf.Data.Length,
                              m_us.iep,
                              AddressOf SendCallback,
                              m_us)
            labLocalAddress.Text = "sorry, I don't know"
            labRemoteAddress.Text = m_us.iep.Address.ToString + ":" + CStr(m_us.iep.Port)
            labDirection.Text = "-->"
            ' Asks the DNS control for a new reverse lookup only when the remote address has
            ' changed.
            If ctlDnsRemote.IPAddress Is Nothing OrElse
               Not ctlDnsRemote.IPAddress.Equals(m_us.iep.Address) Then
                ctlDnsRemote.SetIpAddress(m_us.iep.Address)
            End If
            labLastActivityTime.BackColor = Drawing.Color.Yellow
        Catch ex As SocketException
            If ex.ErrorCode = SocketError.AccessDenied AndAlso uf.sHostname = "255.255.255.255" AndAlso
                    Not m_us.uc.EnableBroadcast Then
                ' Error: You tried to send to a broadcast address, but did not
                '  allow broadcast
                labStatus.Text = "Broadcast is not enabled!"
            Else
                labStatus.Text = "SocketException " + CStr(ex.ErrorCode) +
                                    " at ctlUdpSock.Send.BeginSend(" +
                                    CStr(uf.Data.Length) + " bytes --> " +
                                    uf.sHostname + ":" + CStr(m_us.iep.Port) +
                                    "): " + ex.ToString
            End If
            labLastActivityTime.BackColor = Drawing.Color.Red
            ' Cleared on failure so later Send and TrySend calls are not blocked; the failed
            ' fragment is not retried.
            m_bBusySnd = False
            Return False
        Catch ex As Exception
            labStatus.Text = "Exception at ctlUdpSock.Send.BeginSend(" +
                                CStr(uf.Data.Length) + " bytes --> " +
                                uf.sHostname + ":" + CStr(m_us.iep.Port) +
                                "): " + ex.ToString
            labLastActivityTime.BackColor = Drawing.Color.Red
            m_bBusySnd = False
            Return False
        End Try
        Return True
    End Function

    'Called from the parent form to start listening on a UDP port
    Public Function Receive(iUdpPort As Integer,
                            Optional sHostName As String = Nothing) As Boolean

        ' Closing first also clears the send queue and all counters; the control stays claimed.
        Dim bBusy As Boolean = m_bBusy
        ' StopUdp clears m_bBusy, so the saved value is restored to keep the caller's claim.
        StopUdp()
        m_bBusy = bBusy

        ' Defaults to all local interfaces; a given host string must be a literal IP address,
        ' because no DNS lookup is done here.
        Dim ipaNetworkInterface As IPAddress = IPAddress.Any
        If Len(sHostName) <> 0 Then
            IPAddress.TryParse(sHostName, ipaNetworkInterface)
            ' IPAddress.TryParse sets its output to Nothing on failure, so this check catches
            ' unparsable text.
            If ipaNetworkInterface Is Nothing Then
                labStatus.Text = "Invalid IP address '" + sHostName + "'"
                labLastActivityTime.BackColor = Drawing.Color.Red
                Return False
            End If
        End If

        ' Port 0 is accepted here, which lets the system choose a free local port; LocalPort then
        ' shows which one.
        If iUdpPort < 0 OrElse iUdpPort > 65535 Then
            labStatus.Text = "UDP port '" + CStr(iUdpPort) + "' is out of range!"
            labLastActivityTime.BackColor = Drawing.Color.Red
            Return False
        End If

        Dim iep As IPEndPoint = Nothing
        Try
            iep = New IPEndPoint(ipaNetworkInterface, iUdpPort)
        Catch ex As Exception
            labStatus.Text = "Exception at ctlUdpSock.Receive.IPEndPoint(" +
                                (If(Len(sHostName) <> 0, sHostName + ":", "")) +
                                CStr(iUdpPort) + "): " + ex.ToString
            labLastActivityTime.BackColor = Drawing.Color.Red
            Return False
        End Try
        ' Structure does not need to be initialised
        m_us.iep = iep

        Try
            ' without address reuse (Mono's default), so that a port in use fails with 10048
            m_us.uc = New UdpClient(iep.AddressFamily) With {.ExclusiveAddressUse = True}
            ' Binding with ExclusiveAddressUse set makes a port already held by another socket
            ' fail with AddressAlreadyInUse instead of being shared.
            m_us.uc.Client.Bind(iep)
        Catch ex As SocketException
            Select Case ex.ErrorCode
                Case SocketError.AddressAlreadyInUse
                    ' already used (from 'netstat -a' - port is already used by another program)
                    labStatus.Text = If(Len(sHostName) <> 0, "UDP " + sHostName + ":", "UDP port ") +
                                        CStr(iUdpPort) + " is already in use. Only one usage of each socket address (protocol/network address/port) is normally permitted!"
                Case Else
                    labStatus.Text = "SocketException " + CStr(ex.ErrorCode) +
                                        " at ctlUdpSock.Receive.UdpClient(" +
                                        (If(Len(sHostName) <> 0, sHostName + ":", "")) +
                                        CStr(iUdpPort) + "): " + ex.ToString
            End Select
            labLastActivityTime.BackColor = Drawing.Color.Red
            Return False
        Catch ex As Exception
            labStatus.Text = "Exception at ctlUdpSock.Receive.UdpClient(" +
                                (If(Len(sHostName) <> 0, sHostName + ":", "")) +
                                CStr(iUdpPort) + "): " + ex.ToString
            labLastActivityTime.BackColor = Drawing.Color.Red
            Return False
        End Try

        Try
            ' Starts the receive loop; ReceiveCallback re-arms it after each datagram using the
            ' state copy passed here.
            m_us.uc.BeginReceive(AddressOf ReceiveCallback, m_us)
        Catch ex As SocketException
            Select Case ex.ErrorCode
                Case Else
                    labStatus.Text = "SocketException " + CStr(ex.ErrorCode) +
                                        " at ctlUdpSock.Receive.BeginReceive(" +
                                        (If(Len(sHostName) <> 0, sHostName + ":", "")) +
                                        CStr(iUdpPort) + "): " + ex.ToString
            End Select
            labLastActivityTime.BackColor = Drawing.Color.Red
            Return False
        Catch ex As Exception
            labStatus.Text = "Exception at ctlUdpSock.Receive.BeginReceive" +
                                (If(Len(sHostName) <> 0, sHostName + ":", "")) +
                                CStr(iUdpPort) + "): " + ex.ToString
            labLastActivityTime.BackColor = Drawing.Color.Red
            Return False
        End Try

        ' Cyan means listening; yellow, lime and red later show activity, idle after activity, and
        ' error.
        labDirection.Text = "<--"
        labLocalAddress.Text = iep.ToString
        m_dtLastActivity = Now
        labLastActivityTime.Text = DAT_DateTimeToDisplayFormat(m_dtLastActivity)
        labStatus.Text = "Waiting for incoming data on UDP port " +
                             CStr(iep.Port) + " ..."
        labLastActivityTime.BackColor = Drawing.Color.Cyan
        Return True

    End Function

    'close any existing UDP socket connection
    Public Function StopUdp() As Boolean

        ' Pending and gathered data are dropped, not sent, and all statistics start again from
        ' zero.
        m_qDataSnd.Clear()
        m_ufGather = Nothing
        timWork.Stop()
        m_i64SndBytes = 0
        m_i64RcvBytes = 0
        m_i64SndPackets = 0
        m_i64RcvPackets = 0
        m_i64FirstByteSent = 0
        m_i64LastByteSent = 0
        m_i64FirstByteReceived = 0
        m_i64LastByteReceived = 0
        m_iMtuSnd = 0
        m_iMtuRcv = 0
        m_bBusySnd = False
        m_bBusy = False
        labDirection.Text = ""
        labStatus.Text = "socket closed"
        labLocalAddress.Text = ""
        labRemoteAddress.Text = ""
        labLastActivityTime.BackColor = SystemColors.Control
        ' Returns False when no client was ever created; after a close m_us.uc still holds the
        ' closed client, so later calls return True.
        If m_us.uc Is Nothing Then
            Return False
        End If
        ' The flag is held only during Close, so a receive callback that runs during the close
        ' sees it and exits quietly.
        m_bClosing = True
        m_us.uc.Close()
        m_bClosing = False
        Return True
    End Function
#End Region

#Region "Public Properties"

    Public Property Mtu As Integer
        Get
            Return m_iMtu
        End Get
        Set(value As Integer)
            ' Values below 1 are raised to 1; for example, setting 0 or -5 stores 1. The new size
            ' applies from the next Send call.
            m_iMtu = Math.Max(1, value)
        End Set
    End Property

    ''' <summary>
    ''' Both values come from the child DNS control, which Send and ReceiveHandler give the latest
    ''' remote address.
    ''' </summary>
    Public ReadOnly Property RemoteHostName As String
        Get
            Return ctlDnsRemote.GetHostName
        End Get
    End Property
    Public ReadOnly Property RemoteHostNameStatus As ctlDnsHostName.GETHOSTNAMESTAT
        Get
            Return ctlDnsRemote.GetHostNameStatus
        End Get
    End Property

    Public ReadOnly Property index As Integer
        Get
            Return m_lIdx
        End Get
    End Property

    ''' <summary>
    ''' After Receive this is the bound local endpoint, not a sender; after a send it is the last
    ''' destination. "?" and 0 mean no endpoint yet.
    ''' </summary>
    Public ReadOnly Property RemoteIP As String
        Get
            Dim iep As IPEndPoint = m_us.iep
            If iep IsNot Nothing Then
                Return iep.Address.ToString
            End If
            Return "?"
        End Get
    End Property

    Public ReadOnly Property RemotePort As Integer
        Get
            Dim iep As IPEndPoint = m_us.iep
            If iep IsNot Nothing Then
                Return iep.Port
            End If
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Reads the socket's actual local endpoint, so an ephemeral port chosen by the system is
    ''' shown. The null-conditionals give "?" or 0 when there is no client or socket.
    ''' </summary>
    Public ReadOnly Property LocalIP As String
        Get
            Dim iep As IPEndPoint = DirectCast(m_us.uc?.Client?.LocalEndPoint, IPEndPoint)
            If iep IsNot Nothing Then
                Return iep.Address.ToString
            End If
            Return "?"
        End Get
    End Property

    Public ReadOnly Property LocalPort As Integer
        Get
            Dim iep As IPEndPoint = DirectCast(m_us.uc?.Client?.LocalEndPoint, IPEndPoint)
            If iep IsNot Nothing Then
                Return iep.Port
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property LastActivityTime As Date
        Get
            Return m_dtLastActivity
        End Get
    End Property

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Runs on a thread-pool thread; it finishes the send and passes the result or the exception to
    ''' the UI thread.
    ''' </summary>
    Private Sub SendCallback(ar As IAsyncResult)
        Dim so As UdpState = DirectCast(ar.AsyncState, UdpState)
        Dim uc As UdpClient = so.uc
        Dim i As Integer = 0
        Try
            ' EndSend returns the byte count, and send errors such as an unreachable network are
            ' raised at this point.
            i = uc.EndSend(ar)
            If IsHandleCreated Then
                ' If no handle exists the completion is dropped, so SentHandler does not run and
                ' TrySend is not called from here.
                BeginInvoke(New delegateSent(AddressOf SentHandler), i, so)
            End If
        Catch ex As Exception
            If IsHandleCreated Then
                BeginInvoke(New delegateError(AddressOf ErrorHandler),
                            eNetworkError.SocketException,
                            "UdpSock.SendCallback", "", ex)
            End If
        End Try
        ' Cleared after the handler has been queued, so the UI-thread TrySend or the next timWork
        ' tick can start the next packet.
        m_bBusySnd = False
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread for each datagram or receive failure, then re-arms the receive
    ''' so listening continues.
    ''' </summary>
    Private Sub ReceiveCallback(ar As IAsyncResult)
        ' Closing a client with a pending receive completes that receive, and during StopUdp this
        ' path must stay silent.
        If m_bClosing Then
            Return
        End If
        Dim us As UdpState = DirectCast(ar.AsyncState, UdpState)
        Dim uc As UdpClient = us.uc
        ' Callbacks from a client that Receive has since replaced, or that has lost its socket,
        ' are dropped so two loops never run at once.
        If uc Is Nothing OrElse uc.Client Is Nothing OrElse uc IsNot m_us.uc Then
            Return
        End If
        ' Recorded before EndReceive, so a failed first receive still sets the first-received
        ' time.
        If m_i64FirstByteReceived = 0 Then
            m_i64FirstByteReceived = Now.Ticks
        End If
        Dim aby As Byte() = Nothing
        Try
            ' EndReceive writes the sender's endpoint into us.iep. This is the local copy passed
            ' to ReceiveHandler and to the next BeginReceive, not m_us.
            aby = uc.EndReceive(ar, us.iep)
        Catch ex As Exception
            ' e.g. a port unreachable reply to an earlier send (10054): reported, and the loop goes
            ' on; a client closed meanwhile (StopUdp) reports nothing
            If Not m_bClosing AndAlso uc.Client IsNot Nothing AndAlso IsHandleCreated Then
                BeginInvoke(New delegateError(AddressOf ErrorHandler),
                            eNetworkError.SocketException,
                            "UdpSock.ReceiveCallback", "", ex)
            End If
        End Try
        ' A failed receive leaves aby as Nothing, so no data event is raised for it.
        If aby IsNot Nothing Then
            m_i64LastByteReceived = Now.Ticks
            If IsHandleCreated Then
                Me.BeginInvoke(New delegateReceiveData(AddressOf ReceiveHandler), aby, us)
            End If
        End If
        ' Re-arms the receive on the same client, passing the sender endpoint along. The loop
        ' continues until the client is closed (also while this callback runs) or replaced.
        Try
            ' An exception from re-arming is swallowed only while closing or after the socket is
            ' gone.
            us.uc.BeginReceive(AddressOf ReceiveCallback, us)
        Catch ex As Exception When m_bClosing OrElse uc.Client Is Nothing
        End Try
    End Sub

#Region "Public event handler methods"

    ''' <summary>
    ''' UI-thread continuation of a finished send: it reports the send, updates statistics and then
    ''' tries to send the next packet.
    ''' </summary>
    Private Sub SentHandler(iCnt As Integer, us As UdpState)
        RaiseEvent evUdpSendComplete(Me, iCnt)

        m_i64SndPackets += 1 ' ok, this may happen in another thread like this => still no problem
        ' A zero-byte send is counted as a packet but leaves the byte total and the maximum size
        ' unchanged.
        If iCnt <> 0 Then
            m_i64SndBytes += iCnt
            m_iMtuSnd = Math.Max(m_iMtuSnd, iCnt)
            If m_bListenAfterSend Then
            End If
        End If

        ' The queue length is shown only while fragments are still waiting; the gather fragment is
        ' not included in the count.
        labStatus.Text = CStr(m_i64SndBytes) + " bytes sent in " +
                             CStr(m_i64SndPackets) + " packets, MTU: " +
                             CStr(m_iMtuSnd) + " bytes" +
                             If(m_qDataSnd.Count = 0, "",
                                ", SendQueue: " + CStr(m_qDataSnd.Count) +
                                " packets")

        ' TrySend also returns True when nothing is left to send, so the time is refreshed then
        ' too.
        If TrySend() Then
            ' activity is reported only in case a packet is really sent out
            m_dtLastActivity = Now
            labLastActivityTime.Text = DAT_DateTimeToDisplayFormat(m_dtLastActivity)
            labLastActivityTime.BackColor = Drawing.Color.Yellow
            timResetActivity.Start()
        End If
    End Sub

    ''' <summary>
    ''' UI-thread continuation of one received datagram, carrying its data and the sender endpoint
    ''' from EndReceive.
    ''' </summary>
    Private Sub ReceiveHandler(aby() As Byte, us As UdpState)
        RaiseEvent evUdpDataArrival(Me, aby)

        ' Empty datagrams count as packets, but only non-empty ones change the byte total and the
        ' maximum size.
        m_i64RcvPackets += 1
        If aby.Length <> 0 Then
            m_i64RcvBytes += aby.Length
            m_iMtuRcv = Math.Max(m_iMtuRcv, aby.Length)
        End If

        ' Shows the sender of this datagram, which can differ from packet to packet on a listening
        ' socket.
        labRemoteAddress.Text = us.iep.ToString
        labStatus.Text = CStr(m_i64RcvBytes) + " bytes received in " +
                             CStr(m_i64RcvPackets) + " packets, MTU: " +
                             CStr(m_iMtuRcv) + " bytes"
        m_dtLastActivity = Now
        labLastActivityTime.Text = DAT_DateTimeToDisplayFormat(m_dtLastActivity)
        labLastActivityTime.BackColor = Drawing.Color.Yellow
        timResetActivity.Start()

        ' Starts a reverse lookup only when the sender differs from the last address given to the
        ' DNS control.
        If ctlDnsRemote.IPAddress Is Nothing OrElse
           Not ctlDnsRemote.IPAddress.Equals(us.iep.Address) Then
            ctlDnsRemote.SetIpAddress(us.iep.Address)
        End If

    End Sub

    ''' <summary>
    ''' UI-thread continuation of a socket failure: it builds a readable description, turns the
    ''' status red and raises evNetworkError.
    ''' </summary>
    Private Sub ErrorHandler(iErrorCode As eNetworkError, 'connection aborted or lost
                             sCaller As String,           'Name of of sub where error occurred
                             sDescription As String,      'Description
                             ex As Exception)             'Exception
        ' A callback queued before disposal can still arrive afterwards, and it must not touch the
        ' disposed labels.
        If IsDisposed Then
            Return
        End If
        Dim iSocketExceptionErrorCode As Integer = 0
        Dim sSocketExceptionErrorString As String = ""
        If ex IsNot Nothing Then
            If Len(sDescription) <> 0 Then
                sDescription += " - "
            End If
            Dim sExceptionTypeName As String = ex.GetType.Name
            ' Matches on the exact type name, so only an exception whose type is named
            ' SocketException gets the error-code details.
            Select Case sExceptionTypeName
                Case "SocketException"
                    Dim se As SocketException = DirectCast(ex, SocketException)
                    iErrorCode = eNetworkError.SocketException
                    iSocketExceptionErrorCode = se.ErrorCode
                    sDescription += "Error " + CStr(se.ErrorCode) + ": "
                    Select Case se.ErrorCode
                        ' Uses m_us.iep, which holds the last send destination or the bound
                        ' endpoint, not necessarily the endpoint that failed.
                        Case SocketError.NetworkUnreachable
                            sSocketExceptionErrorString = m_us.iep.Address.ToString
                            sDescription += "Network '" + sSocketExceptionErrorString + "' is unreachable!"
                        Case Else
                            sSocketExceptionErrorString = se.Message
                            sDescription += sSocketExceptionErrorString
                    End Select
                Case Else
                    sDescription += ex.ToString
            End Select
        End If
        labStatus.Text = sDescription
        labLastActivityTime.BackColor = Drawing.Color.Red
        ' The error code and text passed on are 0 and empty unless the exception was a
        ' SocketException.
        RaiseEvent evNetworkError(Me,
                                  New cNetworkError(
                                  iErrorCode,
                                  iSocketExceptionErrorCode,
                                  sSocketExceptionErrorString,
                                  sCaller,
                                  sDescription,
                                  eOsiLayer4Protocol.UDP,
                                  eOsiLayer3Protocol.IP))
    End Sub

    ''' <summary>
    ''' Clicking either the status or the time label opens a status window with the addresses,
    ''' totals and first/last byte times.
    ''' </summary>
    Private Sub labStatus_Click(sender As Object, e As EventArgs) Handles labLastActivityTime.Click, labStatus.Click
        Dim sb As New Text.StringBuilder
        sb.AppendLine("UDP/IP connection on " & System.Environment.MachineName &
                      " at " & Now.ToString("dd.MM.yyyy HH:mm:ss"))
        sb.AppendLine("  " & labLocalAddress.Text & " " & labDirection.Text &
                      " " & ctlDnsRemote.GetHostName & "@" & labRemoteAddress.Text)
        sb.AppendLine(labStatus.Text)
        sb.AppendLine()
        sb.AppendLine(m_i64SndBytes.ToString.PadLeft(10) & " bytes sent in  " &
                      m_i64SndPackets.ToString.PadLeft(8) & " packets")
        sb.AppendLine(m_i64RcvBytes.ToString.PadLeft(10) & " bytes received " &
                      m_i64RcvPackets.ToString.PadLeft(8) & " packets")
        ' Times still at 0 were never recorded and are left out of the report.
        If m_i64FirstByteSent <> 0 Then
            sb.AppendLine("  First byte sent:     " &
                          DAT_i64ToDateTime(m_i64FirstByteSent).ToString("HH:mm:ss.fff"))
        End If
        If m_i64FirstByteReceived <> 0 Then
            sb.AppendLine("  First byte received: " &
                          DAT_i64ToDateTime(m_i64FirstByteReceived).ToString("HH:mm:ss.fff"))
        End If
        If m_i64LastByteSent <> 0 Then
            sb.AppendLine("  Last byte sent:      " &
                          DAT_i64ToDateTime(m_i64LastByteSent).ToString("HH:mm:ss.fff"))
        End If
        If m_i64LastByteReceived <> 0 Then
            sb.AppendLine("  Last byte received:  " &
                          DAT_i64ToDateTime(m_i64LastByteReceived).ToString("HH:mm:ss.fff"))
        End If
        sb.AppendLine()
        ' Drops the first four characters of the DNS status enum name before showing it.
        sb.AppendLine("Status of DNS query: " & RemoteHostNameStatus.ToString.Substring(4))
        AccVb_TextDisplay(sb.ToString,
                          "UDP/IP socket status",
                          10, -36, 640, 240, True, 0D).rtb.Font = New Drawing.Font(Drawing.FontFamily.GenericMonospace, 10)
    End Sub

    ''' <summary>
    ''' Retries sending on each tick while data is waiting; TrySend stops the timer once nothing is
    ''' queued.
    ''' </summary>
    Private Sub timWork_Tick(sender As Object, e As EventArgs) Handles timWork.Tick
        TrySend()
    End Sub

    Private Sub timResetActivity_Tick(sender As Object, e As EventArgs) Handles timResetActivity.Tick
        timResetActivity.Stop()
        ' Only the yellow activity colour turns lime after the delay; red errors and cyan
        ' listening stay as they are.
        If labLastActivityTime.BackColor = Drawing.Color.Yellow Then
            labLastActivityTime.BackColor = Drawing.Color.Lime
        End If
    End Sub

#End Region

#Region "Private method for sending data"

    ' returns 'True' if a UDP packet is sent out
    Private Function TrySend() As Boolean
        ' Returns True without sending while a send is running; the completion or a later tick
        ' will call this again.
        If m_bBusySnd Then
            Return True
        End If
        ' The timer is no longer needed once the queue is empty; at most the gather fragment can
        ' remain.
        If m_qDataSnd.Count = 0 Then
            timWork.Stop()
            If m_ufGather Is Nothing Then
                Return True
            Else
                ' The partly filled packet goes out as it is once everything before it has been
                ' sent, and gathering ends. For example, a 92-byte remainder is sent as a 92-byte
                ' datagram.
                Dim bOk As Boolean = SendPacket(m_ufGather)
                m_ufGather = Nothing
                Return bOk
            End If
        End If
        ' Queued fragments always go out before the gather fragment, so the order of bytes per
        ' call is kept.
        Dim uf As cUdpFragment = m_qDataSnd.Dequeue
        Return SendPacket(uf)
    End Function

    ''' <summary>
    ''' One datagram to be sent: its bytes plus the destination, the host text used in messages and
    ''' the broadcast flag to set on the client.
    ''' </summary>
    Private Class cUdpFragment

        Private m_aby() As Byte
        Private ReadOnly m_iep As IPEndPoint
        Private ReadOnly m_sHostname As String
        Private ReadOnly m_bBroadcast As Boolean

        Public Sub New(aby() As Byte,
                       iep As IPEndPoint,
                       sHostname As String,
                       bBroadcast As Boolean)
            ' Keeps the given array reference. On the fast path that is the caller's own array;
            ' gathered and split fragments hold copies.
            m_aby = aby
            m_iep = iep
            m_sHostname = sHostname
            m_bBroadcast = bBroadcast
        End Sub

        Public ReadOnly Property Data() As Byte()
            Get
                Return m_aby
            End Get
        End Property

        Public ReadOnly Property RemoteEndPoint As IPEndPoint
            Get
                Return m_iep
            End Get
        End Property

        Public ReadOnly Property sHostname As String
            Get
                Return m_sHostname
            End Get
        End Property

        Public ReadOnly Property bBroadcast As Boolean
            Get
                Return m_bBroadcast
            End Get
        End Property

        ''' <summary>
        ''' Appends the first iBytesToCopy bytes of aby; Send passes at most the space left before
        ''' Mtu.
        ''' </summary>
        Public Sub AddData(aby() As Byte,
                           iBytesToCopy As Integer)
            Dim iOffs As Integer = m_aby.Length
            ' ReDim Preserve makes a larger array and copies the existing bytes; with iBytesToCopy
            ' 0 the size stays the same.
            ReDim Preserve m_aby(iOffs + iBytesToCopy - 1)
            Array.Copy(aby,
                       0,
                       m_aby,
                       iOffs,
                       iBytesToCopy)
        End Sub

    End Class

#End Region

#End Region

End Class
