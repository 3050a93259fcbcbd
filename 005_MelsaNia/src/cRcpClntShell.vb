' Runs one CommandShell task on a remote RCP interpreter as a step-by-step state machine. Connect
' stores the task's key/value list, picks a fresh command id and opens the connection. After
' login, DoNextStep walks a fixed sequence of stages: it sends the command of the first stage
' whose key the task holds, or skips the stage, then waits for the reply.
' EventhandlerRcpLineReceived checks each reply carrying the current command id against m_eRcpStat
' and resumes DoNextStep, while failure replies, send errors and base-class errors end in
' ErrorHandler. Most progress reaches the owner through SetStatus and its events, and the last
' stage logs out, after which 'logout ok' closes the connection.
Option Explicit On
Option Infer Off


Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports TelveRen.cRcpBase
Imports TelveRen.cRcpClntNplBase

Class cRcpClntShell
Inherits cRcpClntNplBase

    '*** File:    cRcpClntShell.vb
    '*** Content: RCP-Client-Modul to execute CommandShell commands

    ' ------------- Class specific constants and data structures -------------

    Private Const cnstLocalProtocol As String = "AccVmsCommandShell"
    Private Const cnstRemoteProtocol As String = "AmsRcpInterpreter"

    ''' <summary>
    ''' Task key/value list from Connect. DoNextStep reads it with ExistValue and GetValue to decide
    ''' which commands to send and with which values, so Connect must run before any login event
    ''' arrives.
    ''' </summary>
    Private m_oTask As cStringlist
    Private m_eRcpStat As eRcpStat
    ''' <summary>
    ''' Set to a new unique value on each Connect. Every command is sent with it, and reply lines
    ''' carrying another id are logged and ignored.
    ''' </summary>
    Private m_i64CmdId As Int64 = 0
    ''' <summary>
    ''' True when the task holds so, bq, cam, time or alarm. Only then does DoNextStep send a 'call'
    ''' and wait for it to be accepted before the other commands.
    ''' </summary>
    Private m_bCallNeccessary As Boolean = False
    Private m_sRemoteVer As String = ""

    ''' <summary>
    ''' The order of these members matters: CancelTask compares states with &gt;= and &lt;, and
    ''' EventhandlerRcpDisconnect uses To ranges, so a member inserted in the middle silently joins
    ''' those ranges.
    ''' </summary>
    Public Enum eRcpStat
        RS_idle
        RS_connect_TCP
        RS_connect_RCP
        RS_check_version
        RS_login
        RS_authenticate
        RS_call_sent
        RS_call_rejected
        RS_call_terminated
        RS_cancel_call
        RS_set_window_pos
        RS_add_alarmblocker
        RS_accept_alarm
        RS_close_alarm
        RS_set_MultiView
        RS_message_sent
        RS_close_connection
        RS_fullscreen
        RS_select_SO
        RS_set_object_data
        RS_select_BQ
        RS_set_alarm_time
        RS_establish_live_connection
        RS_task_finished_successful
        RS_another_PC_was_selected
        RS_error
        ''' <summary>
        ''' Sentinel for SendCmd meaning 'send without changing the state'; SetStatus has no case
        ''' for it.
        ''' </summary>
        RS_dont_change_status
    End Enum

    ' ------------- Events -------------

    ' --- For external use ---
    Public Event evNewComment(ByVal sCmt As String)
    Public Event evNewStatus(ByVal sStatus As String, ByVal col As Drawing.Color)
    ''' <summary>
    ''' Raised once the call is accepted, or at once when no call is needed. A handler that sets
    ''' bCancel to True makes DoNextStep call CancelTask instead of sending the remaining commands.
    ''' </summary>
    Public Event evTaskAccepted(ByRef bCancel As Boolean)
    Public Event evTaskFailed()
    Public Event evTaskSuccess()

    ' ------------- Class methods -------------

    Public Sub New()
        ' The base events are wired here and must be removed in the same set in Me_evDispose.
        MyBase.New(cnstLocalProtocol, "AMS_RCP", Common.CommandApp.HostName, "<RCP_PASSWORD>", MINVER_AMS_RCP)
        AddHandler MyBase.evRcpLoginOk, AddressOf EventhandlerLoginOk
        AddHandler MyBase.evRcpLineReceived, AddressOf EventhandlerRcpLineReceived
        AddHandler MyBase.evRcpError, AddressOf EventhandlerRcpError
        AddHandler MyBase.evRcpDisconnectX, AddressOf EventhandlerRcpDisconnect
    End Sub

    ''' <summary>
    ''' Mirrors the four AddHandler calls in New; a handler added there without a matching removal
    ''' here keeps this instance referenced by the base.
    ''' </summary>
    Private Sub Me_evDispose() Handles MyBase.evDispose
        'Release outside references to enable the GC to clean up non disposable sub instances
        RemoveHandler MyBase.evRcpLoginOk, AddressOf EventhandlerLoginOk
        RemoveHandler MyBase.evRcpLineReceived, AddressOf EventhandlerRcpLineReceived
        RemoveHandler MyBase.evRcpError, AddressOf EventhandlerRcpError
        RemoveHandler MyBase.evRcpDisconnectX, AddressOf EventhandlerRcpDisconnect
    End Sub

    ''' <summary>
    ''' Returns the result of RcpConnect. The state is set to RS_connect_TCP before connecting, so
    ''' the owner already sees the 'connecting' comment in cyan.
    ''' </summary>
    Public Function Connect(ByVal sIpa As String, ByVal sHostName As String, ByVal sTcpPort As String, ByVal sRcpPwd As String, ByVal oTask As cStringlist) As Boolean
        'used for direct connect
        m_oTask = oTask
        SetStatus(eRcpStat.RS_connect_TCP)
        m_bCallNeccessary = False
        ' Plain Or evaluates every ExistValue call; the order does not matter. Example: a task
        ' with only msg and multiview leaves m_bCallNeccessary False, so no call is sent.
        If m_oTask.ExistValue("so") _
            Or m_oTask.ExistValue("bq") _
            Or m_oTask.ExistValue("cam") _
            Or m_oTask.ExistValue("time") _
            Or m_oTask.ExistValue("alarm") Then
            m_bCallNeccessary = True
        End If
        ' A new id per Connect means replies to an earlier connection's commands no longer match
        ' and are dropped in EventhandlerRcpLineReceived.
        m_i64CmdId = AccVb_GetUniqueInt64()
        Return RcpConnect(sIpa, sHostName, sTcpPort, sRcpPwd, Nothing, RCPTIMEOUT, False)
    End Function

    Public Sub Disconnect()
        TcpDisconnect()
        ' A finished task stays reported as successful and a cancelled one as cancelled, so the
        ' line is not dialled again. Every other state ends as idle.
        If m_eRcpStat <> eRcpStat.RS_task_finished_successful AndAlso m_eRcpStat <> eRcpStat.RS_another_PC_was_selected Then
            SetStatus(eRcpStat.RS_idle)
        End If
    End Sub

    ''' <summary>
    ''' Marks the task as handed to another PC. With a call pending, the server is asked to cancel
    ''' it; its 'call canceled' reply then triggers the logout. In every other state the logout is
    ''' sent at once.
    ''' </summary>
    Public Sub CancelTask()
        If m_eRcpStat = eRcpStat.RS_call_sent Then
            SendCmd("cancel call", eRcpStat.RS_another_PC_was_selected)
        ElseIf m_eRcpStat >= eRcpStat.RS_authenticate And m_eRcpStat < eRcpStat.RS_another_PC_was_selected Then
            SetStatus(eRcpStat.RS_another_PC_was_selected)
            RcpLogout()
        Else
            SetStatus(eRcpStat.RS_another_PC_was_selected)
            RcpLogout()
        End If
    End Sub


    Public Function GetStatusEx() As eRcpStat
        Return m_eRcpStat
    End Function

    ' ------------- Class eventhandling -------------

    Private Sub EventhandlerLoginOk()
        ' Sets the state directly, without SetStatus, so no 'ready' comment or status event is
        ' raised here. DoNextStep then starts from the first stage.
        m_eRcpStat = eRcpStat.RS_authenticate
        DoNextStep(m_oTask)
    End Sub

    Private Sub EventhandlerRcpLineReceived(ByRef sLine As String, ByRef sRsp As String, ByRef sId As String, ByRef bProcessed As Boolean)
        ' Splits the line into key/value pairs at tabs and '='. The list is disposed on every exit
        ' path below.
        Dim oRcpLine As cStringList = New cStringList(sLine, vbTab, "=")
        ' Set before the id check, so a line with a foreign id still counts as processed and is
        ' not passed on.
        bProcessed = True
        If AccVb_String2Int64(sId) <> m_i64CmdId Then
            LogMgr.LogMsg(Me, Me.GetType.ToString & ".EventhandlerRcpLineReceived with wrong cmd id=" & sId, cLogMgr.LT_WARNING)
            cObjectMgr.DisposeObj(oRcpLine)
            Exit Sub
        End If
        Try
            ' The reply text is compared in lower case, so 'Windowpos OK' and 'windowpos ok' both
            ' match the case below.
            Select Case LCase(sRsp)
                Case "call displayed"
                    '*** Do nothing, process continues when answer from VMS system is received.
                Case "call accepted"
                    ' Each 'ok' reply resumes the sequence only if the state is the one its
                    ' command set; otherwise it is treated as an unexpected reply and the task
                    ' fails through ErrorHandler.
                    If m_eRcpStat = eRcpStat.RS_call_sent Then
                        DoNextStep(oRcpLine)
                    Else
                        ErrorHandler("", "'rsp=call accepted' without 'cmd=call'")
                    End If
                Case "call canceled"
                    ' A cancelled call still needs a logout, after which the base closes the
                    ' connection. The status stays RS_another_PC_was_selected.
                    If m_eRcpStat = eRcpStat.RS_another_PC_was_selected Then
                        RcpLogout()
                    Else
                        ErrorHandler("", "'rsp=call canceled' without 'cmd=cancel call'")
                    End If
                Case "call rejected"
                    SetStatus(eRcpStat.RS_call_rejected)

                Case "call terminated"
                    SetStatus(eRcpStat.RS_call_terminated)

                Case "windowpos ok"
                    If m_eRcpStat = eRcpStat.RS_set_window_pos Then
                        DoNextStep(oRcpLine)
                    Else
                        ErrorHandler("", "'rsp=windowpos OK' without 'cmd=windowpos'")
                    End If
                Case "windowpos failed"
                    ' Every 'failed' reply fails the task through ErrorHandler: it logs the error,
                    ' shows a message, sets RS_error and disconnects.
                    ErrorHandler("", "Die gewünschte Fensterposition konnte nicht gesetzt werden: " & sLine)

                Case "alarmblocker ok"
                    If m_eRcpStat = eRcpStat.RS_add_alarmblocker Then
                        DoNextStep(oRcpLine)
                    Else
                        ErrorHandler("", "'rsp=alarmblocker OK' without 'cmd=alarmblocker'")
                    End If
                Case "alarmblocker failed"
                    ErrorHandler("", "Der gewünschte AlarmBlocker-Auftrag konnte nicht gesetzt werden: " & sLine)

                Case "accept call ok"
                    If m_eRcpStat = eRcpStat.RS_accept_alarm Then
                        DoNextStep(oRcpLine)
                    Else
                        ErrorHandler("", "'rsp=accept call OK' without 'cmd=accept call'")
                    End If
                Case "accept call failed"
                    ErrorHandler("", "Der gewünschte Alarm konnte nicht angenommen werden: " & sLine)

                Case "finish alarmhandling ok"
                    If m_eRcpStat = eRcpStat.RS_close_alarm Then
                        DoNextStep(oRcpLine)
                    Else
                        ErrorHandler("", "'rsp=finish alarmhandling OK' without 'cmd=finish alarmhandling'")
                    End If
                Case "finish alarmhandling failed"
                    ErrorHandler("", "Der gewünschte Alarm konnte nicht abgeschlossen werden: " & sLine)

                Case "multiview ok"
                    If m_eRcpStat = eRcpStat.RS_set_MultiView Then
                        DoNextStep(oRcpLine)
                    Else
                        ErrorHandler("", "'rsp=multiview OK' without 'cmd=multiview'")
                    End If
                Case "multiview failed"
                    ErrorHandler("", "Das gewünschte Multiview-Szenario konnte nicht aktiviert werden: " & sLine)

                Case "msg displayed"
                    If m_eRcpStat = eRcpStat.RS_message_sent Then
                        DoNextStep(oRcpLine)
                    Else
                        ErrorHandler("", "'rsp=msg displayed' without 'cmd=msg'")
                    End If
                ' Message replies after 'msg displayed' are accepted as processed but change
                ' nothing; the sequence moved on when the message was displayed.
                Case "msg accepted"

                Case "msg rejected"

                Case "msg closed"

                Case "close connection ok"
                    If m_eRcpStat = eRcpStat.RS_close_connection Then
                        DoNextStep(oRcpLine)
                    Else
                        ErrorHandler("", "'rsp=close connection OK' without 'cmd=close connection'")
                    End If
                Case "close connection failed"
                    ErrorHandler("", "Laufende Live-Verbindung konnte nicht beendet werden: " & sLine)

                Case "fullscreen ok"
                    If m_eRcpStat = eRcpStat.RS_fullscreen Then
                        DoNextStep(oRcpLine)
                    Else
                        ErrorHandler("", "'rsp=fullscreen OK' without 'cmd=fullscreen'")
                    End If
                Case "fullscreen failed"
                    ErrorHandler("", "Gewünschter Vollbild-Modus konnte nicht aktiviert werden: " & sLine)

                Case "select so ok"
                    If m_eRcpStat = eRcpStat.RS_select_SO Then
                        DoNextStep(oRcpLine)
                    Else
                        ErrorHandler("", "'rsp=select so OK' without 'cmd=select so'")
                    End If
                Case "select so failed"
                    ErrorHandler("", "Gewünschtes Schutzobjekt nicht gefunden!")

                Case "set od ok"
                    If m_eRcpStat = eRcpStat.RS_set_object_data Then
                        DoNextStep(oRcpLine)
                    Else
                        ErrorHandler("", "'rsp=set od OK' without 'cmd=set od so'")
                    End If
                Case "set od failed"
                    ErrorHandler("", "Objektdaten konnten nicht gesetzt werden!")

                Case "select bq ok"
                    If m_eRcpStat = eRcpStat.RS_select_BQ Then
                        DoNextStep(oRcpLine)
                    Else
                        ErrorHandler("", "'rsp=select bq OK' without 'cmd=select bq'")
                    End If
                Case "select bq failed"
                    ErrorHandler("", "Gewünschtes Bildquelle nicht gefunden!")

                Case "alarm ok"
                    If m_eRcpStat = eRcpStat.RS_set_alarm_time Then
                        DoNextStep(oRcpLine)
                    Else
                        ErrorHandler("", "'rsp=alarm OK' without 'cmd=alarm'")
                    End If
                Case "alarm failed"
                    ErrorHandler("", "Alarmzeit konnte nicht gesetzt werden!")

                Case "open connection ok"
                    If m_eRcpStat = eRcpStat.RS_establish_live_connection Then
                        DoNextStep(oRcpLine)
                    Else
                        ErrorHandler("", "'rsp=open connection OK' without 'cmd=open connection'")
                    End If
                Case "open connection failed"
                    ' Unlike the other failures, only the server's cmt value is shown, empty if
                    ' the reply has none.
                    ErrorHandler("", "Live-Verbindung nicht möglich: " & oRcpLine.GetValue("cmt", ""))

                ' 'select cam' is sent without a wait. Its replies are marked processed but never
                ' advance or fail the task.
                Case "select cam ok"

                Case "select cam failed"

                Case "logout ok"
                    ' Only the two final states expect a logout reply. Disconnect keeps them, so
                    ' the task stays reported as done or cancelled.
                    If m_eRcpStat = eRcpStat.RS_task_finished_successful _
                    OrElse m_eRcpStat = eRcpStat.RS_another_PC_was_selected Then
                        Disconnect()
                    Else
                        ErrorHandler("", "'rsp=logout OK' without 'cmd=logout'")
                    End If
                Case Else
                    ' Any unknown reply is left unprocessed for the caller to handle.
                    bProcessed = False
            End Select
        Catch ex As Exception
            ' An exception in a handler is reported with the endpoint, connection index and
            ' escaped line. It is not re-raised, and the state stays as the handler left it.
            AccVb_Msg(Me, MSGLEVEL.ML__Error, Me.GetType.ToString, ex.ToString, "?", Nothing, "Remote endpoint:   " & RemoteRcpEndpointDescription & vbCr _
                                                                                           & "Connection index:  " & TcpIndex & vbCr _
                                                                                           & "Received RCP line: " & AccVb_Escaping(sLine))
        End Try
        ' Reached after normal processing and after a caught exception.
        cObjectMgr.DisposeObj(oRcpLine)
    End Sub

    Private Sub EventhandlerRcpError(ByRef sModule As String, ByRef sMsg As String)
        ErrorHandler(sModule, sMsg)
    End Sub

    Private Sub EventhandlerRcpDisconnect(ByVal eReason As DISCONNECTREASON, ByRef sReason As String)
        ' A connection that ends while the task is pending fails the line as a hung-up call does.
        ' Idle, finished, cancelled and failed lines are left as they are.
        Select Case m_eRcpStat
            ' Covers RS_connect_TCP through RS_call_sent and RS_set_window_pos through
            ' RS_establish_live_connection. RS_accept_alarm, RS_close_alarm, RS_set_object_data
            ' and RS_set_alarm_time lie inside the second range by enum order.
            Case eRcpStat.RS_connect_TCP To eRcpStat.RS_call_sent, eRcpStat.RS_set_window_pos To eRcpStat.RS_establish_live_connection
                SetStatus(eRcpStat.RS_call_terminated, "Verbindung wurde beendet: " & sReason)
        End Select
    End Sub

    ' ------------- Privat methods -------------

    Private Sub SetStatus(ByVal eNewStat As eRcpStat, Optional ByVal sCmt As String = "Anruf wurde aufgelegt")
        ' Static keeps the colour across calls. A state without its own case is reported with the
        ' colour of the previous one. Example: 'accept call' after 'windowpos' is reported as
        ' 'accept alarm' in yellow.
        Static col As Drawing.Color = Drawing.Color.Gray
        m_eRcpStat = eNewStat
        ' RS_idle, RS_accept_alarm, RS_close_alarm, RS_set_object_data and RS_set_alarm_time have
        ' no case here: no comment is raised, and the colour is kept.
        Select Case m_eRcpStat
            Case eRcpStat.RS_idle
            Case eRcpStat.RS_connect_TCP,
                eRcpStat.RS_connect_RCP,
                eRcpStat.RS_check_version,
                eRcpStat.RS_login
                RaiseEvent evNewComment("Verbindung wird aufgebaut")
                col = Drawing.Color.Cyan
            Case eRcpStat.RS_authenticate
                RaiseEvent evNewComment("Verbindung ist bereit")
                col = Drawing.Color.Cyan
            Case eRcpStat.RS_call_sent
                RaiseEvent evNewComment("Anruf erfolgt")
                col = Drawing.Color.Blue
            Case eRcpStat.RS_set_window_pos,
                 eRcpStat.RS_add_alarmblocker,
                 eRcpStat.RS_set_MultiView,
                 eRcpStat.RS_message_sent,
                 eRcpStat.RS_close_connection,
                 eRcpStat.RS_fullscreen,
                 eRcpStat.RS_select_SO,
                 eRcpStat.RS_select_BQ,
                 eRcpStat.RS_establish_live_connection
                RaiseEvent evNewComment("Kommandos werden gesendet")
                col = Drawing.Color.Yellow
            ' In the four final cases (success, rejected, terminated, error), evNewStatus is
            ' raised before the task event and again at the end of the method, so the owner
            ' receives it twice.
            Case eRcpStat.RS_task_finished_successful
                RaiseEvent evNewComment("Alle Aufträge wurden ausgeführt")
                col = Drawing.Color.Lime
                RaiseEvent evNewStatus(GetStatusTxt, col)
                RaiseEvent evTaskSuccess()
            Case eRcpStat.RS_cancel_call
                RaiseEvent evNewComment("Anruf wurde zurückgezogen")
                col = Drawing.Color.White
            Case eRcpStat.RS_call_rejected
                RaiseEvent evNewComment("Anruf wurde abgewiesen")
                col = Drawing.Color.Black
                RaiseEvent evNewStatus(GetStatusTxt, col)
                RaiseEvent evTaskFailed()
            Case eRcpStat.RS_call_terminated
                RaiseEvent evNewComment(sCmt)
                col = Drawing.Color.Magenta
                RaiseEvent evNewStatus(GetStatusTxt, col)
                RaiseEvent evTaskFailed()
            Case eRcpStat.RS_another_PC_was_selected
                RaiseEvent evNewComment("Für diesen Auftrag wurde ein anderer PC ausgewählt")
                col = Drawing.Color.White
            ' RS_error raises no comment; the error text reaches the user through the message box
            ' in ErrorHandler.
            Case eRcpStat.RS_error
                col = Drawing.Color.Red
                RaiseEvent evNewStatus(GetStatusTxt, col)
                RaiseEvent evTaskFailed()
        End Select
        ' Raised for every state, idle included, with the text built from the enum name.
        RaiseEvent evNewStatus(GetStatusTxt, col)
    End Sub

    ''' <summary>
    ''' Turns the enum name into display text. Example: RS_task_finished_successful becomes 'task
    ''' finished successful'. A value with no enum name gives its number as text, which lacks the
    ''' prefix and falls into the last branch.
    ''' </summary>
    Private Function GetStatusTxt() As String
        Dim sStatus As String = m_eRcpStat.ToString

        If Len(sStatus) = 0 Then
            GetStatusTxt = "No status specified"
        ElseIf sStatus.StartsWith("RS_") Then
            sStatus = sStatus.Substring(Len("RS_"))
            sStatus = Replace(sStatus, "_", " ")
            GetStatusTxt = sStatus
        Else
            GetStatusTxt = "Invalid status expression: " & sStatus
        End If
    End Function

    ''' <summary>
    ''' Default timeout 90 unless the caller passes one, as the call command does with
    ''' cnstTimeoutRcpCmdCall. Returns False when the send fails.
    ''' </summary>
    Private Function SendCmd(ByVal sCmd As String, Optional ByVal eNewStat As eRcpStat = eRcpStat.RS_dont_change_status, Optional ByVal i64NewTimeout As Int64 = 90) As Boolean
        ' The state is changed before sending so that the reply, which is checked against
        ' m_eRcpStat, finds the state of this command.
        If eNewStat <> eRcpStat.RS_dont_change_status Then
            SetStatus(eNewStat)
        End If
        ' Every command carries the id from Connect, which is how replies are matched back to this
        ' task.
        If Not RcpSendCmd(sCmd, m_i64CmdId, i64NewTimeout) Then
            ErrorHandler("", MultiLang_Row(67, "Fehler beim Senden von") & " cmd=" & sCmd)
            ' After ErrorHandler, the failure is also passed to the disconnect handler with
            ' DR_err, which acts only if the state is still in one of its pending ranges.
            EventhandlerRcpDisconnect(DISCONNECTREASON.DR_err, "RcpSendCmd " & sCmd & " failed")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Each block below handles one stage. If the task holds the stage's key, it sends the command,
    ''' sets that stage's state and returns to wait for the reply. If not, it sets the next state
    ''' directly, without SetStatus, and falls through. A single call can therefore skip several
    ''' stages.
    ''' </summary>
    Private Sub DoNextStep(ByVal oRcpLine As cStringList)
        If m_eRcpStat = eRcpStat.RS_authenticate Then
            If m_bCallNeccessary Then
                Dim sAlarmType As String = ""
                ' The type follows the first key present among alarm, msg and ae. Example: a task
                ' with so and msg but no alarm sends type=MSG with an empty title. A task with
                ' only so sends an empty type.
                If m_oTask.ExistValue("alarm") Then
                    sAlarmType = "ALM"
                ElseIf m_oTask.ExistValue("msg") Then
                    sAlarmType = "MSG"
                ElseIf m_oTask.ExistValue("ae") Then
                    sAlarmType = "RDI"
                End If
                SendCmd("call" & vbTab & "title=" & m_oTask.GetValue("alarm", "") & vbTab & "type=" & sAlarmType _
                        , eRcpStat.RS_call_sent, cnstTimeoutRcpCmdCall)
                Exit Sub
            Else
                ' With no call needed, the sequence jumps straight to the accepted-call handling
                ' below.
                m_eRcpStat = eRcpStat.RS_call_sent
            End If
        End If

        If m_eRcpStat = eRcpStat.RS_call_sent Then
            Dim bCancel As Boolean
            ' bCancel starts False, so the task goes on unless a handler sets it.
            RaiseEvent evTaskAccepted(bCancel)
            If bCancel Then
                CancelTask()
                Exit Sub
            End If
            RaiseEvent evNewComment("Anruf wurde angenommen")
            RaiseEvent evNewStatus("Call accepted", Drawing.Color.Lime)
            ' Only the coordinates present are sent. Example: x=10 and w=800 give 'windowpos'
            ' followed by tab-separated x=10 and w=800.
            If m_oTask.ExistValue("x") _
                Or m_oTask.ExistValue("y") _
                Or m_oTask.ExistValue("w") _
                Or m_oTask.ExistValue("h") Then
                Dim sVB_x As String = ""
                Dim sVB_y As String = ""
                Dim sVB_w As String = ""
                Dim sVB_h As String = ""
                If m_oTask.ExistValue("x") Then
                    sVB_x = vbTab & "x=" & m_oTask.GetValue("x", "")
                End If
                If m_oTask.ExistValue("y") Then
                    sVB_y = vbTab & "y=" & m_oTask.GetValue("y", "")
                End If
                If m_oTask.ExistValue("w") Then
                    sVB_w = vbTab & "w=" & m_oTask.GetValue("w", "")
                End If
                If m_oTask.ExistValue("h") Then
                    sVB_h = vbTab & "h=" & m_oTask.GetValue("h", "")
                End If
                SendCmd("windowpos" & sVB_x & sVB_y & sVB_w & sVB_h, eRcpStat.RS_set_window_pos)
                Exit Sub
            Else
                m_eRcpStat = eRcpStat.RS_set_window_pos
            End If
        End If

        If m_eRcpStat = eRcpStat.RS_set_window_pos Then
            If m_oTask.ExistValue("acceptalarm") Then
                Dim sVB_task_set As String = vbTab & "alarmuuid=" & m_oTask.GetValue("acceptalarm", "")
                ' The options come from the program's command line: InStr returns a nonzero
                ' position, read as True, wherever the text appears in the argument list.
                If InStr(AccVb_CmdLineArgs.sList, ";mainwindow.deminimize") Then
                    sVB_task_set &= vbTab & "mainwindow.deminimize=on"
                End If
                If InStr(AccVb_CmdLineArgs.sList, ";mainwindow.maximize") Then
                    sVB_task_set &= vbTab & "mainwindow.maximize=on"
                End If
                If InStr(AccVb_CmdLineArgs.sList, ";mainwindow.maketopmost") Then
                    sVB_task_set &= vbTab & "mainwindow.maketopmost=on"
                End If
                SendCmd("accept call" & sVB_task_set _
                        , eRcpStat.RS_accept_alarm)
                Exit Sub
            Else
                m_eRcpStat = eRcpStat.RS_accept_alarm
            End If
        End If

        If m_eRcpStat = eRcpStat.RS_accept_alarm Then
            If m_oTask.ExistValue("closealarm") Then
                Dim sVB_task_set As String = vbTab & "alarmuuid=" & m_oTask.GetValue("closealarm", "")
                ' The same command-line check applies here for the options sent with 'finish
                ' alarmhandling'.
                If InStr(AccVb_CmdLineArgs.sList, ";accept_all_messages") Then
                    sVB_task_set &= vbTab & "accept_all_messages=true"
                End If
                If InStr(AccVb_CmdLineArgs.sList, ";fullscreenwindow.close") Then
                    sVB_task_set &= vbTab & "fullscreenwindow.close=true"
                End If
                If InStr(AccVb_CmdLineArgs.sList, ";mainwindow.minimize") Then
                    sVB_task_set &= vbTab & "mainwindow.minimize=true"
                End If
                SendCmd("finish alarmhandling" & sVB_task_set _
                        , eRcpStat.RS_close_alarm)
                Exit Sub
            Else
                m_eRcpStat = eRcpStat.RS_close_alarm
            End If
        End If

        If m_eRcpStat = eRcpStat.RS_close_alarm Then
            If m_oTask.ExistValue("multiview") Then
                SendCmd("multiview" & vbTab & "scenario=" & m_oTask.GetValue("multiview", ""), eRcpStat.RS_set_MultiView)
                Exit Sub
            Else
                m_eRcpStat = eRcpStat.RS_set_MultiView
            End If
        End If

        If m_eRcpStat = eRcpStat.RS_set_MultiView Then
            If m_oTask.ExistValue("msg") Then
                SendCmd("msg" & vbTab & "msg=" & m_oTask.GetValue("msg", ""), eRcpStat.RS_message_sent)
                Exit Sub
            Else
                m_eRcpStat = eRcpStat.RS_message_sent
            End If
        End If

        ' A running live connection is closed only when the task will select a new source (so or
        ' bq).
        If m_eRcpStat = eRcpStat.RS_message_sent Then
            If m_oTask.ExistValue("so") _
                    Or m_oTask.ExistValue("bq") Then
                SendCmd("close connection", eRcpStat.RS_close_connection)
                Exit Sub
            Else
                m_eRcpStat = eRcpStat.RS_close_connection
            End If
        End If

        If m_eRcpStat = eRcpStat.RS_close_connection Then
            If m_oTask.ExistValue("fullscreen") Then
                ' The fullscreen value is sent in its integer form from AccVb_String2Int32, not as
                ' the raw text.
                SendCmd("fullscreen" & vbTab & "fsmode=" & AccVb_String2Int32(m_oTask.GetValue("fullscreen", "")), eRcpStat.RS_fullscreen)
                Exit Sub
            Else
                m_eRcpStat = eRcpStat.RS_fullscreen
            End If
        End If

        If m_eRcpStat = eRcpStat.RS_fullscreen Then
            Dim sMode As String = m_oTask.GetValue("ab_mode", "")
            ' A delete mode sends the command even without ab_so. Every ab_ field is included,
            ' empty when the task lacks it.
            If m_oTask.ExistValue("ab_so") _
                OrElse sMode = "delete" Then
                Dim sVB_so As String = vbTab & "so=" & m_oTask.GetValue("ab_so", "") _
                                     & vbTab & "bq=" & m_oTask.GetValue("ab_bq", "") _
                                     & vbTab & "cam=" & m_oTask.GetValue("ab_cam", "") _
                                     & vbTab & "alarmline=" & m_oTask.GetValue("ab_alarmline", "") _
                                     & vbTab & "eventcode=" & m_oTask.GetValue("ab_eventcode", "") _
                                     & vbTab & "reason=" & m_oTask.GetValue("ab_reason", "") _
                                     & vbTab & "starttime=" & m_oTask.GetValue("ab_starttime", "") _
                                     & vbTab & "timespan=" & m_oTask.GetValue("ab_timespan", "") _
                                     & vbTab & "mode=" & sMode
                SendCmd("alarmblocker" & sVB_so, eRcpStat.RS_add_alarmblocker)
                Exit Sub
            Else
                m_eRcpStat = eRcpStat.RS_add_alarmblocker
            End If
        End If

        If m_eRcpStat = eRcpStat.RS_add_alarmblocker Then
            If m_oTask.ExistValue("so") Then
                SendCmd("select so" & vbTab & "so=" & m_oTask.GetValue("so", ""), eRcpStat.RS_select_SO)
                Exit Sub
            Else
                m_eRcpStat = eRcpStat.RS_select_SO
            End If
        End If

        If m_eRcpStat = eRcpStat.RS_select_SO Then
            If m_oTask.ExistValue("od") Then
                SendCmd("set od" & vbTab & "od=" & m_oTask.GetValue("od", ""), eRcpStat.RS_set_object_data)
                Exit Sub
            Else
                m_eRcpStat = eRcpStat.RS_set_object_data
            End If
        End If

        If m_eRcpStat = eRcpStat.RS_set_object_data Then
            If m_oTask.ExistValue("bq") Then
                SendCmd("select bq" & vbTab & "bq=" & m_oTask.GetValue("bq", ""), eRcpStat.RS_select_BQ)
                Exit Sub
            Else
                m_eRcpStat = eRcpStat.RS_select_BQ
            End If
        End If

        If m_eRcpStat = eRcpStat.RS_select_BQ Then
            If m_oTask.ExistValue("time") Then
                SendCmd("alarm" & vbTab & "time=" & m_oTask.GetValue("time", ""), eRcpStat.RS_set_alarm_time)
                Exit Sub
            Else
                m_eRcpStat = eRcpStat.RS_set_alarm_time
            End If
        End If

        If m_eRcpStat = eRcpStat.RS_set_alarm_time Then
            ' Needs both so and bq. Wrapping the list in semicolons means only a whole 'nolive'
            ' entry matches, at the start, in the middle or at the end. Plain And evaluates all
            ' three tests.
            If m_oTask.ExistValue("so") _
                    And m_oTask.ExistValue("bq") _
                    And InStr(1, ";" & m_oTask.sList & ";", ";nolive;") = 0 Then
                ' Both sends set RS_establish_live_connection, so SetStatus runs twice. Only 'open
                ' connection ok' resumes the sequence.
                If m_oTask.ExistValue("cam") Then
                    SendCmd("select cam" & vbTab & "cam=" & m_oTask.GetValue("cam", ""), eRcpStat.RS_establish_live_connection)
                End If
                SendCmd("open connection", eRcpStat.RS_establish_live_connection)
                Exit Sub
            Else
                m_eRcpStat = eRcpStat.RS_establish_live_connection
            End If
        End If

        ' "bqa function" and "select cam" are sent without waiting for their replies before the
        ' task is marked done. A failed send has already failed the task and disconnected.
        If m_eRcpStat = eRcpStat.RS_establish_live_connection Then
            If m_oTask.ExistValue("bqafunction") Then
                ' The return value is checked here, so the task is not marked successful after a
                ' failed send.
                If Not SendCmd("bqa function" & vbTab & "function=" & m_oTask.GetValue("bqafunction", ""), eRcpStat.RS_establish_live_connection) Then Exit Sub
            End If
            If m_oTask.ExistValue("selectcam") Then
                If Not SendCmd("select cam" & vbTab & "cam=" & m_oTask.GetValue("selectcam", ""), eRcpStat.RS_establish_live_connection) Then Exit Sub
            End If
            ' Success is set before the logout, so the close that follows it keeps this final
            ' status.
            SetStatus(eRcpStat.RS_task_finished_successful)
            RcpLogout()
        End If
    End Sub

    ''' <summary>
    ''' Used for every failure. It logs the error, then sets RS_error, which raises the red status
    ''' and evTaskFailed, then shows the message and disconnects.
    ''' </summary>
    Private Sub ErrorHandler(ByVal sModule As String, ByVal sMsg As String)
        If Len(sModule) <> 0 Then
            sModule = sModule & ": "
        End If

        ' GetStatus and p_sRcpName come from the base class; the log line records them with the
        ' module prefix and message.
        LogMgr.LogMsg(Me, Me.GetType.ToString & " with protocol " & p_sRcpName & " receives TcpError: Status=" & GetStatus() & ", Msg=" & sModule & sMsg, cLogMgr.LT_ERROR)

        ' This must run before Disconnect: Disconnect then moves any state other than the two
        ' final ones to idle, so observers see the error first.
        SetStatus(eRcpStat.RS_error)

        AccVb_Msg(Me, MSGLEVEL.ML__Error, MultiLang_Row(66, "Protokoll-Modul") & "CommandShell", sModule & sMsg)

        ' Closing here also ends any reply handling still pending for this task.
        Disconnect()
    End Sub

End Class
