' Stand-in for the programs and devices this project talks to in the field, which are not here: the video
' workstations (AMS_RCP), the BQA host (BQA_RCP, EITP2, EITP) and a Mimetra device. Built on TelveRen's own
' server side: TcpMgr listens on the address and port of the command line and hands each accepted connection
' a fresh set of protocol modules; the one that recognises the first line serves it. Every line received and
' sent is written to the standard output; "vbr ..." lines typed on the standard input go to the BQA clients.
Imports System.Threading
Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports TelveRen

Public Module RcpPeer

    Private Const cnstUsage As String =
        "RcpPeer ipa=<127.x.x.x> port=<n> [pwd=<RCP password>] [reject] [delay=<s>] [musr=<user>] [mpwd=<password>]" & vbLf &
        "  pwd     password of the AMS_RCP and BQA_RCP logins (empty: no authentication)" & vbLf &
        "  reject  the workstation rejects each call; delay=<s>: it accepts a call only after s seconds" & vbLf &
        "  musr, mpwd  user and password of the Mimetra login" & vbLf &
        "stdin: vbr idx=<n> url=<u> | vbr idx=<n> cmd=<c>  (items separated by blanks or tabs) goes to every BQA client; quit ends"

    ' Settings of the command line, read by the protocol modules
    Friend m_sRcpPwd As String = ""
    Friend m_bRejectCall As Boolean = False
    Friend m_iAcceptDelaySec As Integer = 0
    Friend m_sMimetraUsr As String = ""
    Friend m_sMimetraPwd As String = ""

    Private m_oSync As WindowsFormsSynchronizationContext

    <STAThread>
    Public Function Main(ByVal asArgs() As String) As Integer
        Dim sIpa As String = "127.0.0.1"
        Dim sPort As String = ""
        For Each sArg As String In asArgs
            Dim iPos As Integer = InStr(sArg, "=")
            Dim sValue As String = If(iPos > 0, Mid(sArg, iPos + 1), "")
            Select Case LCase(If(iPos > 0, Left(sArg, iPos - 1), sArg))
                Case "ipa" : sIpa = sValue
                Case "port" : sPort = sValue
                Case "pwd" : m_sRcpPwd = sValue
                Case "reject" : m_bRejectCall = True
                Case "delay" : m_iAcceptDelaySec = AccVb_String2Int32(sValue)
                Case "musr" : m_sMimetraUsr = sValue
                Case "mpwd" : m_sMimetraPwd = sValue
                Case Else
                    Console.Error.WriteLine("unknown argument '" & sArg & "'" & vbLf & cnstUsage)
                    Return 1
            End Select
        Next
        ' loopback only
        Dim oIpa As Net.IPAddress = Nothing
        If Len(sPort) = 0 OrElse Not Net.IPAddress.TryParse(sIpa, oIpa) OrElse Not Net.IPAddress.IsLoopback(oIpa) Then
            Console.Error.WriteLine(cnstUsage)
            Return 1
        End If

        ' the log file (log/RcpPeer_<date>.log) also gets the data trace of every connection
        LogMgr.MaxLogEntryType = cLogMgr.LT_DEBUGGING_DETAILS
        AddHandler evMsg, AddressOf MsgHandler
        TcpMgr.Init(Text.Encoding.GetEncoding(1252), 25)
        AddHandler TcpMgr.evAddRcpModules, AddressOf AddRcpModulesHandler
        AddHandler TcpMgr.evError, AddressOf TcpMgrErrorHandler
        If TcpMgr.Listen(sPort, sIpa) Is Nothing Then
            Console.Error.WriteLine("RcpPeer could not listen on " & sIpa & ":" & sPort)
            Return 2
        End If
        Console.WriteLine("RcpPeer listens on " & sIpa & ":" & sPort & " for AMS_RCP, BQA_RCP, EITP2, EITP and Mimetra" &
                          If(Len(m_sRcpPwd) <> 0, ", RCP password set", "") &
                          If(m_bRejectCall, ", rejects calls", "") &
                          If(m_iAcceptDelaySec > 0, ", accepts calls after " & m_iAcceptDelaySec & " s", ""))

        ' lines typed on stdin are handled on this (the UI) thread
        m_oSync = New WindowsFormsSynchronizationContext
        Dim oStdin As New Thread(AddressOf ReadStdin) With {.IsBackground = True}
        oStdin.Start()
        Application.Run()
        Return 0
    End Function

    ''' <summary>
    ''' Each accepted connection gets one fresh module per protocol; the module that recognises the
    ''' first line keeps the connection, the dispatcher disposes the others.
    ''' </summary>
    Private Sub AddRcpModulesHandler(ByVal lstRcp As List(Of IRcp))
        lstRcp.Add(New cPeerAmsRcp)
        lstRcp.Add(New cPeerBqaRcp)
        lstRcp.Add(New cPeerEitp2)
        lstRcp.Add(New cPeerEitp)
        lstRcp.Add(New cPeerMimetra)
    End Sub

    ''' <summary>
    ''' Messages of the library and of TelveRen (e.g. a failed authentication) also go to the output;
    ''' the library shows and logs them as usual.
    ''' </summary>
    Private Sub MsgHandler(ByVal sender As Object, ByRef e As MsgEventArgs)
        Console.WriteLine("message from " & e.sModule & ": " & e.sMsg)
    End Sub

    Private Sub TcpMgrErrorHandler(ByVal sender As ctlTcpRcp, ByRef sErrMsg As String)
        Console.WriteLine("TcpMgr error: " & sErrMsg)
    End Sub

    ''' <summary>
    ''' One line of the output: protocol, connection index, direction ("&lt;--" received, "--&gt;"
    ''' sent, "--" note) and the line without its line end.
    ''' </summary>
    Friend Sub PeerOut(ByVal sRcpName As String, ByVal iTcpIndex As Integer, ByVal sDir As String, ByVal sLine As String)
        Console.WriteLine(sRcpName & "[" & iTcpIndex & "] " & sDir & " " & sLine.TrimEnd(ControlChars.Cr, ControlChars.Lf))
    End Sub

    ''' <summary>
    ''' The lines of sent data, one output line each.
    ''' </summary>
    Friend Sub PeerOutSent(ByVal sRcpName As String, ByVal iTcpIndex As Integer, ByVal sData As String)
        For Each sLine As String In Split(Replace(sData, vbCrLf, vbLf), vbLf)
            If Len(sLine) Then PeerOut(sRcpName, iTcpIndex, "-->", sLine)
        Next
    End Sub

    Private Sub ReadStdin()
        Do
            Dim sLine As String = Console.ReadLine()
            If sLine Is Nothing Then Exit Do
            m_oSync.Post(AddressOf StdinLineHandler, sLine)
        Loop
    End Sub

    Private Sub StdinLineHandler(ByVal oLine As Object)
        Dim asItems() As String = CStr(oLine).Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        If asItems.Length = 0 Then Exit Sub
        Select Case LCase(asItems(0))
            Case "vbr"
                cPeerBqaRcp.SendVbr(String.Join(vbTab, asItems, 1, asItems.Length - 1))
            Case "quit"
                AccVb_Terminate("quit")
            Case Else
                Console.WriteLine("RcpPeer does not know '" & CStr(oLine) & "'" & vbLf & cnstUsage)
        End Select
    End Sub

End Module
