Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports LorvoRia

''' <summary>
''' The stand-in BQA host and the example host signed on to it, as the README starts them.
''' </summary>
Public Class cBqaSession
    Implements IDisposable

    ''' <summary>
    ''' Both processes get this password: RcpPeer as its pwd=, the example as its pwd= for the RCP
    ''' login, so the example signs on with the password the peer was started with.
    ''' </summary>
    Public Const cnstPwd As String = "bqa-test-pwd"
    ''' <summary>
    ''' Taken once, when the field initialiser runs before the constructor body; the peer listens on
    ''' this port and the example and the image clients of later facts all connect to it.
    ''' </summary>
    Public ReadOnly sPort As String = cChildProgram.FreePort()
    Public ReadOnly oPeer As cChildProgram
    Public ReadOnly oClient As cChildProgram

    Public Sub New()
        oPeer = New cChildProgram("RcpPeer.exe", "ipa=127.0.0.1 port=" & sPort & " pwd=" & cnstPwd)
        ' Waits up to 20 s for the peer's listen line, so that the example does not dial before
        ' the port is open; the peer's output so far becomes the failure message.
        Assert.True(oPeer.WaitOut("RcpPeer listens", 20000), "RcpPeer.exe did not start: " & oPeer.Output)
        ' bqa=1 selects the index that the pushes with idx=1 address; so= and bq= become the
        ' object and source of every image, with the Ü checked on both sides later.
        oClient = New cChildProgram("LorvoRiaExample.exe", "tcp=ipa=127.0.0.1 ipp=" & sPort & " pwd=" & cnstPwd & " bqa=1 so=Obj-Ü bq=Cam1")
        ' Sign-on counts as done only when the peer has logged both the connect line and its OK
        ' reply; both outputs go into the message.
        Assert.True(oPeer.WaitOut("typ=connect", 20000) AndAlso oPeer.WaitOut("--> connect OK", 20000), "no sign-on:" & vbLf & oPeer.Output & vbLf & oClient.Output)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oClient.Dispose()
        oPeer.Dispose()
    End Sub
End Class

''' <summary>
''' The jobs of a BQA client: the example host (a cMainBqaClnt with its cAppBqaClient) against the stand-in
''' BQA host, whose output shows what reached it; the image clients on their own against the stand-in.
''' </summary>
Public Class BqaClientTests
    Implements IClassFixture(Of cBqaSession)

    ''' <summary>
    ''' xUnit creates cBqaSession once for the class and hands the same instance to each fact, so
    ''' all facts share one peer and one example process.
    ''' </summary>
    Private ReadOnly m_o As cBqaSession

    Public Sub New(ByVal o As cBqaSession)
        m_o = o
    End Sub

    <Fact>
    Public Sub SignOnLogsInWithPasswordAndSelectsBqa()
        With m_o.oPeer
            ' Only the auth= key is checked, not the value after it.
            Assert.True(.Has("BQA_RCP[") AndAlso .Has("<-- cmd=auth" & vbTab & "auth="), .Output)
            ' bqa=1 here mirrors the bqa=1 argument the example was started with.
            Assert.True(.Has("<-- cmd=select bqa" & vbTab & "bqa=1"), .Output)
            Assert.True(.Has("--> rsp=select bqa OK"), .Output)
            ' The image connection signs on to the same port as well, and the peer tags its lines
            ' with EITP2[.
            Assert.True(.Has("EITP2[") AndAlso .Has("--> connect OK"), .Output)
        End With
    End Sub

    <Fact>
    Public Sub PushesReachOnlyTheirInstance()
        ' The example's only form is numbered 1 by Prolog, so the push for idx=2 must not appear
        ' in its output.
        m_o.oPeer.Send("vbr idx=2 url=http://127.0.0.1/other")
        m_o.oPeer.Send("vbr idx=1 url=http://127.0.0.1/mine")
        ' The cmd push is sent last and awaited, so the url lines of the earlier pushes are
        ' expected to be logged by the time "cmd hello" appears.
        m_o.oPeer.Send("vbr idx=1 cmd=hello")
        Assert.True(m_o.oClient.WaitOut("cmd hello", 20000), m_o.oClient.Output)
        Assert.True(m_o.oClient.Has("url http://127.0.0.1/mine"), m_o.oClient.Output)
        Assert.False(m_o.oClient.Has("url http://127.0.0.1/other"), m_o.oClient.Output)
    End Sub

    <Fact>
    Public Sub StatusReachesBqaAsEvent()
        m_o.oPeer.Send("vbr idx=1 url=http://127.0.0.1/status")
        ' Me_evBqaClntUrl answers each url with SendStatus("url " & url); the peer must log it as
        ' an event for idx 1 with typ=status and the text unchanged.
        Assert.True(m_o.oPeer.WaitOut("<-- cmd=event" & vbTab & "idx=1" & vbTab & "typ=status" & vbTab & "txt=url http://127.0.0.1/status", 20000), m_o.oPeer.Output)
    End Sub

    <Fact>
    Public Sub ImageIsSentOverEitp2AndAcknowledged()
        ' The snapshot command makes the example's EventhandlerBqaClntCmd call SendSnapshot, which
        ' sends a PNG of its window.
        m_o.oPeer.Send("vbr idx=1 cmd=snapshot")
        Assert.True(m_o.oClient.WaitOut("image acknowledged: so=Obj-Ü bq=Cam1", 20000), m_o.oClient.Output & vbLf & m_o.oPeer.Output)
        ' The tab-delimited fields pin so and bq exactly and check the type field and that a
        ' length field follows.
        Assert.True(m_o.oPeer.Has("<-- so=Obj-Ü" & vbTab & "bq=Cam1" & vbTab) AndAlso m_o.oPeer.Has(vbTab & "type=1" & vbTab & "imglen="), m_o.oPeer.Output)
    End Sub

    <Fact>
    Public Sub EndOnOrderLogsOutAndEndsProgram()
        ' A session of its own, on a new free port, because the end order stops its example; the
        ' shared fixture stays up for the other facts.
        Using oEnd As New cBqaSession
            ' without idx: the order concerns every instance
            oEnd.oPeer.Send("vbr cmd=end")
            ' The checks follow the expected order: logout at the peer, then "terminated" from
            ' evTerminate, then the process exits within 10 s.
            Assert.True(oEnd.oPeer.WaitOut("<-- cmd=logout", 20000), oEnd.oPeer.Output)
            Assert.True(oEnd.oClient.WaitOut("terminated", 20000), oEnd.oClient.Output)
            Assert.True(oEnd.oClient.WaitForExit(10000), oEnd.oClient.Output)
        End Using
    End Sub

    ''' <summary>
    ''' Two images in a row: the acknowledgement of the first arrives when the second is pending.
    ''' </summary>
    <Fact>
    Public Sub AcknowledgementOfAnotherImageIsReported()
        UiThread.Run(
            Sub()
                Dim oClnt As New ImageTransferClient
                Dim losError As New List(Of String)
                Dim losSent As New List(Of String)
                AddHandler oClnt.evError, Sub(sMsg) losError.Add(sMsg)
                AddHandler oClnt.evImgSent, Sub(sSo, sBq, sTc, eType) losSent.Add(sTc)
                Try
                    Assert.True(oClnt.Connect("127.0.0.1", m_o.sPort))
                    Assert.True(UiThread.WaitFor(Function() oClnt.IsConnected, 10000))
                    ' Two images with no wait between them, each 4 by 1 with 4 bytes, so that the
                    ' first one's acknowledgement arrives while the second is pending.
                    Assert.True(oClnt.SendImg("Obj2", "Cam2", "T1", 4, 1, VIDEOWINTYP.VWT_ALRM, {1, 2, 3, 4}))
                    Assert.True(oClnt.SendImg("Obj2", "Cam2", "T2", 4, 1, VIDEOWINTYP.VWT_ALRM, {5, 6, 7, 8}))
                    Assert.True(UiThread.WaitFor(Function() losSent.Count > 0, 10000))
                    ' Only T2 is reported through evImgSent; T1's acknowledgement comes through
                    ' evError, whose text must name Obj2:Cam2:T1 as checked below.
                    Assert.Equal({"T2"}, losSent)
                    Assert.Single(losError)
                    Assert.True(losError(0).Contains("Obj2:Cam2:T1->0"), losError(0))
                Finally
                    ' In Finally, so that the connection to the shared peer ends even when an
                    ' assert fails.
                    oClnt.Disconnect()
                    oClnt.Dispose()
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub OldEitpClientSendsImageAndGetsAcknowledgement()
        UiThread.Run(
            Sub()
                Dim oClnt As New cRcpClntEitp
                Dim losSent As New List(Of String)
                AddHandler oClnt.evImgSent, Sub(sSo, sBq, sTc, eType) losSent.Add(sSo & ":" & sBq & ":" & sTc & "->" & eType.ToString)
                Try
                    Assert.True(oClnt.Connect("127.0.0.1", m_o.sPort))
                    Assert.True(UiThread.WaitFor(Function() oClnt.IsConnected, 10000))
                    ' The old client's SendImg takes no width or height; the payload is the ASCII
                    ' bytes of "image".
                    Assert.True(oClnt.SendImg("Obj3", "Cam3", "T3", VIDEOWINTYP.VWT_HIST, Text.Encoding.ASCII.GetBytes("image")))
                    Assert.True(UiThread.WaitFor(Function() losSent.Count > 0, 10000), m_o.oPeer.Output)
                    ' eType.ToString gives the enum member's name, so the acknowledgement must
                    ' carry VWT_HIST back.
                    Assert.Equal("Obj3:Cam3:T3->VWT_HIST", losSent(0))
                Finally
                    oClnt.Disconnect()
                    oClnt.Dispose()
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' The old EITP carries the image as text: against a listener of the test, every byte value arrives unchanged
    ''' and imglen counts the bytes.
    ''' </summary>
    <Fact>
    Public Sub OldEitpClientSendsEveryByteValueUnchanged()
        ' The values 0 to 255 three times over, so every byte value occurs.
        Dim abyImg() As Byte = Enumerable.Range(0, 768).Select(Function(i) CByte(i Mod 256)).ToArray
        ' one character per byte
        Dim oLatin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
        UiThread.Run(
            Sub()
                Dim oLsn As New TcpListener(IPAddress.Loopback, 0)
                oLsn.Start()
                ' The accept is started before Connect, so the client's connection is taken when
                ' it arrives.
                Dim oAccept As Threading.Tasks.Task(Of TcpClient) = oLsn.AcceptTcpClientAsync()
                Dim oClnt As New cRcpClntEitp
                Try
                    Assert.True(oClnt.Connect("127.0.0.1", CStr(CType(oLsn.LocalEndpoint, IPEndPoint).Port)))
                    Assert.True(UiThread.WaitFor(Function() oAccept.IsCompleted, 10000))
                    Dim oStream As NetworkStream = oAccept.Result.GetStream
                    Dim sIn As String = ""
                    ' Each call appends whatever has arrived to sIn and returns all of it so far,
                    ' so every WaitFor poll reads on.
                    Dim Received As Func(Of String) =
                        Function()
                            Dim ab(4095) As Byte
                            Do While oStream.DataAvailable
                                sIn &= oLatin1.GetString(ab, 0, oStream.Read(ab, 0, ab.Length))
                            Loop
                            Return sIn
                        End Function
                    Assert.True(UiThread.WaitFor(Function() Received().EndsWith(" to EITP" & vbCrLf), 10000), sIn)
                    ' 12 is the byte count of "connect OK" and CRLF: 10 characters plus 2.
                    oStream.Write(oLatin1.GetBytes("connect OK" & vbCrLf), 0, 12)
                    Assert.True(UiThread.WaitFor(Function() oClnt.IsConnected, 10000))
                    Assert.True(oClnt.SendImg("Obj4", "Cam4", "T4", VIDEOWINTYP.VWT_LIVE, abyImg))
                    Dim sEnd As String = "magic code=EBÜS Bildübertragung Ende" & vbCrLf
                    Assert.True(UiThread.WaitFor(Function() Received().EndsWith(sEnd), 10000), sIn)
                    ' The length field must say 768 and be followed by the raw bytes, one Latin-1
                    ' character each, then the end line, so no byte was changed or escaped.
                    Assert.EndsWith(vbTab & "imglen=768" & vbCrLf & oLatin1.GetString(abyImg) & sEnd, sIn)
                Finally
                    oClnt.Disconnect()
                    oClnt.Dispose()
                    oLsn.Stop()
                End Try
            End Sub)
    End Sub

End Class
