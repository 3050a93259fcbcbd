Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Xunit

''' <summary>
''' The socket jobs of TelveRen on 127.0.0.1, each from its public call: the TCP pool and its window,
''' the UDP pool and its window, ping, DNS names, the owner of a busy port and the error records.
''' </summary>
Public Class SocketJobsTests

    Private Const cnstPool As Integer = 8           ' as RcpTests: TcpMgr is one for all tests

    ' what one pooled TCP slot received, how it was closed and how many errors it had
    Private Class cSlotLog
        Public WithEvents oTcp As ctlTcpRcp
        Public lstIn As New List(Of Byte)
        Public sClosed As String = Nothing
        Public iErr As Integer = 0
        Private Sub oTcp_evNetworkError(Sender As Object, oNetworkError As cNetworkError) Handles oTcp.evNetworkError
            oNetworkError.ThisErrorWasHandledBy(Me)
            iErr += 1
        End Sub
        Private Sub oTcp_evTcpReceive(Sender As ctlTcpRcp, ByRef aby() As Byte, ByRef oRcp As IRcp) Handles oTcp.evTcpReceive
            lstIn.AddRange(aby)
        End Sub
        Private Sub oTcp_evTcpClosed(Sender As ctlTcpRcp) Handles oTcp.evTcpClosed
            sClosed = Sender.CloseInfo
        End Sub
        Public Function sIn() As String
            Return Text.Encoding.GetEncoding(1252).GetString(lstIn.ToArray)
        End Function
    End Class

    ' a protocol module as the program's modules join the pool (cRcpBase.TcpConnect)
    Private Class cErrMod
        Inherits cRcpBase
        Public loErr As New List(Of cNetworkError)
        Public sClosed As String = Nothing
        Public Sub New()
            MyBase.New("Test", "TEST_ERR", True)
        End Sub
        Public Function Connect(sIpAddress As String, sTcpPort As String) As Boolean
            Return TcpConnect(sIpAddress, sTcpPort, Nothing, True)
        End Function
        Private Sub Me_evNetworkError(Sender As Object, oNetworkError As cNetworkError) Handles MyBase.evNetworkError
            oNetworkError.ThisErrorWasHandledBy(Me)
            loErr.Add(oNetworkError)
        End Sub
        Private Sub Me_evTcpClosed() Handles MyBase.evTcpClosed
            sClosed = Tcp.CloseInfo
        End Sub
    End Class

    ' TcpMgr serves all tests, and a slot stays blocked for 2 s after its close: waits until iFree slots are free
    Private Shared Sub InitPool(ByVal iFree As Integer)
        TcpMgr.Init(Nothing, cnstPool)
        Dim miBusy As MethodInfo = GetType(ctlTcpRcp).GetMethod("IsBusy", BindingFlags.NonPublic Or BindingFlags.Instance)
        UiThread.WaitFor(Function() TcpMgr.TcpList.Where(Function(t) Not CBool(miBusy.Invoke(t, Nothing))).Count >= iFree, 3000)
    End Sub

    ' a click on ctl with the mouse button eButton (Click, then MouseClick)
    Private Shared Sub Click(ByVal ctl As Control, ByVal eButton As MouseButtons)
        Dim f As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        GetType(Control).GetMethod("OnClick", f).Invoke(ctl, {EventArgs.Empty})
        GetType(Control).GetMethod("OnMouseClick", f).Invoke(ctl, {New MouseEventArgs(eButton, 1, 5, 5, 0)})
    End Sub

    ' the text window of that title which opened last; closed after reading
    Private Shared Function TextWindow(ByVal sTitle As String) As String
        Dim frm As AccVbLib.frmTextDisplay = Application.OpenForms.OfType(Of AccVbLib.frmTextDisplay).LastOrDefault(Function(f) f.Text = sTitle)
        If frm Is Nothing Then Return Nothing
        TextWindow = frm.rtb.Text
        frm.Close()
    End Function

    ' the control of that name in a row (bDeep: also in the row's socket control)
    Private Shared Function Child(ByVal ctl As Control, ByVal sName As String, Optional ByVal bDeep As Boolean = True) As Control
        Return ctl.Controls.Find(sName, bDeep)(0)
    End Function

    ''' <summary>
    ''' Job 1: Listen without an address, Connect, text and bytes both ways, the alive answer of the slot,
    ''' and Disconnect by the client, then by the server.
    ''' </summary>
    <Fact>
    Public Sub TcpPoolCarriesDataAnswersAliveAndDisconnects()
        UiThread.Run(
            Sub()
                InitPool(5)
                Dim sPort As String = cChildProgram.FreePort()
                Dim oListen As ctlTcpRcp = TcpMgr.Listen(sPort)
                Assert.NotNull(oListen)
                Try
                    For Each bClientCloses As Boolean In {True, False}
                        Dim oClnt As New cSlotLog, oSvr As New cSlotLog
                        Dim hAccepted As frmTcpMgr.evTcpAcceptedEventHandler = Sub(o) oSvr.oTcp = o
                        AddHandler TcpMgr.evTcpAccepted, hAccepted
                        oClnt.oTcp = TcpMgr.Connect(Nothing, "127.0.0.1", sPort)
                        Assert.True(UiThread.WaitFor(Function() oSvr.oTcp IsNot Nothing AndAlso oClnt.oTcp.IsConnected))
                        RemoveHandler TcpMgr.evTcpAccepted, hAccepted
                        Assert.True(oClnt.oTcp.Send("from client" & vbCrLf) AndAlso oClnt.oTcp.Send(New Byte() {0, 1, 255, 13, 10}))
                        Assert.True(oSvr.oTcp.Send("from server" & vbCrLf) AndAlso oSvr.oTcp.Send(New Byte() {2, 254}))
                        Assert.True(UiThread.WaitFor(Function() oSvr.lstIn.Count = 18 AndAlso oClnt.lstIn.Count = 15))
                        Assert.Equal("from client" & vbCrLf & ChrW(0) & ChrW(1) & "ÿ" & vbCrLf, oSvr.sIn)
                        Assert.Equal("from server" & vbCrLf & ChrW(2) & "þ", oClnt.sIn)
                        oClnt.oTcp.Send("cmd=alive" & vbCrLf)
                        Assert.True(UiThread.WaitFor(Function() oClnt.sIn.EndsWith("rsp=alive OK" & vbCrLf)))
                        Dim oCloser As cSlotLog = If(bClientCloses, oClnt, oSvr), oPeer As cSlotLog = If(bClientCloses, oSvr, oClnt)
                        oCloser.oTcp.Disconnect()
                        Assert.True(UiThread.WaitFor(Function() oPeer.sClosed IsNot Nothing AndAlso oCloser.sClosed IsNot Nothing))
                        Assert.StartsWith("from remote host", oPeer.sClosed)
                        Assert.StartsWith("from myself", oCloser.sClosed)
                        Assert.False(UiThread.WaitFor(Function() oCloser.iErr + oPeer.iErr > 0, 300))
                        oClnt.oTcp = Nothing : oSvr.oTcp = Nothing
                    Next
                Finally
                    oListen.Disconnect()
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Job 1, window: shown while a connection lives, each row shows status, addresses, DNS name and
    ''' activity; a left click on the status shows the details, the right-click menu shows them, toggles
    ''' logging and disconnects.
    ''' </summary>
    <Fact>
    Public Sub TcpManagerWindowRowsAndMenu()
        UiThread.Run(
            Sub()
                InitPool(3)
                Dim sPort As String = cChildProgram.FreePort()
                Dim oListen As ctlTcpRcp = TcpMgr.Listen(sPort, "127.0.0.1")
                Dim oClnt As New cSlotLog
                oClnt.oTcp = TcpMgr.Connect(Nothing, "127.0.0.1", sPort)
                Try
                    Assert.True(UiThread.WaitFor(Function() oClnt.oTcp.IsConnected AndAlso oClnt.oTcp.RemoteHost <> ""))
                    TcpMgr.Show()
                    Assert.True(oClnt.oTcp.Send("row"))
                    Assert.True(UiThread.WaitFor(Function() oClnt.oTcp.Status.StartsWith("Send OK")))
                    Dim ctlRow As ctlTcpRcp = oClnt.oTcp
                    Assert.Equal("127.0.0.1:" & sPort, Child(ctlRow, "labRemoteAddress").Text)
                    Assert.Equal("localhost", Child(ctlRow, "ctlDnsRemote").Controls(0).Text)
                    Assert.True(Now - ctlRow.LastActivityTime < TimeSpan.FromSeconds(5))
                    Assert.NotEqual("", Child(ctlRow, "labLastActivityTime").Text)
                    Dim labStatus As Control = Child(ctlRow, "labStatus", False)
                    Click(labStatus, MouseButtons.Left)
                    Dim sTitle As String = "RCP status for TCP[" & ctlRow.index & "]"
                    Assert.Contains("bytes sent", TextWindow(sTitle))
                    Dim oMenu As AccVbLib.frmPopupMenu
                    For Each iItem As Integer In {0, 1, 2}
                        Click(labStatus, MouseButtons.Right)
                        oMenu = Application.OpenForms.OfType(Of AccVbLib.frmPopupMenu).Last
                        Click(oMenu.Controls(1 + iItem), MouseButtons.Left)
                        If iItem = 0 Then Assert.Contains("Logging:       True", TextWindow(sTitle))
                        If iItem = 1 Then Assert.False(ctlRow.Logging)
                    Next
                    Assert.True(UiThread.WaitFor(Function() oClnt.sClosed IsNot Nothing))
                    Assert.Equal("user via popup menu in TCP manager", ctlRow.CloseReason)
                Finally
                    oClnt.oTcp = Nothing
                    oListen.Disconnect()
                    TcpMgr.Hide()
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Job 2: UdpMgr.Connect hands out free controls, a listening one stays claimed; a short and a long
    ''' message (split into datagrams) arrive whole; the receiving row and its status window.
    ''' </summary>
    <Fact>
    Public Sub UdpPoolSendsShortAndLongMessages()
        UiThread.Run(
            Sub()
                UdpMgr.Init(Nothing, 3)
                Dim oFree As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
                Dim iPort As Integer = CType(oFree.Client.LocalEndPoint, IPEndPoint).Port
                oFree.Close()
                Dim oA As ctlUdpSock = UdpMgr.Connect("127.0.0.1", CStr(iPort))
                Dim oB As ctlUdpSock = UdpMgr.Connect("127.0.0.1", CStr(iPort))
                Assert.True(oB.Receive(iPort, "127.0.0.1"))
                Dim oC As ctlUdpSock = UdpMgr.Connect("127.0.0.1", CStr(iPort))
                Dim loIn As New List(Of Byte())
                Dim hIn As ctlUdpSock.evUdpDataArrivalEventHandler = Sub(o, aby) loIn.Add(aby)
                AddHandler oB.evUdpDataArrival, hIn
                Try
                    Assert.NotSame(oB, oC)
                    Dim abyShort As Byte() = Text.Encoding.ASCII.GetBytes("short one")
                    Dim abyLong As Byte() = Enumerable.Range(0, 4000).Select(Function(i) CByte(i Mod 251)).ToArray
                    Assert.True(oA.Send(abyShort, "127.0.0.1", iPort))
                    Assert.True(oA.Send(abyLong, "127.0.0.1", iPort))
                    Assert.True(UiThread.WaitFor(Function() loIn.Sum(Function(a) a.Length) = 4009))
                    Assert.Equal(abyShort.Concat(abyLong), loIn.SelectMany(Function(a) a))
                    Assert.Equal(1454, loIn.Max(Function(a) a.Length))
                    UdpMgr.Show()
                    Assert.Equal("4009 bytes received in " & loIn.Count & " packets, MTU: 1454 bytes", Child(oB, "labStatus").Text)
                    Assert.Equal("127.0.0.1:" & oA.LocalPort, Child(oB, "labRemoteAddress").Text)
                    Assert.True(UiThread.WaitFor(Function() oB.RemoteHostName = "localhost"))
                    Click(Child(oB, "labStatus"), MouseButtons.Left)
                    Assert.Contains("4009 bytes received", TextWindow("UDP/IP socket status"))
                    ' stopped right after the send of 1504 bytes: the last 50, still gathered, do not follow
                    Assert.True(oA.Send(New Byte(1503) {}, "127.0.0.1", iPort))
                    oA.StopUdp()
                    Assert.False(UiThread.WaitFor(Function() loIn.Last.Length = 50, 1000))
                Finally
                    RemoveHandler oB.evUdpDataArrival, hIn
                    For Each o As ctlUdpSock In {oA, oB, oC}
                        o?.StopUdp()
                    Next
                    UdpMgr.Hide()
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Job 2: Receive on a port that another row receives on fails with the row's "already in use" text.
    ''' </summary>
    <Fact>
    Public Sub UdpReceiveOnAPortInUseFails()
        UiThread.Run(
            Sub()
                UdpMgr.Init(Nothing, 3)
                Dim oA As ctlUdpSock = UdpMgr.Connect("127.0.0.1", "0")
                Dim oB As ctlUdpSock = UdpMgr.Connect("127.0.0.1", "0")
                Try
                    Assert.True(oA.Receive(0, "127.0.0.1"))
                    Assert.False(oB.Receive(oA.LocalPort, "127.0.0.1"))
                    Assert.Equal("UDP 127.0.0.1:" & oA.LocalPort & " is already in use. Only one usage of each socket address (protocol/network address/port) is normally permitted!", Child(oB, "labStatus").Text)
                Finally
                    oA.StopUdp()
                    oB.StopUdp()
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Job 2: a row told to receive again and again while datagrams keep arriving (each Receive closes
    ''' the client whose receive may be completing just then) goes on, and still receives.
    ''' </summary>
    <Fact>
    Public Sub UdpReceiveAgainWhileDataArrives()
        UiThread.Run(
            Sub()
                UdpMgr.Init(Nothing, 3)
                Dim oB As ctlUdpSock = UdpMgr.Connect("127.0.0.1", "0")
                Dim iIn As Integer = 0, bStop As Boolean = False
                Dim hIn As ctlUdpSock.evUdpDataArrivalEventHandler = Sub(o, aby) iIn += 1
                AddHandler oB.evUdpDataArrival, hIn
                Try
                    Assert.True(oB.Receive(0, "127.0.0.1"))
                    Dim iep As New IPEndPoint(IPAddress.Loopback, oB.LocalPort)
                    Dim oPeer As New Threading.Thread(Sub()
                                                          Using uc As New UdpClient
                                                              While Not bStop
                                                                  uc.Send(New Byte(9) {}, 10, iep)
                                                              End While
                                                          End Using
                                                      End Sub)
                    oPeer.Start()
                    ' one may fail as "in use": Mono closes a socket only when the receive on it has ended
                    For i As Integer = 1 To 200
                        oB.Receive(iep.Port, "127.0.0.1")
                        UiThread.WaitFor(Function() False, 10)
                    Next
                    Assert.True(UiThread.WaitFor(Function() oB.Receive(iep.Port, "127.0.0.1")))
                    iIn = 0
                    Assert.True(UiThread.WaitFor(Function() iIn > 0))
                Finally
                    bStop = True
                    RemoveHandler oB.evUdpDataArrival, hIn
                    oB.StopUdp()
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Job 3: ping on 127.0.0.1 answers (again with an interval); 127.255.255.255, the loopback net's
    ''' broadcast, is the only loopback address that ICMP does not reach here (every other 127.x answers).
    ''' </summary>
    <Fact>
    Public Sub PingReachableAndUnreachable()
        UiThread.Run(
            Sub()
                Using frm As New Form
                    Dim oPing As New ctlPingInfo
                    frm.Controls.Add(oPing)
                    frm.Show()
                    Dim loStat As New List(Of ctlPingInfo.PINGINFOSTAT)
                    AddHandler oPing.evPingInfoResult, Sub(o As ctlPingInfo, e As ctlPingInfo.PINGINFOSTAT, ByRef sIpa As String, ByRef s As String) loStat.Add(e)
                    Dim labPing As Control = Child(oPing, "labPingInfo")
                    Assert.True(oPing.SetIpAddress("127.0.0.1"))
                    Assert.True(oPing.SetInterval(1))
                    Assert.True(UiThread.WaitFor(Function() loStat.Where(Function(e) e = ctlPingInfo.PINGINFOSTAT.PIS_ReplyOK).Count >= 2, 6000))
                    Assert.StartsWith("OK: ", oPing.GetPingInfo)
                    Assert.Equal(Drawing.Color.Lime, labPing.BackColor)
                    ' an empty address ends the pinging, with the interval still set
                    Assert.True(oPing.SetIpAddress(""))
                    Assert.False(UiThread.WaitFor(Function() oPing.GetPingInfoStatus <> ctlPingInfo.PINGINFOSTAT.PIS_Idle, 2500))
                    Assert.True(oPing.SetInterval(0))
                    oPing.SetIpAddress("127.255.255.255")
                    Assert.True(UiThread.WaitFor(Function() oPing.GetPingInfoStatus <> ctlPingInfo.PINGINFOSTAT.PIS_Busy, 15000))
                    Assert.Equal(ctlPingInfo.PINGINFOSTAT.PIS_AnErrorOccured, oPing.GetPingInfoStatus)
                    Assert.Equal(Drawing.Color.LightSalmon, labPing.BackColor)
                End Using
            End Sub)
    End Sub

    ''' <summary>
    ''' Job 4: both ends of a connection get the names of their local and remote addresses, with the
    ''' window not shown.
    ''' </summary>
    <Fact>
    Public Sub DnsNamesOfBothEndsOfAConnection()
        UiThread.Run(
            Sub()
                InitPool(3)
                Dim sPort As String = cChildProgram.FreePort()
                Dim oListen As ctlTcpRcp = TcpMgr.Listen(sPort, "localhost")
                Dim oSvr As ctlTcpRcp = Nothing
                Dim hAccepted As frmTcpMgr.evTcpAcceptedEventHandler = Sub(o) oSvr = o
                AddHandler TcpMgr.evTcpAccepted, hAccepted
                Dim oClnt As ctlTcpRcp = TcpMgr.Connect(Nothing, "localhost", sPort)
                Dim sRemote As String = Nothing
                Dim hDns As ctlTcpRcp.evDnsResultRemoteEventHandler =
                    Sub(o As ctlDnsHostName, e As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sName As String) sRemote = e.ToString & " " & sIpa & "=" & sName
                AddHandler oClnt.evDnsResultRemote, hDns
                Dim bNamed As Func(Of ctlTcpRcp, Boolean) =
                    Function(o) o.LocalHostNameStatus = ctlDnsHostName.GETHOSTNAMESTAT.HNS_HostNameValid AndAlso o.RemoteHostNameStatus = ctlDnsHostName.GETHOSTNAMESTAT.HNS_HostNameValid AndAlso
                                CType(Child(o, "ctlDnsLocal"), ctlDnsHostName).IPAddress.ToString = o.LocalIP
                Try
                    Assert.True(UiThread.WaitFor(Function() oSvr IsNot Nothing AndAlso bNamed(oClnt) AndAlso bNamed(oSvr)))
                    For Each o As ctlTcpRcp In {oClnt, oSvr}
                        Assert.Equal("localhost", o.LocalHost)
                        Assert.Equal("localhost", o.RemoteHost)
                    Next
                    Assert.Equal("HNS_HostNameValid 127.0.0.1=localhost", sRemote)
                Finally
                    RemoveHandler TcpMgr.evTcpAccepted, hAccepted
                    RemoveHandler oClnt.evDnsResultRemote, hDns
                    oClnt.Disconnect()
                    oListen.Disconnect()
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Job 5: Listen on a port that another process holds fails, and a later error names that process
    ''' (netstat). A slot taken again before that answer keeps its new connection.
    ''' </summary>
    <Fact>
    Public Sub ListenOnAHeldPortNamesItsOwner()
        Dim oPsi As New ProcessStartInfo("python3", "-c ""import socket,time;s=socket.socket();s.bind(('127.0.0.1',0));s.listen(1);print(s.getsockname()[1],flush=True);time.sleep(60)""") With
            {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using oHolder As Process = Process.Start(oPsi)
            Dim sPort As String = oHolder.StandardOutput.ReadLine()
            Try
                UiThread.Run(
                    Sub()
                        InitPool(2)
                        Dim loErr As New List(Of cNetworkError), oFailed As ctlTcpRcp = Nothing
                        Dim hErr As ctlTcpRcp.evNetworkErrorEventHandler = Sub(o, e)
                                                                              e.ThisErrorWasHandledBy(loErr)
                                                                              loErr.Add(e)
                                                                              oFailed = CType(o, ctlTcpRcp)
                                                                          End Sub
                        For Each o As ctlTcpRcp In TcpMgr.TcpList
                            AddHandler o.evNetworkError, hErr
                        Next
                        Dim oListen As ctlTcpRcp = Nothing
                        Try
                            Assert.Null(TcpMgr.Listen(sPort, "127.0.0.1"))
                            Assert.Equal(10048, loErr(0).iParam)
                            Assert.True(UiThread.WaitFor(Function() loErr.Last.ErrorDescription.Contains("wird belegt von"), 10000))
                            Assert.Matches("Prozess \S*python3\S* \(PID: " & oHolder.Id & "\) im Status LISTEN von 127\.0\.0\.1:" & sPort, loErr.Last.ErrorDescription)
                            ' again, and the slot serves a listener before netstat answers
                            Assert.Null(TcpMgr.Listen(sPort, "127.0.0.1"))
                            oListen = TcpMgr.Listen(cChildProgram.FreePort(), "127.0.0.1")
                            Assert.Same(oFailed, oListen)
                            Dim iErr As Integer = loErr.Count
                            Assert.False(UiThread.WaitFor(Function() Not oListen.IsTcpSvr OrElse loErr.Count > iErr, 4000))
                        Finally
                            For Each o As ctlTcpRcp In TcpMgr.TcpList
                                RemoveHandler o.evNetworkError, hErr
                            Next
                            oListen?.Disconnect()
                        End Try
                    End Sub)
            Finally
                oHolder.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Job 6: refused, bad port and bad address reach the module as cNetworkError with their texts; a
    ''' reset by the peer ends the connection with the error number as the close info.
    ''' </summary>
    <Fact>
    Public Sub SocketErrorsReachTheModule()
        UiThread.Run(
            Sub()
                InitPool(2)
                Dim oMod As New cErrMod
                Dim oPeer As New TcpListener(IPAddress.Loopback, 0)
                Try
                    Assert.True(oMod.Connect("127.0.0.1", cChildProgram.FreePort()))
                    Assert.True(UiThread.WaitFor(Function() oMod.loErr.Count > 0))
                    Assert.Equal(cNetworkError.eNetworkError.SocketException, oMod.loErr(0).ErrorCode)
                    Assert.Equal(10061, oMod.loErr(0).iParam)
                    Assert.Equal("Error 10061: Connection refused", oMod.loErr(0).ErrorDescription)
                    oMod.loErr.Clear()
                    Assert.False(oMod.Connect("127.0.0.1", "abc"))
                    Assert.Equal(cNetworkError.eNetworkError.TcpPortIsNotNumeric, oMod.loErr(0).ErrorCode)
                    Assert.Equal("TCP-Port 'abc' is not numeric", oMod.loErr(0).ErrorDescription)
                    Assert.Null(TcpMgr.Connect(Nothing, "127.0.0.1", "abc"))   ' also without a module
                    oMod.loErr.Clear()
                    Assert.False(oMod.Connect("bad..address", "80"))
                    Assert.Equal(cNetworkError.eNetworkError.InvalidHostNameOrIPaddress, oMod.loErr(0).ErrorCode)
                    Assert.StartsWith("Invalid host name or IP address 'bad..address': ", oMod.loErr(0).ErrorDescription)
                    oPeer.Start()
                    Assert.True(oMod.Connect("127.0.0.1", CStr(CType(oPeer.LocalEndpoint, IPEndPoint).Port)))
                    Dim oSock As Socket = oPeer.AcceptSocket()
                    Assert.True(UiThread.WaitFor(Function() oMod.IsTcpConnected))
                    oSock.LingerState = New LingerOption(True, 0)
                    oSock.Close()
                    Assert.True(UiThread.WaitFor(Function() oMod.sClosed IsNot Nothing))
                    Assert.Equal("from remote host detected by error 10054", oMod.sClosed)
                Finally
                    oPeer.Stop()
                    oMod.Dispose()
                End Try
            End Sub)
    End Sub

End Class
