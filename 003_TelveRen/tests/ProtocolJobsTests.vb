Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' The protocol jobs of TelveRen, each run from its public call against a peer on 127.0.0.1: the RCP server
''' (cRcpSvrNplBase through TcpMgr) with a raw socket client, the RCP client (cRcpClntNplBase) against the own
''' server and the stand-in stubs/RcpPeer, the Mimetra client against the stand-in, the HTTP server (RcpSvrHttp)
''' with curl, the HTTP client (HttpRequestClient) and SMTP (SmtpSender, SmtpConfigForm) against python3 peers
''' (http_peer.py, smtp_peer.py with Debian's aiosmtpd).
''' </summary>
Public Class ProtocolJobsTests

    ''' <summary>
    ''' The server name is the protocol named after "to" in every connect line. It comes back at the
    ''' end of "connect failed" replies, in the "protocol=" field of get version and in "unknown ...
    ''' command" answers. cClnt uses it too, so it asks for the protocol that cSvr serves.
    ''' </summary>
    Private Const cnstSvrName As String = "TEST_SVR"
    ''' <summary>
    ''' The same key goes to cSvr and, in RcpClientEventsAndCommandDeadline, to cClnt, so both ends
    ''' of that link share it.
    ''' </summary>
    Private Const cnstSvrKey As String = "<RCP_KEY>"

#Region " Peers and helpers "

    ''' <summary>
    ''' GetFullPath resolves the three ".." parts against the folder of the test assembly. The peer
    ''' scripts are then found there whatever the working directory is.
    ''' </summary>
    Private Shared ReadOnly s_sTestDir As String =
        Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(ProtocolJobsTests).Assembly.Location), "..", "..", ".."))

    ''' <summary>
    ''' The TCP pool of 8 slots (as in RcpTests); a closed slot stays blocked for 2 s, so the slots of the test
    ''' before are free again after that.
    ''' </summary>
    Private Shared Sub InitPool()
        ' Sets up the pool again with 8 slots before every test that opens connections.
        TcpMgr.Init(Nothing, 8)
        ' The predicate is never true, so this is a plain pause of 2.1 s during which messages are
        ' still pumped. That is 100 ms more than the 2 s a closed slot stays blocked.
        UiThread.WaitFor(Function() False, 2100)
    End Sub

    ''' <summary>Waits until a peer accepts connections on sPort.</summary>
    Private Shared Function PortOpen(ByVal sPort As String) As Boolean
        ' Each try opens a connection and closes it at once. A SocketException means nobody
        ' listens yet, so WaitFor tries again for up to 15 s. False means the peer never came up,
        ' and callers then show the peer's output.
        Return UiThread.WaitFor(Function()
                                    Try
                                        Using o As New TcpClient("127.0.0.1", CInt(sPort))
                                            Return True
                                        End Using
                                    Catch ex As SocketException
                                        Return False
                                    End Try
                                End Function, 15000)
    End Function

    ''' <summary>curl on the UI thread, pumping messages while it runs; returns its output and the status code.</summary>
    Private Shared Function Curl(ByVal sArgs As String) As String
        ' -s hides curl's progress and -w appends "|" and the status code to the body. A body
        ' "<p>index</p>" with status 200 gives "<p>index</p>|200". A -w inside sArgs comes later
        ' on the command line and takes effect in its place, as the Keep-Alive test relies on.
        Using o As New cChildProgram("curl", "-s -w ""|%{http_code}"" " & sArgs)
            ' The result of the wait is not checked, so a curl that hangs shows up as a failed
            ' assertion on the output the caller compares.
            UiThread.WaitFor(Function() o.HasExited, 15000)
            ' Trim drops the line break curl may leave, so callers can compare whole strings.
            Return o.Output.Trim
        End Using
    End Function

    ''' <summary>
    ''' A plain socket client on the RCP wire: sends lines and collects the lines it receives.
    ''' </summary>
    Private Class cRawClient
        Implements IDisposable
        ''' <summary>
        ''' The connection is made in the constructor; a refused connect throws from New and no
        ''' reader thread is started.
        ''' </summary>
        Private ReadOnly m_oTcp As TcpClient
        ''' <summary>
        ''' Shared by the reader thread and Expect, so every access locks this list.
        ''' </summary>
        Private ReadOnly m_losLines As New List(Of String)
        ''' <summary>
        ''' Set only by the reader thread once the stream ends or reading fails, which is how tests
        ''' see that the server closed the link.
        ''' </summary>
        Public bClosed As Boolean = False

        Public Sub New(ByVal sPort As String)
            m_oTcp = New TcpClient("127.0.0.1", CInt(sPort))
            ' A background thread, so a ReadLine blocked on an idle socket does not keep the test
            ' process alive.
            Dim oThread As New Threading.Thread(
                Sub()
                    Try
                        ' Incoming bytes are read as code page 1252, while Send writes ASCII.
                        Using oRd As New StreamReader(m_oTcp.GetStream, System.Text.Encoding.GetEncoding(1252))
                            Do
                                Dim sLine As String = oRd.ReadLine()
                                ' Nothing from ReadLine means the server closed its side.
                                If sLine Is Nothing Then Exit Do
                                SyncLock m_losLines
                                    m_losLines.Add(sLine)
                                End SyncLock
                            Loop
                        End Using
                    Catch ex As Exception
                    End Try
                    ' Reached both on end of stream and after an exception from reading, such as
                    ' after Dispose closed the socket.
                    bClosed = True
                End Sub) With {.IsBackground = True}
            oThread.Start()
        End Sub

        Public Sub Send(ByVal sLine As String)
            ' ASCII encoding turns any non-ASCII character into "?". CRLF ends the line on the
            ' wire.
            Dim aby() As Byte = System.Text.Encoding.ASCII.GetBytes(sLine & vbCrLf)
            m_oTcp.GetStream.Write(aby, 0, aby.Length)
        End Sub

        ''' <summary>Takes the first received line that starts with sStart (Nothing after iMs).</summary>
        Public Function Expect(ByVal sStart As String, Optional ByVal iMs As Integer = 5000) As String
            ' sFound is captured by the predicate. Once a line is taken, later polls return True
            ' without touching the list again.
            Dim sFound As String = Nothing
            UiThread.WaitFor(Function()
                                 If sFound IsNot Nothing Then Return True
                                 SyncLock m_losLines
                                     ' Takes the first waiting line in arrival order with that
                                     ' prefix. "connect" matches both "connect OK" and "connect
                                     ' failed...". Lines that match no prefix stay in the list for
                                     ' a later Expect.
                                     sFound = m_losLines.Find(Function(s) s.StartsWith(sStart))
                                     ' Removing the found line lets a second Expect with the same
                                     ' prefix get the next such line, not the same one.
                                     If sFound IsNot Nothing Then m_losLines.Remove(sFound)
                                 End SyncLock
                                 Return sFound IsNot Nothing
                             End Function, iMs)
            ' Nothing when no matching line arrived within iMs.
            Return sFound
        End Function

        ''' <summary>Sends sLine and returns the answer that starts with sStart.</summary>
        Public Function Ask(ByVal sLine As String, ByVal sStart As String, Optional ByVal iMs As Integer = 5000) As String
            ' Sends first, then searches. A line with the same prefix that is still waiting from
            ' earlier would be returned instead of the new reply, which is why some callers use a
            ' longer prefix.
            Send(sLine)
            Return Expect(sStart, iMs)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Closing the client makes the reader's ReadLine end or throw, so bClosed turns True.
            m_oTcp.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Server module of the tests; the Shared settings apply to the next connection.
    ''' </summary>
    Private Class cSvr
        Inherits cRcpSvrNplBase
        ''' <summary>
        ''' Set in the constructor, so it always points to the module of the newest connection, and
        ''' tests can read its state and events.
        ''' </summary>
        Public Shared s_oLast As cSvr
        ''' <summary>
        ''' Empty means no password, so login answers OK at once; with a password login asks for
        ''' authentication first.
        ''' </summary>
        Public Shared s_sPwd As String = ""
        Public Shared s_bReady As Boolean = True
        Public Shared s_bLicence As Boolean = True
        ''' <summary>
        ''' Read in the constructor only, so it has to be set before the client connects.
        ''' </summary>
        Public Shared s_bForceEncryption As Boolean = False
        ''' <summary>
        ''' Returned through evGetRcpTimeout; 0 is the default WithServer restores.
        ''' </summary>
        Public Shared s_i64Timeout As Long = 0
        ''' <summary>
        ''' Collects the lines of "no answer" and event commands, "logout" and the names of
        ''' disconnect reasons, in arrival order.
        ''' </summary>
        Public losEvents As New List(Of String)

        Public Sub New()
            ' The force-encryption flag is fixed here at construction.
            MyBase.New("Test Server", cnstSvrName, cnstSvrKey, s_bForceEncryption)
            s_oLast = Me
        End Sub
        Private Sub Me_evCheckReadyness(ByRef bIsReady As Boolean) Handles Me.evCheckReadyness
            ' The readiness, licence, password and timeout handlers all answer from the Shared
            ' fields at the moment the base raises them.
            bIsReady = s_bReady
        End Sub
        Private Sub Me_evCheckLicence(ByRef bLicenceOk As Boolean) Handles Me.evCheckLicence
            bLicenceOk = s_bLicence
        End Sub
        Private Sub Me_evGetRcpPassword(ByRef sPwd As String, ByRef bPwdEncryption As Boolean) Handles Me.evGetRcpPassword
            sPwd = s_sPwd
            ' False selects the plain password check that the handshake test relies on.
            bPwdEncryption = False
        End Sub
        Private Sub Me_evGetRcpTimeout(ByRef i64RcpTimeout As Long) Handles Me.evGetRcpTimeout
            i64RcpTimeout = s_i64Timeout
        End Sub
        Private Sub Me_evRcpLineReceived(ByRef sLine As String, ByRef sCmd As String, ByRef sCmdId As String, ByRef bProcessed As Boolean) Handles Me.evRcpLineReceived
            ' Commands not listed keep bProcessed False; the base then answers "unknown TEST_SVR
            ' command", as RcpServerAppCommandsDelayedAndUnknown expects.
            Select Case sCmd
                Case "get answer" : bProcessed = RcpRespond("get answer OK", sCmdId)
                ' The extra True makes this answer arrive later; the delayed test measures at
                ' least 4 s.
                Case "get later" : bProcessed = RcpRespond("get later OK", sCmdId, True)
                ' These commands get no reply at all; they are only recorded, which the client
                ' deadline test and the event test use.
                Case "no answer", cnstEvt
                    losEvents.Add(sLine)
                    bProcessed = True
            End Select
        End Sub
        Private Sub Me_evRcpLogout() Handles Me.evRcpLogout
            losEvents.Add("logout")
        End Sub
        Private Sub Me_evRcpDisconnectX(ByVal eReason As DISCONNECTREASON, ByRef sReason As String) Handles Me.evRcpDisconnectX
            ' Records the enum name, such as "DCR_CMDTIMEOUT", which the timeout test looks for.
            losEvents.Add(eReason.ToString)
        End Sub
    End Class

    Private Shared Sub AddSvr(ByVal lstRcp As List(Of IRcp))
        ' Raised by TcpMgr for a connection; each call adds a new cSvr, so each connection gets
        ' its own module and s_oLast moves on.
        lstRcp.Add(New cSvr)
    End Sub

    ''' <summary>
    ''' Runs a on the UI thread with a listener on a free port whose connections get a cSvr (settings: Shared fields).
    ''' </summary>
    Private Shared Sub WithServer(ByVal a As Action(Of String))
        UiThread.Run(
            Sub()
                ' Frees the slots of the test before, so the listener and its connections find
                ' room in the pool.
                InitPool()
                Dim sPort As String = cChildProgram.FreePort()
                Dim oListen As ctlTcpRcp = TcpMgr.Listen(sPort, "127.0.0.1")
                Assert.NotNull(oListen)
                ' Added before a runs, so the first client connection already gets a cSvr.
                AddHandler TcpMgr.evAddRcpModules, AddressOf AddSvr
                Try
                    a(sPort)
                Finally
                    ' Removed again so that connections in later tests, such as on an HTTP
                    ' listener, do not also get a cSvr.
                    RemoveHandler TcpMgr.evAddRcpModules, AddressOf AddSvr
                    oListen.Disconnect()
                    ' Restores the defaults declared on the fields, so the settings of one test
                    ' never reach the next, even after a failed assertion.
                    cSvr.s_sPwd = "" : cSvr.s_bReady = True : cSvr.s_bLicence = True
                    cSvr.s_bForceEncryption = False : cSvr.s_i64Timeout = 0
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' RCP client of the tests: records what its events bring.
    ''' </summary>
    Private Class cClnt
        Inherits cRcpClntNplBase
        Public bLoginOk As Boolean = False
        Public bLogoutOk As Boolean = False
        ''' <summary>
        ''' Counts each alive reply, so a test can compare it with a value taken before a keep-alive
        ''' is due.
        ''' </summary>
        Public iAliveOk As Integer = 0
        ''' <summary>
        ''' Entries have the form reply and command id joined by "|", for example "windowpos OK|17".
        ''' </summary>
        Public losReplies As New List(Of String)
        ''' <summary>
        ''' Empty until the link ends; then the name of the reason, such as "DCR_LOGOUTOK".
        ''' </summary>
        Public sDisconnect As String = ""

        Public Sub New(ByVal sRcpName As String, ByVal sRcpKey As String)
            MyBase.New("Test Client", sRcpName, "tester", sRcpKey, "")
        End Sub
        Private Sub Me_evRcpLoginOk() Handles Me.evRcpLoginOk
            bLoginOk = True
        End Sub
        Private Sub Me_evRcpAliveOk() Handles Me.evRcpAliveOk
            iAliveOk += 1
        End Sub
        Private Sub Me_evRcpLogoutOK() Handles Me.evRcpLogoutOK
            bLogoutOk = True
        End Sub
        Private Sub Me_evRcpLineReceived(ByRef sLine As String, ByRef sRsp As String, ByRef sCmdId As String, ByRef bProcessed As Boolean) Handles Me.evRcpLineReceived
            ' Builds the "reply|id" entry that RcpClientAgainstStandInKeepAliveAndLogout waits
            ' for.
            losReplies.Add(sRsp & "|" & sCmdId)
            RcpResetTimeout()
            bProcessed = True
        End Sub
        Private Sub Me_evRcpDisconnectX(ByVal eReason As DISCONNECTREASON, ByRef sReason As String) Handles Me.evRcpDisconnectX
            sDisconnect = eReason.ToString
        End Sub
    End Class


#End Region

#Region " 1. RCP server "

    <Fact>
    Public Sub RcpServerHandshakeAndBuiltInCommands()
        ' Set before WithServer, so the module of the coming connection returns "pw" through
        ' evGetRcpPassword.
        cSvr.s_sPwd = "pw"
        WithServer(
            Sub(sPort)
                Using o As New cRawClient(sPort)
                    Assert.Equal("connect OK", o.Ask("connect Raw Client to " & cnstSvrName, "connect"))
                    ' Fields are tab separated as key=value. The server stores product=raw as
                    ' RemoteProduct, checked just below.
                    Dim sVersion As String = o.Ask("cmd=get version" & vbTab & "product=raw" & vbTab & "version=1.2.3", "rsp=")
                    Assert.StartsWith("rsp=get version OK" & vbTab & "product=", sVersion)
                    Assert.Contains(vbTab & "protocol=" & cnstSvrName & vbTab, sVersion)
                    Assert.Equal("raw", cSvr.s_oLast.RemoteProduct)
                    ' The id given with the command comes back in the reply.
                    Assert.Equal("rsp=alive OK" & vbTab & "id=1", o.Ask("cmd=alive" & vbTab & "id=1", "rsp="))
                    ' Before a login, application commands are refused.
                    Assert.Equal("rsp=get answer failed" & vbTab & "cmt=not authorised", o.Ask("cmd=get answer", "rsp="))
                    ' login with password: the plain check (evGetRcpPassword bPwdEncryption=False) of pwd & aid
                    Dim sAid As String = o.Ask("cmd=login" & vbTab & "name=raw", "rsp=").Split("="c).Last
                    ' "xx" followed by the aid is not the password, so auth fails.
                    Assert.Equal("rsp=auth failed" & vbTab & "cmt=invalid authentication", o.Ask("cmd=auth" & vbTab & "auth=xx" & sAid, "rsp="))
                    ' The longer prefix makes sure the new login reply, with its fresh aid, is the
                    ' line taken.
                    sAid = o.Ask("cmd=login" & vbTab & "name=raw", "rsp=please authenticate" & vbTab & "aid=").Split("="c).Last
                    ' The password "pw" followed by the aid passes the check and the connection
                    ' becomes authenticated.
                    Assert.Equal("rsp=login OK", o.Ask("cmd=auth" & vbTab & "auth=pw" & sAid, "rsp="))
                    Assert.Equal(cRcpSvrNplBase.CONSTAT.CONSTAT_AUTHVALID, cSvr.s_oLast.RcpGetConStat)
                    ' The id 3 is echoed and the time starts with eight digits.
                    Assert.Matches("^rsp=get time OK\tid=3\ttime=\d{8}", o.Ask("cmd=get time" & vbTab & "id=3", "rsp="))
                    ' The name utf8 is answered with code page 65001, the UTF-8 code page. An
                    ' unknown name on the next line fails.
                    Assert.StartsWith("rsp=set stringencoding OK" & vbTab & "encoding=65001", o.Ask("cmd=set stringencoding" & vbTab & "encoding=utf8", "rsp="))
                    Assert.StartsWith("rsp=set stringencoding failed", o.Ask("cmd=set stringencoding" & vbTab & "encoding=none-such", "rsp="))
                    ' Only the order matters here; the reply is awaited so that echo is on before
                    ' the next command.
                    o.Ask("cmd=echo on", "rsp=echo on OK")
                    Assert.Equal("rsp=test alive OK", o.Ask("cmd=test alive", "rsp="))
                    ' With echo on the server also sends the command line back, so a line
                    ' "cmd=test alive" arrives besides the answer.
                    Assert.NotNull(o.Expect("cmd=test alive"))
                    o.Ask("cmd=echo off", "rsp=echo off OK")
                    ' A logout reply OK and the "logout" entry from evRcpLogout are both expected.
                    Assert.Equal("rsp=logout OK", o.Ask("cmd=logout", "rsp="))
                    Assert.Contains("logout", cSvr.s_oLast.losEvents)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub RcpServerAppCommandsDelayedAndUnknown()
        WithServer(
            Sub(sPort)
                Using o As New cRawClient(sPort)
                    ' No password is set here, so login answers OK with the id directly, without
                    ' auth.
                    o.Ask("connect Raw Client to " & cnstSvrName, "connect OK")
                    Assert.Equal("rsp=login OK" & vbTab & "id=1", o.Ask("cmd=login" & vbTab & "name=raw" & vbTab & "id=1", "rsp="))
                    Assert.Equal("rsp=get answer OK" & vbTab & "id=2", o.Ask("cmd=get answer" & vbTab & "id=2", "rsp="))
                    Dim oWatch = Stopwatch.StartNew
                    ' The wait is raised to 15 s because the delayed answer comes at least 4 s
                    ' later, as the next line checks.
                    Assert.Equal("rsp=get later OK" & vbTab & "id=3", o.Ask("cmd=get later" & vbTab & "id=3", "rsp=", 15000))
                    Assert.InRange(oWatch.ElapsedMilliseconds, 4000, 15000)
                    ' The unknown-command reply names the protocol, echoes the id and repeats the
                    ' original line after "rpt=".
                    Assert.StartsWith("rsp=unknown " & cnstSvrName & " command" & vbTab & "id=4" & vbTab & "rpt=cmd=bogus", o.Ask("cmd=bogus" & vbTab & "id=4", "rsp="))
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub RcpServerRefusesWhenNotReadyUnlicensedOrUnencrypted()
        ' Each case switches off exactly one condition. For "licence": ready True, licence False,
        ' force encryption False.
        For Each sCase As String In {"ready", "licence", "encryption"}
            cSvr.s_bReady = sCase <> "ready"
            cSvr.s_bLicence = sCase <> "licence"
            ' In the encryption case the connect line carries no key, so the server that demands
            ' encryption refuses it.
            cSvr.s_bForceEncryption = sCase = "encryption"
            WithServer(
                Sub(sPort)
                    Using o As New cRawClient(sPort)
                        o.Send("connect Raw Client to " & cnstSvrName)
                        Dim sLine As String = o.Expect("connect")
                        ' The refusal starts with "connect failed" and a tab and ends with the
                        ' protocol name; the server then closes the link.
                        Assert.StartsWith("connect failed" & vbTab, sLine)
                        Assert.EndsWith(vbTab & cnstSvrName, sLine)
                        Assert.True(UiThread.WaitFor(Function() o.bClosed), "still connected: " & sCase)
                    End Using
                End Sub)
        Next
        ' a key that is no base64: the server does not take the connection, nor the commands after it
        cSvr.s_bForceEncryption = True
        ' With encryption forced, a connect whose key cannot be read gets neither a reply nor any
        ' answer to later commands.
        WithServer(
            Sub(sPort)
                Using o As New cRawClient(sPort)
                    o.Send("connect Raw Client to " & cnstSvrName & " acryt=no-base64")
                    Assert.Null(o.Expect("connect", 1000))
                    Assert.Null(o.Ask("cmd=get version", "rsp=", 2000))
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub RcpServerClosesAnInactiveConnection()
        ' The smallest non-zero timeout, so the first check of the idle link closes it.
        cSvr.s_i64Timeout = 1
        WithServer(
            Sub(sPort)
                Using o As New cRawClient(sPort)
                    o.Ask("connect Raw Client to " & cnstSvrName, "connect OK")
                    ' checked on the 30-second timer
                    Assert.True(UiThread.WaitFor(Function() o.bClosed, 40000))
                    ' The reason reaches the module through evRcpDisconnectX before or while the
                    ' socket closes.
                    Assert.Contains("DCR_CMDTIMEOUT", cSvr.s_oLast.losEvents)
                End Using
            End Sub)
    End Sub

#End Region

#Region " 2. RCP client "

    <Fact>
    Public Sub RcpClientEventsAndCommandDeadline()
        WithServer(
            Sub(sPort)
                Dim oClnt As New cClnt(cnstSvrName, cnstSvrKey)
                Try
                    ' Returns True once the connect has started; the login itself is awaited on
                    ' the next line.
                    Assert.True(oClnt.RcpConnect("127.0.0.1", "localhost", sPort, "", Nothing))
                    ' The message shows the disconnect reason if login never comes.
                    Assert.True(UiThread.WaitFor(Function() oClnt.bLoginOk, 10000), "no login: " & oClnt.sDisconnect)
                    Assert.True(oClnt.RcpSendEvent("alarm", 3, "door open"))
                    Assert.True(UiThread.WaitFor(Function() cSvr.s_oLast.losEvents.Count > 0))
                    ' The event arrives as one command line with index, type and text fields in
                    ' this order; it is the first recorded line since nothing else was sent.
                    Assert.Equal("cmd=" & cnstEvt & vbTab & cnstEventIndex & "=3" & vbTab & cnstEventTyp & "=alarm" & vbTab & cnstEventText & "=door open", cSvr.s_oLast.losEvents(0))
                    ' the server takes the command but never answers: the client's deadline closes the link
                    Assert.True(oClnt.RcpSendCmd("no answer", "5", 1))
                    ' The deadline of 1 ends the link within the 5 s wait, with DCR_CMDTIMEOUT as
                    ' the reason and the link closed.
                    Assert.True(UiThread.WaitFor(Function() oClnt.sDisconnect <> "", 5000))
                    Assert.Equal("DCR_CMDTIMEOUT", oClnt.sDisconnect)
                    Assert.Equal(cRcpClntNplBase.CONSTAT.CONSTAT_CLOSED, oClnt.RcpGetConStat)
                Finally
                    ' Dispose in Finally so a failed assertion does not leave the link open in the
                    ' pool.
                    oClnt.Dispose()
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub RcpClientAgainstStandInKeepAliveAndLogout()
        Dim sPort As String = cChildProgram.FreePort()
        Using oPeer As New cChildProgram("RcpPeer.exe", "ipa=127.0.0.1 port=" & sPort & " pwd=peer-pwd")
            UiThread.Run(
                Sub()
                    ' Waits for the peer's start line; its whole output becomes the failure
                    ' message.
                    Assert.True(oPeer.WaitOut("RcpPeer listens"), oPeer.Output)
                    InitPool()
                    ' the CommandShell's key for the AMS_RCP password
                    Dim oClnt As New cClnt("AMS_RCP", "<RCP_PASSWORD>")
                    Try
                        ' The password passed here matches pwd=peer-pwd on the peer's command
                        ' line.
                        Assert.True(oClnt.RcpConnect("127.0.0.1", "peer", sPort, "peer-pwd", Nothing))
                        Assert.True(UiThread.WaitFor(Function() oClnt.bLoginOk, 10000), "no login: " & oClnt.sDisconnect & vbLf & oPeer.Output)
                        Assert.True(oClnt.RcpSendCmd("windowpos", "17"))
                        Assert.True(UiThread.WaitFor(Function() oClnt.losReplies.Contains("windowpos OK|17")), oPeer.Output)
                        ' keep-alive on the 30-second timer while the link is idle
                        Dim iAlive As Integer = oClnt.iAliveOk
                        ' 35 s covers one tick of the 30-second timer; "<-- cmd=alive" in the
                        ' peer's output shows the keep-alive arrived there.
                        Assert.True(oPeer.WaitOut("<-- cmd=alive", 35000), oPeer.Output)
                        Assert.True(UiThread.WaitFor(Function() oClnt.iAliveOk > iAlive))
                        Assert.Equal(cRcpClntNplBase.CONSTAT.CONSTAT_AUTHVALID, oClnt.RcpGetConStat)
                        ' After logout the link ends with DCR_LOGOUTOK, and evRcpLogoutOK has
                        ' fired before that.
                        oClnt.RcpLogout()
                        Assert.True(UiThread.WaitFor(Function() oClnt.sDisconnect <> ""))
                        Assert.True(oClnt.bLogoutOk)
                        Assert.Equal("DCR_LOGOUTOK", oClnt.sDisconnect)
                    Finally
                        oClnt.Dispose()
                    End Try
                End Sub)
        End Using
    End Sub

#End Region

#Region " 3. Mimetra client "

    Private Class cMim
        Inherits cRcpClntMimetraBase
        Public bLoginOk As Boolean = False
        Public bLogoutOk As Boolean = False
        Public sVersion As String = ""
        ''' <summary>
        ''' Nothing until a line arrives, which RcpSendCmd's test uses as its signal; then holds the
        ''' parameters of the last line received.
        ''' </summary>
        Public dicReply As Dictionary(Of String, String)
        Public sDisconnect As String = ""

        Public Sub New()
            MyBase.New("Test Mimetra Client", "Mimetra")
        End Sub
        Private Sub Me_evRcpLoginOk() Handles Me.evRcpLoginOk
            bLoginOk = True
        End Sub
        Private Sub Me_evRcpRemoteVersion(ByRef sVer As String, ByRef sLine As String) Handles Me.evRcpRemoteVersion
            sVersion = sVer
        End Sub
        Private Sub Me_evRcpLineReceived(ByRef sLine As String, dicParams As Dictionary(Of String, String), ByRef bProcessed As Boolean) Handles Me.evRcpLineReceived
            dicReply = dicParams
            bProcessed = True
        End Sub
        Private Sub Me_evRcpLogoutOK() Handles Me.evRcpLogoutOK
            bLogoutOk = True
        End Sub
        Private Sub Me_evRcpDisconnectX(eReason As DISCONNECTREASON, ByRef sReason As String) Handles Me.evRcpDisconnectX
            sDisconnect = eReason.ToString
        End Sub
    End Class

    <Fact>
    Public Sub MimetraClientAgainstStandIn()
        Dim sPort As String = cChildProgram.FreePort()
        ' musr and mpwd match the user and password given to RcpConnect.
        Using oPeer As New cChildProgram("RcpPeer.exe", "ipa=127.0.0.1 port=" & sPort & " musr=mu mpwd=mp")
            UiThread.Run(
                Sub()
                    Assert.True(oPeer.WaitOut("RcpPeer listens"), oPeer.Output)
                    InitPool()
                    Dim oMim As New cMim
                    ' Both clients are made before Try, so Finally can dispose both.
                    Dim oBad As New cMim
                    Try
                        Assert.True(oMim.RcpConnect("127.0.0.1", "peer", sPort, "mu", "mp"))
                        Assert.True(UiThread.WaitFor(Function() oMim.bLoginOk, 10000), "no login: " & oMim.sDisconnect & vbLf & oPeer.Output)
                        Assert.Equal("1.0", oMim.sVersion)
                        Assert.True(oMim.RcpSendCmd("get state"))
                        Assert.True(UiThread.WaitFor(Function() oMim.dicReply IsNot Nothing), oPeer.Output)
                        ' The reply's parameters come as keys: "rsp" holds the command name and
                        ' "answer" the result.
                        Assert.Equal("get state", oMim.dicReply("rsp"))
                        Assert.Equal("ok", oMim.dicReply("answer"))
                        oMim.RcpLogout()
                        Assert.True(UiThread.WaitFor(Function() oMim.sDisconnect <> ""))
                        Assert.True(oMim.bLogoutOk)
                        Assert.Equal("DCR_LOGOUTOK", oMim.sDisconnect)
                        ' a wrong password: the device denies the login
                        Assert.True(oBad.RcpConnect("127.0.0.1", "peer", sPort, "mu", "wrong"))
                        Assert.True(oPeer.WaitOut("--> rsp=login;answer=denied"), oPeer.Output)
                        ' No login event within 1 s, and the state stays short of authenticated.
                        Assert.False(UiThread.WaitFor(Function() oBad.bLoginOk, 1000))
                        Assert.NotEqual(cRcpClntMimetraBase.eConStat.CONSTAT_AUTHVALID, oBad.RcpGetConStat)
                    Finally
                        oMim.Dispose()
                        oBad.Dispose()
                    End Try
                End Sub)
        End Using
    End Sub

#End Region

#Region " 4. HTTP server "

    Private Shared Sub AddHttp(ByVal lstRcp As List(Of IRcp))
        ' Each connection gets a server module rooted at the temp folder that WithHttpServer
        ' fills.
        lstRcp.Add(New RcpSvrHttp(Path.Combine(Path.GetTempPath(), "telveren-http-root")))
    End Sub

    ''' <summary>
    ''' Called for requests; sPath comes without the leading slash and sQuery without "?".
    ''' "/app.html?x=1" gives sPath "app.html" and sQuery "x=1".
    ''' </summary>
    Private Shared Sub AppPage(ByVal sender As RcpSvrHttp, ByRef sPath As String, ByRef sQuery As String, ByRef aby As Byte(), ByRef bHandled As Boolean)
        If sPath = "app.html" Then aby = System.Text.Encoding.ASCII.GetBytes("app page " & sQuery)
        ' Sends its own status line and marks the request handled, so no body follows; the
        ' Keep-Alive test shows an empty body with 410.
        If sPath = "gone.html" Then sender.SendHttpStatus("410 Gone") : bHandled = True
    End Sub

    ''' <summary>Runs a on the UI thread with a listener on a free port whose connections get a RcpSvrHttp; a gets the base URL.</summary>
    Private Shared Sub WithHttpServer(ByVal a As Action(Of String))
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "telveren-http-root")
        ' CreateDirectory also creates the root and does nothing if the folders exist; the files
        ' are rewritten on every run.
        Directory.CreateDirectory(Path.Combine(sRoot, "sub"))
        File.WriteAllText(Path.Combine(sRoot, "index.html"), "<p>index</p>")
        File.WriteAllText(Path.Combine(sRoot, "sub", "page.html"), "<p>page</p>")
        UiThread.Run(
            Sub()
                InitPool()
                Dim sPort As String = cChildProgram.FreePort()
                Dim oListen As ctlTcpRcp = TcpMgr.Listen(sPort, "127.0.0.1")
                Assert.NotNull(oListen)
                ' Both handlers are attached before a runs and detached in Finally, so they never
                ' act on connections of other tests.
                AddHandler TcpMgr.evAddRcpModules, AddressOf AddHttp
                AddHandler TcpMgr.evHttpRequest, AddressOf AppPage
                Try
                    ' The base URL has no trailing slash; tests append paths starting with "/".
                    a("http://127.0.0.1:" & sPort)
                Finally
                    RemoveHandler TcpMgr.evAddRcpModules, AddressOf AddHttp
                    RemoveHandler TcpMgr.evHttpRequest, AddressOf AppPage
                    oListen.Disconnect()
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub HttpServerServesFilesAndAppPages()
        WithHttpServer(
            Sub(sUrl)
                ' "/" is answered with index.html.
                Assert.Equal("<p>index</p>|200", Curl(sUrl & "/"))
                Assert.Equal("<p>page</p>|200", Curl(sUrl & "/sub/page.html"))
                Assert.Equal("app page x=1|200", Curl(sUrl & "/app.html?x=1"))
                Assert.EndsWith("|404", Curl(sUrl & "/missing.html"))
                ' --path-as-is makes curl send "/../secret.html" unchanged, so the server sees a
                ' path that leaves its root and answers 403.
                Assert.EndsWith("|403", Curl("--path-as-is " & sUrl & "/../secret.html"))
            End Sub)
    End Sub

    <Fact>
    Public Sub HttpServerKeepsTheConnectionForTheNextRequest()
        ' Keep-Alive: curl asks three times on one connection (num_connects 1, then 0), once the application's own reply without body
        WithHttpServer(
            Sub(sUrl)
                ' Each request prints body, status and new connections. Index gives
                ' "<p>index</p>|200|1", gone.html "|410|0" with no body, page "<p>page</p>|200|0".
                ' Joined they form the expected string; -m 5 ends curl if the server holds a
                ' connection without answering.
                Assert.Equal("<p>index</p>|200|1|410|0<p>page</p>|200|0", Curl("-m 5 -w ""|%{http_code}|%{num_connects}"" " & sUrl & "/ " & sUrl & "/gone.html " & sUrl & "/sub/page.html"))
            End Sub)
    End Sub

    <Fact>
    Public Sub HttpServerErrorReplyReachesTheHttpClient()
        ' HttpWebRequest (under Mono) reads a reply only when its header ends with the empty line
        WithHttpServer(
            Sub(sUrl)
                AccVbLib.AccVbLib.AccVb_AppIsRunning()
                ' A fresh result object per request, so Done is only true for this request's
                ' outcome.
                Dim o As New cHttpResult With {.oClnt = New HttpRequestClient}
                Assert.True(o.oClnt.SendHttpReq(sUrl & "/missing.html"))
                Assert.True(UiThread.WaitFor(AddressOf o.Done, 10000))
                ' The 404 comes through evError as its code.
                Assert.Equal(404, o.iError)
            End Sub)
    End Sub

#End Region

#Region " 5. HTTP client "

    Private Class cHttpResult
        ''' <summary>
        ''' WithEvents attaches the handlers as soon as a client is assigned in the initializer.
        ''' </summary>
        Public WithEvents oClnt As HttpRequestClient
        ''' <summary>
        ''' Nothing until evDataReceived fires, so Done can tell "no reply yet" from an empty body.
        ''' </summary>
        Public sBody As String = Nothing
        Public oHeaders As WebHeaderCollection
        Public iError As Integer = 0
        Private Sub oClnt_evDataReceived(abyHttpRsp() As Byte, sHttpRspHost As String, hHttpHeaders As WebHeaderCollection) Handles oClnt.evDataReceived
            ' The body is decoded as ASCII, which the plain ASCII bodies of these peers allow.
            sBody = System.Text.Encoding.ASCII.GetString(abyHttpRsp)
            oHeaders = hHttpHeaders
        End Sub
        Private Sub oClnt_evError(sErrMsg As String, iErrorCode As Integer) Handles oClnt.evError
            iError = iErrorCode
        End Sub
        Public Function Done() As Boolean
            ' Finished on a body or on a non-zero error code.
            Return sBody IsNot Nothing OrElse iError <> 0
        End Function
    End Class

    ''' <summary>Runs a on the UI thread with http_peer.py on a free port; a gets the base URL and a fresh client per call.</summary>
    Private Shared Sub WithHttpPeer(ByVal a As Action(Of String, Func(Of cHttpResult)))
        Dim sPort As String = cChildProgram.FreePort()
        ' The script path is quoted for the python3 command line; Using ends the peer after the
        ' test.
        Using oPeer As New cChildProgram("/usr/bin/python3", """" & Path.Combine(s_sTestDir, "http_peer.py") & """ " & sPort)
            UiThread.Run(
                Sub()
                    Assert.True(PortOpen(sPort), oPeer.Output)
                    ' errors are reported while the application runs
                    AccVbLib.AccVbLib.AccVb_AppIsRunning()
                    ' Each call of the function builds a new client and result, so tests can send
                    ' several requests without earlier results counting.
                    a("http://127.0.0.1:" & sPort, Function() New cHttpResult With {.oClnt = New HttpRequestClient})
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub HttpClientGetPostAndErrors()
        WithHttpPeer(
            Sub(sUrl, NewResult)
                Dim o As cHttpResult = NewResult()
                Assert.True(o.oClnt.SendHttpReq(sUrl & "/hello"))
                Assert.True(UiThread.WaitFor(AddressOf o.Done, 10000))
                Assert.Equal("hello from python", o.sBody)
                ' A header set by the peer shows that evDataReceived hands over the reply headers
                ' too.
                Assert.Equal("http_peer", o.oHeaders("X-Peer"))
                o = NewResult()
                ' The named argument sends "a=1&b=2" as the request body; the peer answers "got "
                ' and what it received.
                Assert.True(o.oClnt.SendHttpReq(sUrl & "/echo", sPostData:="a=1&b=2"))
                Assert.True(UiThread.WaitFor(AddressOf o.Done, 10000))
                Assert.Equal("got a=1&b=2", o.sBody)
                o = NewResult()
                Assert.True(o.oClnt.SendHttpReq(sUrl & "/missing"))
                Assert.True(UiThread.WaitFor(AddressOf o.Done, 10000))
                Assert.Equal(404, o.iError)
                o = NewResult()
                ' A free port where nobody listens: the connection fails, no body arrives and the
                ' error code is non-zero.
                Assert.True(o.oClnt.SendHttpReq("http://127.0.0.1:" & cChildProgram.FreePort() & "/hello"))
                Assert.True(UiThread.WaitFor(AddressOf o.Done, 10000))
                Assert.Null(o.sBody)
                Assert.NotEqual(0, o.iError)
            End Sub)
    End Sub

    <Fact>
    Public Sub HttpClientReportsAFailedDigestRetry()
        WithHttpPeer(
            Sub(sUrl, NewResult)
                Dim o As cHttpResult = NewResult()
                ' Base URL and path are given apart, with a user and a wrong password. The digest
                ' retry fails again, and evError reports 401.
                Assert.True(o.oClnt.SendHttpReq(sUrl, "/digest", abyPostData:=Nothing, sUsr:="usr", sPwd:="wrong"))
                Assert.True(UiThread.WaitFor(AddressOf o.Done, 10000), "no event")
                Assert.Equal(401, o.iError)
            End Sub)
    End Sub

#End Region

#Region " 6. SMTP sender, 7. SMTP dialog "

    ''' <summary>Starts smtp_peer.py (user u, password p) on sPort (Nothing: a free one); sArgs: certificate and key for STARTTLS.</summary>
    Private Shared Function StartSmtpPeer(ByRef sPort As String, Optional ByVal sArgs As String = "") As cChildProgram
        ' ByRef hands the chosen port back to the caller.
        If sPort Is Nothing Then sPort = cChildProgram.FreePort()
        ' Arguments are port, user u, password p and the optional certificate and key.
        Dim oPeer As New cChildProgram("/usr/bin/python3", """" & Path.Combine(s_sTestDir, "smtp_peer.py") & """ " & sPort & " u p " & sArgs)
        ' On a failed start the peer is disposed before throwing, so it does not keep the port,
        ' and its output becomes the message.
        If Not UiThread.WaitFor(Function() oPeer.Output.Contains("READY"), 15000) Then
            Dim sOut As String = oPeer.Output
            oPeer.Dispose()
            Throw New Exception("smtp_peer.py did not start: " & sOut)
        End If
        Return oPeer
    End Function

    Private Class cSmtpResult
        ''' <summary>
        ''' Each result owns its own sender; a test may run several jobs one after another on it.
        ''' </summary>
        Public WithEvents oSmtp As New SmtpSender
        Public eStat As SmtpSender.SMTP_STATUS
        Public sStatus As String = ""
        ' the status that ends a job (the close of the connection follows it)
        Private Sub oSmtp_evStatusChanged(eStat As SmtpSender.SMTP_STATUS, eMode As SmtpSender.SMTP_MODE, ByRef sStatus As String) Handles oSmtp.evStatusChanged
            ' After a sent mail, Email_was_sent_successful stays in eStat even though Disconnected
            ' comes later.
            If eStat = SmtpSender.SMTP_STATUS.SMTPSTAT_Disconnected Then Exit Sub
            Me.eStat = eStat
            Me.sStatus = sStatus
        End Sub
        Public Function Done() As Boolean
            ' Done depends on IsBusy, not on eStat, so a reused sender waits for the end of each
            ' job.
            Return Not oSmtp.IsBusy
        End Function
    End Class

    <Fact>
    Public Sub SmtpSenderChecksServerAndSendsMail()
        Dim sPort As String = Nothing
        Using oPeer As cChildProgram = StartSmtpPeer(sPort)
            UiThread.Run(
                Sub()
                    InitPool()
                    Dim o As New cSmtpResult
                    Dim sServer As String = "127.0.0.1:" & sPort
                    Try
                        ' With empty user and password the check runs without a login.
                        Assert.True(o.oSmtp.CheckServer(sServer, "", ""))
                        Assert.True(UiThread.WaitFor(AddressOf o.Done, 10000), o.sStatus)
                        Assert.Equal(SmtpSender.SMTP_STATUS.SMTPSTAT_Connection_to_SMTP_server_is_OK, o.eStat)
                        ' without and with AUTH LOGIN
                        For Each sUsr As String In {"", "u"}
                            ' "ü" in the subject and a body line starting with "." test header
                            ' encoding and the SMTP end-of-data rule.
                            Assert.True(o.oSmtp.SendEmail("from@test.local", "to@test.local", sServer, sUsr, "p", "Subject " & sUsr & "ü", "Body line" & vbCrLf & ".dot line"))
                            Assert.True(UiThread.WaitFor(AddressOf o.Done, 10000), o.sStatus)
                            Assert.Equal(SmtpSender.SMTP_STATUS.SMTPSTAT_Email_was_sent_successful, o.eStat)
                            ' The peer shows the subject with ü as "ue"; for sUsr "u" the line is
                            ' "Subject: Subject uue".
                            Assert.True(oPeer.WaitOut("Subject: Subject " & sUsr & "ue" & vbLf), oPeer.Output)
                        Next
                        ' The peer logs the envelope and whether TLS was used; these mails went
                        ' without TLS.
                        Assert.Contains("MAIL FROM:from@test.local TO:to@test.local TLS:False", oPeer.Output)
                        ' Carriage returns are removed first, so the check works whatever line
                        ' ends the peer prints. The dot line must arrive unchanged.
                        Assert.Contains("Body line" & vbLf & ".dot line" & vbLf, oPeer.Output.Replace(vbCr, ""))
                        ' a refused login ends the session and its connection
                        Assert.True(o.oSmtp.CheckServer(sServer, "u", "wrong"))
                        Assert.True(UiThread.WaitFor(AddressOf o.Done, 10000), o.sStatus)
                        Assert.Equal(SmtpSender.SMTP_STATUS.SMTPSTAT_Error, o.eStat)
                        ' 535 is the SMTP reply for failed authentication.
                        Assert.StartsWith("Error: 535", o.sStatus)
                        Assert.True(UiThread.WaitFor(Function() Not o.oSmtp.IsTcpConnected, 5000))
                        ' a server that stalls after the password: the timeout (60 s, set to pass now) names the state, not the password
                        Assert.True(o.oSmtp.CheckServer(sServer, "u", "stall"))
                        ' Waits until the sender is waiting for the login answer, which the
                        ' stalling peer never sends.
                        Assert.True(UiThread.WaitFor(Function() o.eStat = SmtpSender.SMTP_STATUS.SMTPSTAT_Wait_for_Login_OK, 5000), o.sStatus)
                        ' The private field is found by name. If it is renamed, GetField returns
                        ' Nothing and this line throws NullReferenceException.
                        GetType(SmtpSender).GetField("m_i64SecTimeout", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(o.oSmtp, 1L)
                        Assert.True(UiThread.WaitFor(AddressOf o.Done, 5000), o.sStatus)
                        ' The status names the state the sender was in when the timeout struck.
                        Assert.EndsWith(" SMTPSTAT_Wait_for_Login_OK", o.sStatus)
                        ' AUTH LOGIN sends the password in base64, so this checks that the encoded
                        ' password is not in the status.
                        Assert.DoesNotContain(Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes("stall")), o.sStatus)
                    Finally
                        o.oSmtp.Dispose()
                    End Try
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub SmtpSenderAfterARefusedConnectLeavesTheSlot()
        ' the next sender gets the same pool slot and runs its dialogue alone
        Dim sPort As String = Nothing
        Using oPeer As cChildProgram = StartSmtpPeer(sPort)
            UiThread.Run(
                Sub()
                    InitPool()
                    Dim oRefused As New cSmtpResult, o As New cSmtpResult
                    Try
                        ' A free port with no listener, so the connection is refused.
                        Assert.True(oRefused.oSmtp.SendEmail("from@test.local", "to@test.local", "127.0.0.1:" & cChildProgram.FreePort(), "", "", "Refused", "Body"))
                        Assert.True(UiThread.WaitFor(AddressOf oRefused.Done, 10000), oRefused.sStatus)
                        ' 10061 is the Winsock code for a refused connection.
                        Assert.Contains("10061", oRefused.sStatus)
                        ' The second sender must run its own dialogue to the end and deliver its
                        ' mail after the refused one.
                        Assert.True(o.oSmtp.SendEmail("from@test.local", "to@test.local", "127.0.0.1:" & sPort, "", "", "Second", "Body"))
                        Assert.True(UiThread.WaitFor(AddressOf o.Done, 10000), o.sStatus)
                        Assert.Equal(SmtpSender.SMTP_STATUS.SMTPSTAT_Email_was_sent_successful, o.eStat)
                        Assert.True(oPeer.WaitOut("Subject: Second"), oPeer.Output)
                    Finally
                        oRefused.oSmtp.Dispose()
                        o.oSmtp.Dispose()
                    End Try
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub SmtpSenderWithoutPortUsesPort25()
        ' the SMTP port 25 needs root (as on this machine)
        Dim sPort As String = "25"
        Using oPeer As cChildProgram = StartSmtpPeer(sPort)
            UiThread.Run(
                Sub()
                    InitPool()
                    Dim o As New cSmtpResult
                    Try
                        ' No ":port" in the server string; the check can only reach the peer if
                        ' the sender uses port 25 by default.
                        Assert.True(o.oSmtp.CheckServer("127.0.0.1", "", ""))
                        Assert.True(UiThread.WaitFor(AddressOf o.Done, 10000), o.sStatus)
                        Assert.Equal(SmtpSender.SMTP_STATUS.SMTPSTAT_Connection_to_SMTP_server_is_OK, o.eStat)
                    Finally
                        o.oSmtp.Dispose()
                    End Try
                End Sub)
        End Using
    End Sub

    Private Class cFormResult
        Public WithEvents frm As New SmtpConfigForm
        ''' <summary>
        ''' Counts evEmailSent; the test expects exactly the two queued mails.
        ''' </summary>
        Public iSent As Integer = 0
        Public bAllSent As Boolean = False
        ''' <summary>
        ''' Holds the last error text, such as the refusal of the third mail.
        ''' </summary>
        Public sError As String = Nothing
        Private Sub frm_evEmailSent() Handles frm.evEmailSent
            iSent += 1
        End Sub
        Private Sub frm_evAllEmailsSent() Handles frm.evAllEmailsSent
            bAllSent = True
        End Sub
        Private Sub frm_evError(sErrMessage As String) Handles frm.evError
            sError = sErrMessage
        End Sub
    End Class

    ''' <summary>The dialog's check-server test mail and a queue of two mails; bTls: STARTTLS with a self-signed certificate.</summary>
    Private Shared Sub RunSmtpDialog(ByVal bTls As Boolean)
        Dim sArgs As String = ""
        If bTls Then
            Dim sCert As String = Path.Combine(Path.GetTempPath(), "telveren-smtp-cert.pem")
            Dim sKey As String = Path.Combine(Path.GetTempPath(), "telveren-smtp-key.pem")
            Using oSsl As New cChildProgram("openssl", "req -x509 -newkey rsa:2048 -nodes -days 1 -subj /CN=127.0.0.1 -keyout """ & sKey & """ -out """ & sCert & """")
                ' Waits up to 30 s for openssl to finish before the files are passed on.
                UiThread.WaitFor(Function() oSsl.HasExited, 30000)
            End Using
            ' Both paths are quoted for the peer's command line.
            sArgs = """" & sCert & """ """ & sKey & """"
        End If
        Dim sPort As String = Nothing
        Using oPeer As cChildProgram = StartSmtpPeer(sPort, sArgs)
            UiThread.Run(
                Sub()
                    Dim o As New cFormResult
                    Try
                        With o.frm
                            .tbSmtpServer.Text = "127.0.0.1"
                            ' The dialog gets the peer's port and the credentials u and p that
                            ' StartSmtpPeer gives the peer.
                            .NudSmtpPort.Value = CInt(sPort)
                            .tbSmtpUsr.Text = "u"
                            .tbSmtpPwd.Text = "p"
                            .tbEmailFrom.Text = "from@test.local"
                            .tbEmailTo.Text = "to@test.local"
                            .chbSmtpTLS.Checked = bTls
                            ' Accepting all certificates is only switched on with TLS, where the
                            ' peer's certificate is self-signed.
                            .chbAcceptAllServerCertificates.Checked = bTls
                            .SecurityProtocolTypeSelector.Text = "Tls12"
                            .chbEnable.Checked = True
                            .Show()
                            ' Sends the check-server test mail; the button turns Lime or Red when
                            ' it is done.
                            .cbCheckServer.PerformClick()
                            ' Waits for either colour, then checks the status text, so a failure
                            ' shows its status instead of a timeout.
                            Assert.True(UiThread.WaitFor(Function() .cbCheckServer.BackColor = Color.Lime OrElse .cbCheckServer.BackColor = Color.Red, 20000), .Status)
                            Assert.Equal("Test E-Mail sent OK!", .Status)
                            Assert.True(oPeer.WaitOut("Acc Test Mail"), oPeer.Output)
                            ' Reset so the wait further down reacts only to the queue sent in this
                            ' step.
                            o.bAllSent = False
                            Assert.True(.SendEmail("Slow first mail", "first body"))
                            Assert.True(.SendEmail("Second mail", "second body"))
                            ' The first mail is being sent and the second waits in the queue.
                            Assert.True(.IsBusy)
                            ' a mail asked for while the first is being sent is refused; the first and the queued one go on
                            Assert.True(UiThread.WaitFor(Function() .Status.Contains("in progress"), 5000), .Status)
                            ' A third mail while the first is in progress is refused at once; the
                            ' error text is checked after the queue is done.
                            Assert.False(.SendEmail("Refused mail", "refused body"))
                            ' Up to 30 s for both queued mails; evAllEmailsSent sets bAllSent.
                            Assert.True(UiThread.WaitFor(Function() o.bAllSent, 30000), .Status)
                            Assert.Equal("Couldn't send email 'Refused mail' to to@test.local because SMTP connection is busy", o.sError)
                            Assert.Equal(2, o.iSent)
                            Assert.Equal("E-Mail sent OK!", .Status)
                            Assert.Contains("Subject: Second mail", oPeer.Output)
                            ' The TLS flag in the peer's log matches the dialog's TLS setting.
                            Assert.Contains("MAIL FROM:from@test.local TO:to@test.local TLS:" & bTls.ToString, oPeer.Output)
                            If bTls Then
                                ' the dialog accepts all certificates for its own mails only: another client of the program checks them
                                Dim oOther As New Mail.SmtpClient("127.0.0.1", CInt(sPort)) With {.EnableSsl = True}
                                Assert.ThrowsAny(Of Exception)(Sub() oOther.Send("from@test.local", "to@test.local", "Other", "other body"))
                            End If
                        End With
                    Finally
                        ' The form is disposed in Finally even when an assertion failed.
                        o.frm.Dispose()
                    End Try
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub SmtpDialogPlain()
        ' Without TLS, the peer logs TLS False.
        RunSmtpDialog(False)
    End Sub

    <Fact>
    Public Sub SmtpDialogStartTls()
        ' With STARTTLS and a certificate created for this run.
        RunSmtpDialog(True)
    End Sub

#End Region

End Class
