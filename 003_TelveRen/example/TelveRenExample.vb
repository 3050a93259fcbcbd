' Example host of TelveRen (003): the part of a program that uses it - the library's start, the TCP pool and a
' listener on the port of the command line whose connections are served over HTTP from the folder www beside the
' program (RcpSvrHttp) - and the TCP manager window with a row for each connection. Closing the window ends it.
'   mono TelveRenExample.exe <port> [<address>]
Imports AccVbLib.AccVbLib
Imports TelveRen

Module TelveRenExample

    Private m_sHttpRootDir As String

    <STAThread()> Public Sub Main()
        AccVb_Init("TelveRenExample", "", "", True, ";", Nothing)
        m_sHttpRootDir = IO.Path.Combine(Application.StartupPath, "www")
        TcpMgr.Init(Nothing, 10)
        AddHandler TcpMgr.evAddRcpModules, AddressOf AddRcpModulesHandler
        AddHandler TcpMgr.FormClosing, Sub() AccVb_Terminate("TCP manager window closed")
        AccVb_AppIsRunning()
        ' without a port the listen fails: a message window shows the error, not the row
        With My.Application.CommandLineArgs
            TcpMgr.Listen(If(.Count > 0, .Item(0), ""), If(.Count > 1, .Item(1), ""))
        End With
        Application.Run(TcpMgr)
    End Sub

    ' each incoming connection gets an HTTP server module, which takes it on its first GET
    Private Sub AddRcpModulesHandler(ByVal lstRcp As List(Of IRcp))
        lstRcp.Add(New RcpSvrHttp(m_sHttpRootDir))
    End Sub

End Module
