Imports Xunit
Imports AccVbLib.AccVbLib

''' <summary>
''' The CommandShell's jobs as the program runs them: cApp's last start stage reads the command line and opens
''' the job window (frmCmdCtrl), with one line (ctlVaLine, cRcpClntShell) per host of a test host table:
''' KI1 this PC, VA1 and VA2 stand-in workstations (stubs/RcpPeer) on 127.0.5.2 and 127.0.5.3, each test on
''' its own port. The job window is disposed, not closed, before its end would end the process (AccVb_Terminate).
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' A stand-in workstation (RcpPeer.exe) in its own process; its output is what it received and sent.
    ''' </summary>
    Private Shared Function Peer(ByVal sIpa As String, ByVal iPort As Integer, Optional ByVal sArgs As String = "") As cChildProgram
        Peer = New cChildProgram("RcpPeer.exe", "ipa=" & sIpa & " port=" & iPort & " " & sArgs)
        Peer.WaitOut("listens", 20000)
        Assert.Contains("listens", Peer.Output)
    End Function

    ''' <summary>The commands a stand-in received, without the handshake and alive, comma-separated.</summary>
    Private Shared Function Cmds(ByVal oPeer As cChildProgram) As String
        Return String.Join(",", oPeer.Output.Split(ControlChars.Lf).Where(Function(s) s.Contains("<-- cmd=")).Select(Function(s) s.Substring(s.IndexOf("cmd=") + 4).Split(ControlChars.Tab)(0)).Where(Function(s) s <> "get version" AndAlso s <> "login" AndAlso s <> "auth" AndAlso s <> "alive"))
    End Function

    Private Shared ReadOnly Property JobWindow As frmCmdCtrl
        Get
            Return Global.MelsaNia.My.MyProject.Forms.frmCmdCtrl
        End Get
    End Property

    Private Shared ReadOnly Property HelpWindow As frmMain
        Get
            Return Global.MelsaNia.My.MyProject.Forms.frmMain
        End Get
    End Property

    Private Shared Function HostLines(ByVal iPort As Integer) As String()
        Return {"KI1;127.0.0.1;KI;;", "VA1;127.0.5.2;VA;" & iPort & ";", "VA2;127.0.5.3;VA,AE;" & iPort & ";"}
    End Function

    ''' <summary>
    ''' The program started once (as Sub Main does), the command line given and the test host table loaded:
    ''' its evHostTabReady runs cApp's last start stage again, which opens the window the command line chooses.
    ''' A job window left from before is disposed first, so that its lines stop calling, and the help window
    ''' hidden (the tests leave it hidden).
    ''' </summary>
    Private Shared Sub LoadHosts(ByVal sCmdLine As String, ByVal iPort As Integer)
        If Common.CommandApp Is Nothing Then
            Common.CommandApp = New cApp()
            Common.CommandApp.Prolog()
            Assert.True(UiThread.WaitFor(Function() AccVb_AppStatus = APPSTATUS.APP_STATUS_STARTED, 10000))
        End If
        Global.MelsaNia.My.MyProject.Forms.frmCmdCtrl = Nothing
        HelpWindow.Hide()
        AccVb_CmdLineArgs.sList = sCmdLine
        Dim sHostTab As String = IO.Path.Combine(IO.Path.GetTempPath(), "JobTests_hosts.txt")
        IO.File.WriteAllLines(sHostTab, HostLines(iPort))
        TelveRen.HostTab.Check(sHostTab, AccFileMgr.DynDir.GetDirPath(5) & "HostServices.csv", "KI", "23", "")
        Assert.True(UiThread.WaitFor(Function() If(Len(sCmdLine), CType(JobWindow, Form), HelpWindow).Visible, 10000))
    End Sub

    ''' <summary>
    ''' Runs the job until bDone holds (at most 8 s: the window ends the program 10 s after the job's end).
    ''' </summary>
    Private Shared Sub RunJob(ByVal sCmdLine As String, ByVal iPort As Integer, ByVal bDone As Func(Of Boolean))
        UiThread.Run(Sub()
                         LoadHosts(sCmdLine, iPort)
                         Try
                             Assert.True(UiThread.WaitFor(bDone, 8000), JobWindow.labTitle.Text & vbLf & JobWindow.rtbInfo.Text)
                         Finally
                             Global.MelsaNia.My.MyProject.Forms.frmCmdCtrl = Nothing
                         End Try
                     End Sub)
    End Sub

    <Fact>
    Public Sub Alarm_FirstAcceptingWorkstationDoesTheJob_TheOtherGetsCancelCall()
        ' VA1 accepts after a second, when VA2 has the call too; each connection closes after its logout
        Using oVa1 = Peer("127.0.5.2", 10121, "delay=1"), oVa2 = Peer("127.0.5.3", 10121, "delay=60")
            Dim sInfo As String = ""
            RunJob("alarm=Title;msg=Text;so=Object;od=Data;bq=Source;time=now;x=10", 10121,
                   Function()
                       sInfo = JobWindow.rtbInfo.Text
                       Return sInfo.Contains("vollständig ausgeführt von VA1") AndAlso oVa1.Has("connection closed") AndAlso oVa2.Has("connection closed")
                   End Function)
            Assert.Equal("call,windowpos,msg,close connection,select so,set od,select bq,alarm,open connection,logout", Cmds(oVa1))
            Assert.Equal("call,cancel call,logout", Cmds(oVa2))
            ' one job item a line
            Assert.Contains(vbLf & "    so=Object" & vbLf, sInfo)
        End Using
    End Sub

    ' the program started as a user starts it: a comma in the job text stays in its item
    <Fact>
    Public Sub Alarm_CommaInJobText_StaysInItsItem()
        Dim sBase As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "JobTests_" & Guid.NewGuid.ToString("N")) & IO.Path.DirectorySeparatorChar
        ' a copy of the program with the test host table
        For Each sFile As String In IO.Directory.GetFiles(sBase, "*.dll").Concat({sBase & "MelsaNia.exe"}).Concat(IO.Directory.GetFiles(sBase & "Acc", "*", IO.SearchOption.AllDirectories))
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sDir & sFile.Substring(sBase.Length)))
            IO.File.Copy(sFile, sDir & sFile.Substring(sBase.Length))
        Next
        IO.Directory.CreateDirectory(sDir & "Network")
        IO.File.WriteAllLines(sDir & "Network/hosts.txt", HostLines(10133))
        Using oVa1 = Peer("127.0.5.2", 10133), oVa2 = Peer("127.0.5.3", 10133),
              oProgram As New cChildProgram(sDir & "MelsaNia.exe", """alarm=Einbruch;msg=Hallo, bitte Tor 1 pruefen;so=Lager;bq=Tor1;va=VA1""")
            Assert.True(oVa1.WaitOut("cmd=logout", 20000), oVa1.Output & oProgram.Output)
            Assert.Contains("cmd=msg" & vbTab & "msg=Hallo, bitte Tor 1 pruefen" & vbTab, oVa1.Output)
            Assert.Equal("call,msg,close connection,select so,select bq,open connection,logout", Cmds(oVa1))
            Assert.DoesNotContain("<--", oVa2.Output)
        End Using
        IO.Directory.Delete(sDir, True)
    End Sub

    <Fact>
    Public Sub Alarm_UnknownVa_FailsAtOnce()
        RunJob("alarm=Title;so=Object;bq=Source;va=VA9", 10122, Function() JobWindow.rtbInfo.Text.Contains("Auftragsbearbeitung gescheitert: VA 'VA9' nicht gefunden!"))
    End Sub

    ' the lines of the hosts left out by ae (never started) do not keep the job from its end
    <Fact>
    Public Sub SwitchingOrder_OnlyTheNamedDisplayUnitIsCalled_JobEnds()
        Using oVa1 = Peer("127.0.5.2", 10123), oVa2 = Peer("127.0.5.3", 10123)
            RunJob("control=1;ae=VA2;so=Object;bq=Source", 10123, Function() JobWindow.labTitle.Text.Contains("erledigt"))
            Assert.Contains("cmd=call" & vbTab & "title=" & vbTab & "type=RDI", oVa2.Output)
            Assert.Equal("call,close connection,select so,select bq,open connection", Cmds(oVa2).Replace(",logout", ""))
            Assert.DoesNotContain("<--", oVa1.Output)
        End Using
    End Sub

    <Theory>
    <InlineData("acceptalarm=uuid-1;mainwindow.deminimize;mainwindow.maketopmost", "cmd=accept call" & vbTab & "alarmuuid=uuid-1" & vbTab & "mainwindow.deminimize=on" & vbTab & "mainwindow.maketopmost=on" & vbTab)>
    <InlineData("closealarm=uuid-2;accept_all_messages;mainwindow.minimize", "cmd=finish alarmhandling" & vbTab & "alarmuuid=uuid-2" & vbTab & "accept_all_messages=true" & vbTab & "mainwindow.minimize=true" & vbTab)>
    Public Sub AcceptOrCloseAlarm_SentWithItsItems(ByVal sCmdLine As String, ByVal sExpected As String)
        Using oVa1 = Peer("127.0.5.2", 10124), oVa2 = Peer("127.0.5.3", 10124)
            RunJob(sCmdLine, 10124, Function() JobWindow.rtbInfo.Text.Contains("vollständig ausgeführt"))
            Assert.Contains(sExpected, oVa1.Output & oVa2.Output)
        End Using
    End Sub

    ' the line of the KI host (no workstation) does not keep the job from its end
    <Fact>
    Public Sub Control_AllWorkstationsGetTheCommands_JobEnds()
        Using oVa1 = Peer("127.0.5.2", 10125), oVa2 = Peer("127.0.5.3", 10125)
            RunJob("control=1;msg=Hallo;multiview=4er;fullscreen=2;ab_so=Obj1", 10125, Function() JobWindow.labTitle.Text.Contains("erledigt"))
            For Each oVa As cChildProgram In {oVa1, oVa2}
                Assert.Equal("multiview,msg,fullscreen,alarmblocker", Cmds(oVa).Replace(",logout", ""))
            Next
        End Using
    End Sub

    ' every workstation rejects: the job is tried once more, then aborted
    <Fact>
    Public Sub Alarm_RejectedEverywhere_RetriedThenAborted()
        Using oVa1 = Peer("127.0.5.2", 10126, "reject"), oVa2 = Peer("127.0.5.3", 10126, "reject")
            RunJob("alarm=Title;so=Object;bq=Source;retries=1", 10126, Function() JobWindow.rtbInfo.Text.Contains("Auftragsbearbeitung wird abgebrochen"))
            Assert.Equal("call,call", Cmds(oVa1))
            Assert.Equal("call,call", Cmds(oVa2))
        End Using
    End Sub

    ' VA2 rejects, then VA1 ends (killed) while its call is pending: VA1's line fails, so the job is tried again
    <Fact>
    Public Sub Alarm_ConnectionEndsWhileCallPending_LineFails_Retried()
        Dim oVa1 As cChildProgram = Peer("127.0.5.2", 10132, "delay=60")
        Using oVa2 = Peer("127.0.5.3", 10132, "reject")
            Dim sInfo As String = ""
            Try
                RunJob("alarm=Title;so=Object;bq=Source;retries=1", 10132,
                       Function()
                           If oVa1 IsNot Nothing AndAlso oVa1.Has("<-- cmd=call") AndAlso JobWindow.Controls.OfType(Of ctlVaLine)().Any(Function(o) o.tbName.Text = "VA2" AndAlso o.tbComment.Text.Contains("abgewiesen")) Then
                               oVa1.Dispose()
                               oVa1 = Nothing
                           End If
                           sInfo = JobWindow.rtbInfo.Text
                           Return Cmds(oVa2) = "call,call"
                       End Function)
            Finally
                If oVa1 IsNot Nothing Then oVa1.Dispose()
            End Try
            Assert.Contains("Auftragsbearbeitung an VA1 gescheitert: Verbindung wurde beendet", sInfo)
        End Using
    End Sub

    <Fact>
    Public Sub Alarm_NeverAccepted_AbortedByTimeout()
        Using oVa1 = Peer("127.0.5.2", 10127, "delay=60"), oVa2 = Peer("127.0.5.3", 10127, "delay=60")
            RunJob("alarm=Title;so=Object;bq=Source;timeout=2", 10127, Function() JobWindow.rtbInfo.Text.Contains("Zeitüberschreitung bei Auftragsbearbeitung!") AndAlso JobWindow.labTitle.Text.Contains("abgebrochen"))
        End Using
    End Sub

    ' a workstation whose acceptance the job window refuses (another one was first) gets "cancel call"
    <Fact>
    Public Sub VaLine_AcceptanceRefused_CallIsCancelled()
        Using oVa1 = Peer("127.0.5.2", 10128)
            UiThread.Run(Sub()
                             LoadHosts("", 10128)
                             Dim oLine As New ctlVaLine
                             AddHandler oLine.evTaskAccepted, Sub(s, e) e.bCancel = True
                             oLine.Init(1, New AccVbLib.cStringList("alarm=Title;msg=Text", ";", "="))
                             Try
                                 Assert.True(UiThread.WaitFor(Function() oVa1.Output.Contains("cmd=logout"), 8000), oVa1.Output)
                             Finally
                                 oLine.Dispose()
                                 HelpWindow.Hide()
                             End Try
                         End Sub)
            Assert.Equal("call,cancel call,logout", Cmds(oVa1))
        End Using
    End Sub

    ' a line cancelled before it is connected (another workstation was first) is not dialled
    <Fact>
    Public Sub VaLine_CancelledBeforeConnected_NotDialled()
        Using oVa1 = Peer("127.0.5.2", 10135)
            UiThread.Run(Sub()
                             LoadHosts("", 10135)
                             Dim oLine As New ctlVaLine
                             oLine.Init(1, New AccVbLib.cStringList("alarm=Title;msg=Text", ";", "="))
                             oLine.CancelTask()
                             Try
                                 Assert.False(UiThread.WaitFor(Function() oVa1.Has("<--"), 2000), oVa1.Output)
                                 Assert.Equal("another PC was selected", oLine.tbStatus.Text)
                             Finally
                                 oLine.Dispose()
                                 HelpWindow.Hide()
                             End Try
                         End Sub)
        End Using
    End Sub

    ' a line cancelled while its workstation has not answered the connect line (another one was first) ends the
    ' connection through the base, so that the handshake's deadline cannot raise a timeout warning later
    <Fact>
    Public Sub VaLine_CancelledDuringHandshake_ConnectionClosedInTheBase()
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Parse("127.0.5.2"), 10136)
        oListener.Start()
        Try
            UiThread.Run(Sub()
                             LoadHosts("", 10136)
                             Dim oLine As New ctlVaLine
                             oLine.Init(1, New AccVbLib.cStringList("alarm=Title;msg=Text", ";", "="))
                             Dim oRcp As cRcpClntShell = CType(GetType(ctlVaLine).GetProperty("m_oRcpCmd", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oLine), cRcpClntShell)
                             Try
                                 Assert.True(UiThread.WaitFor(Function() oRcp.RcpGetConStat() = TelveRen.cRcpClntNplBase.CONSTAT.CONSTAT_CONNECT_RCP, 8000))
                                 oLine.CancelTask()
                                 Assert.Equal(TelveRen.cRcpClntNplBase.CONSTAT.CONSTAT_CLOSED, oRcp.RcpGetConStat())
                             Finally
                                 oLine.Dispose()
                                 HelpWindow.Hide()
                             End Try
                         End Sub)
        Finally
            oListener.Stop()
        End Try
    End Sub

    ' a line's client connected again with a task that names no object, source, camera, time or alarm places no call
    <Fact>
    Public Sub Shell_ConnectedAgainWithTaskWithoutCall_PlacesNoCall()
        Using oVa1 = Peer("127.0.5.2", 10137)
            UiThread.Run(Sub()
                             LoadHosts("", 10137)
                             Dim oRcp As New cRcpClntShell
                             Try
                                 For Each sTask As String In {"so=Object", "msg=Text"}
                                     oRcp.Connect("127.0.5.2", "VA1", "10137", "", New AccVbLib.cStringList(sTask, ";", "="))
                                     Assert.True(UiThread.WaitFor(Function() oRcp.RcpGetConStat() = TelveRen.cRcpClntNplBase.CONSTAT.CONSTAT_CLOSED AndAlso oRcp.GetStatusEx() = cRcpClntShell.eRcpStat.RS_task_finished_successful, 8000), oVa1.Output)
                                 Next
                             Finally
                                 oRcp.Dispose()
                                 HelpWindow.Hide()
                             End Try
                         End Sub)
            Assert.Equal("call,close connection,select so,logout,msg,logout", Cmds(oVa1))
        End Using
    End Sub

    ' the last commands cannot be sent (the connection is gone): the task fails and is not reported done as well
    <Fact>
    Public Sub Shell_LastCommandNotSent_TaskFailsOnly()
        UiThread.Run(Sub()
                         LoadHosts("", 10138)
                         Dim oRcp As New cRcpClntShell
                         Dim losEvents As New List(Of String)
                         AddHandler oRcp.evTaskFailed, Sub() losEvents.Add("failed")
                         AddHandler oRcp.evTaskSuccess, Sub() losEvents.Add("success")
                         Dim eFlags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
                         GetType(cRcpClntShell).GetField("m_oTask", eFlags).SetValue(oRcp, New AccVbLib.cStringList("bqafunction=F1;selectcam=2", ";", "="))
                         GetType(cRcpClntShell).GetField("m_eRcpStat", eFlags).SetValue(oRcp, cRcpClntShell.eRcpStat.RS_establish_live_connection)
                         Try
                             GetType(cRcpClntShell).GetMethod("DoNextStep", eFlags).Invoke(oRcp, {Nothing})
                             Assert.Equal({"failed"}, losEvents)
                         Finally
                             oRcp.Dispose()
                             HelpWindow.Hide()
                         End Try
                     End Sub)
    End Sub

    <Fact>
    Public Sub Help_UsageTextHasItsLines()
        UiThread.Run(Sub()
                         LoadHosts("", 10129)
                         Try
                             Assert.Contains("Weitere mögliche Parameter:", HelpWindow.rtbInfo.Lines)
                         Finally
                             HelpWindow.Hide()
                         End Try
                     End Sub)
    End Sub

    <Fact>
    Public Sub Help_MessagesOnLinesOfTheirOwn()
        UiThread.Run(Sub()
                         LoadHosts("", 10134)
                         Try
                             HelpWindow.rtbMsg.Text = ""
                             AccVb_Msg(Nothing, MSGLEVEL.MSG_LEVEL_ERRORS, "HostTab", "Eins")
                             AccVb_Msg(Nothing, MSGLEVEL.MSG_LEVEL_ERRORS, "HostTab", "Zwei")
                             Assert.Equal(2, HelpWindow.rtbMsg.Lines.Count(Function(s) s.StartsWith(AccVb_AppComponent & " - ")))
                         Finally
                             HelpWindow.Hide()
                         End Try
                     End Sub)
    End Sub

    ' the support text (the help window's logo): its placeholders filled, the application name with its Ü
    <Fact>
    Public Sub Support_TextWithPlaceholdersFilled()
        UiThread.Run(Sub()
                         LoadHosts("", 10131)
                         Try
                             Common.ShowHelp("http://www.vendor.example/KommandoInterpreter.pdf")
                             Dim f As AccVbLib.frmPrintPreview = Application.OpenForms.OfType(Of AccVbLib.frmPrintPreview)().Last()
                             Assert.StartsWith(AccVb_GetAppName() & " - Support", f.rtb.Text)
                             Assert.Contains("Website: http://www.vendor.example", f.rtb.Text)
                             f.Close()
                         Finally
                             HelpWindow.Hide()
                         End Try
                     End Sub)
    End Sub

    ' the values typed into the configuration window, after a restart: the host table's local port and password
    <Fact>
    Public Sub Config_PortAndPasswordEntered_UsedByHostTableAfterRestart()
        UiThread.Run(Sub()
                         LoadHosts("", 10130)
                         Dim sCfg As String = AccFileMgr.DynDir.GetMulPath(AccFileMgr.MPF.MPF_LOCAL_CFG, AccVb_AppFamily & "_VA.cfg")
                         Dim bCfgExisted As Boolean = IO.File.Exists(sCfg)
                         Try
                             ' emptied for typing, the field stays empty
                             Global.MelsaNia.My.MyProject.Forms.frmConfig.tbRcpListenPort.Text = ""
                             UiThread.WaitFor(Function() False, 300)
                             Assert.Equal("", Global.MelsaNia.My.MyProject.Forms.frmConfig.tbRcpListenPort.Text)
                             Global.MelsaNia.My.MyProject.Forms.frmConfig.tbRcpListenPort.Text = "10024"
                             Global.MelsaNia.My.MyProject.Forms.frmConfig.tbRcpPwd.Text = "geheim"
                             Global.MelsaNia.My.MyProject.Forms.frmConfig = Nothing
                             Common.CommandApp = New cApp()
                             Common.CommandApp.Prolog()
                             Assert.True(UiThread.WaitFor(Function() TelveRen.HostTab.GetTcpPortByIpa("127.0.0.1") = "10024" AndAlso TelveRen.HostTab.GetRcpPwdByIpa("127.0.0.1") = "geheim", 10000))
                         Finally
                             Global.MelsaNia.My.MyProject.Forms.frmConfig.tbRcpListenPort.Text = "23"
                             Global.MelsaNia.My.MyProject.Forms.frmConfig.tbRcpPwd.Text = ""
                             If Not bCfgExisted Then IO.File.Delete(sCfg)
                             HelpWindow.Hide()
                         End Try
                     End Sub)
    End Sub

End Class
