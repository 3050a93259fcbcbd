Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' The TCP pool and the RCP link over it on 127.0.0.1: a client on cRcpClntNplBase against a
''' server module on cRcpSvrNplBase, which TcpMgr hands out (evAddRcpModules) for each accepted
''' connection of its listener.
''' </summary>
Public Class RcpTests

    Private Const cnstPool As Integer = 20
    Private Const cnstRcpName As String = "TEST_RCP"
    ''' <summary>
    ''' cnstPwd is what the server module hands out in evGetRcpPassword; a client that passes any
    ''' other string to RcpConnect is expected to be refused.
    ''' </summary>
    Private Const cnstRcpKey As String = "<RCP_KEY>"
    Private Const cnstPwd As String = "rcp-test-pwd"

    ' server module: asks for the password, answers one product command
    Private Class cTestSvr
        Inherits cRcpSvrNplBase
        ''' <summary>
        ''' The pool, not the test, creates the server module, so each constructor stores itself
        ''' here; this lets a test reach the server end of the latest link. Being Shared, it holds
        ''' the last instance across tests too.
        ''' </summary>
        Public Shared s_oLast As cTestSvr
        Public Sub New()
            MyBase.New("Test Server", cnstRcpName, cnstRcpKey)
            s_oLast = Me
        End Sub
        Public Function IsEncrypted() As Boolean
            Return Tcp IsNot Nothing AndAlso Tcp.IsEncrypted
        End Function
        Private Sub Me_evGetRcpPassword(ByRef sPwd As String, ByRef bPwdEncryption As Boolean) Handles MyBase.evGetRcpPassword
            sPwd = cnstPwd
            bPwdEncryption = True
        End Sub
        ''' <summary>
        ''' Only the command "get answer" is answered, and bProcessed stays False for any other.
        ''' Passing sCmdId to RcpRespond ties the reply to the client's command id, such as "8".
        ''' </summary>
        Private Sub Me_evRcpLineReceived(ByRef sLine As String, ByRef sCmd As String, ByRef sCmdId As String, ByRef bProcessed As Boolean) Handles MyBase.evRcpLineReceived
            If sCmd = "get answer" Then bProcessed = RcpRespond("get answer OK", sCmdId)
        End Sub
    End Class

    Private Class cTestClnt
        Inherits cRcpClntNplBase
        ''' <summary>
        ''' These fields are set by the event handlers below and polled through UiThread.WaitFor by
        ''' the test bodies; an empty string means nothing has arrived yet.
        ''' </summary>
        Public bLoginOk As Boolean = False
        Public sReply As String = ""
        Public sDisconnect As String = ""
        Public Sub New()
            MyBase.New("Test Client", cnstRcpName, "tester", cnstRcpKey, "")
        End Sub
        Public Function IsEncrypted() As Boolean
            Return Tcp IsNot Nothing AndAlso Tcp.IsEncrypted
        End Function
        Private Sub Me_evRcpLoginOk() Handles MyBase.evRcpLoginOk
            bLoginOk = True
        End Sub
        Private Sub Me_evRcpLineReceived(ByRef sLine As String, ByRef sRsp As String, ByRef sCmdId As String, ByRef bProcessed As Boolean) Handles MyBase.evRcpLineReceived
            sReply = sRsp
            bProcessed = True
        End Sub
        ''' <summary>
        ''' ToString gives the enum member's name, for example "DCR_AUTHFAILED", which is the text
        ''' WrongPasswordIsRefused compares against.
        ''' </summary>
        Private Sub Me_evRcpDisconnectX(ByVal eReason As DISCONNECTREASON, ByRef sReason As String) Handles MyBase.evRcpDisconnectX
            sDisconnect = eReason.ToString
        End Sub
    End Class

    ''' <summary>
    ''' While subscribed to TcpMgr.evAddRcpModules, this adds one new cTestSvr for each connection
    ''' the listener accepts.
    ''' </summary>
    Private Shared Sub AddServerModule(ByVal lstRcp As List(Of IRcp))
        lstRcp.Add(New cTestSvr)
    End Sub

    ''' <summary>
    ''' Listens on a free loopback port, lets a client connect with sPwd and runs a on the UI thread.
    ''' </summary>
    Private Shared Sub WithLink(ByVal bEncrypt As Boolean, ByVal sPwd As String, ByVal a As Action(Of cTestClnt))
        UiThread.Run(
            Sub()
                ' Binding to port 0 lets the OS pick a free port; the listener is stopped again so
                ' TcpMgr can listen on that port.
                TcpMgr.Init(Nothing, cnstPool)
                Dim oFree As New TcpListener(IPAddress.Loopback, 0)
                oFree.Start()
                Dim sPort As String = CStr(CType(oFree.LocalEndpoint, IPEndPoint).Port)
                oFree.Stop()
                Dim oListen As ctlTcpRcp = TcpMgr.Listen(sPort, "127.0.0.1")
                Assert.NotNull(oListen)
                ' The handler is added before the client connects, so the accepted connection
                ' already gets its server module.
                AddHandler TcpMgr.evAddRcpModules, AddressOf AddServerModule
                Dim oClnt As New cTestClnt
                Try
                    ' A True result only means the connect started; login success or failure
                    ' arrives later through the client's events.
                    Assert.True(oClnt.RcpConnect("127.0.0.1", "localhost", sPort, sPwd, Nothing, 30, bEncrypt))
                    a(oClnt)
                Finally
                    ' The handler is removed first so connections in later tests get no cTestSvr.
                    ' Then the client logs out, and the test waits up to 5 s for CONSTAT_CLOSED
                    ' before it disposes the client and closes the listener.
                    RemoveHandler TcpMgr.evAddRcpModules, AddressOf AddServerModule
                    oClnt.RcpLogout()
                    UiThread.WaitFor(Function() oClnt.RcpGetConStat = cRcpClntNplBase.CONSTAT.CONSTAT_CLOSED, 5000)
                    oClnt.Dispose()
                    oListen.Disconnect()
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub EncryptedExchange()
        WithLink(True, cnstPwd,
                 Sub(oClnt)
                     ' If login never happens, the failure message carries the disconnect reason
                     ' that was recorded.
                     Assert.True(UiThread.WaitFor(Function() oClnt.bLoginOk, 10000), "no login: " & oClnt.sDisconnect)
                     Assert.True(oClnt.IsEncrypted())
                     Assert.True(cTestSvr.s_oLast.IsEncrypted())
                     Assert.True(oClnt.RcpSendCmd("get answer", "8"))
                     Assert.True(UiThread.WaitFor(Function() oClnt.sReply <> "", 5000))
                     Assert.Equal("get answer OK", oClnt.sReply)
                 End Sub)
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefused()
        WithLink(False, "wrong",
                 Sub(oClnt)
                     ' With the wrong password, the test expects a disconnect event, not a login.
                     Assert.True(UiThread.WaitFor(Function() oClnt.sDisconnect <> "", 10000))
                     Assert.Equal("DCR_AUTHFAILED", oClnt.sDisconnect)
                     Assert.False(oClnt.bLoginOk)
                 End Sub)
    End Sub

End Class
