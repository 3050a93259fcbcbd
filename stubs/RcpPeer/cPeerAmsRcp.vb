' Stand-in (stubs/RcpPeer) for the AMS_RCP interpreter of a video workstation, as far as the CommandShell uses it:
' each of its commands gets the answer that moves a job on, with the command's id. A call is displayed and then
' accepted, or rejected (switch "reject"), or accepted only after some seconds (switch "delay=<s>").
Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports TelveRen

Public Class cPeerAmsRcp
    Inherits cPeerNplBase

    Private Const cnstLocalRcpEndpoint As String = "AmsRcpInterpreter"
    Private Const cnstRcpName As String = "AMS_RCP"
    ' the key with which the CommandShell's client encodes the password
    Private Const cnstRcpKey As String = "<RCP_PASSWORD>"

    ''' <summary>
    ''' Id of the call whose acceptance is due at m_i64CallAcceptAt (0: none pending).
    ''' </summary>
    Private m_sCallId As String = ""
    Private m_i64CallAcceptAt As Long = 0

    Public Sub New()
        MyBase.New(cnstLocalRcpEndpoint, cnstRcpName, cnstRcpKey)
        AddHandler evRcpLineReceived, AddressOf EventhandlerRcpLineReceived
        AddHandler evDispose, AddressOf EventhandlerDispose
        TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TIMERS_SECONDS, frmTimerMgr.eTimerEventsDependingOnAppStatus.ALWAYS)
    End Sub

    Private Sub EventhandlerRcpLineReceived(ByRef sLine As String, ByRef sCmd As String, ByRef sCmdId As String, ByRef bProcessed As Boolean)
        bProcessed = True
        Select Case sCmd
            Case "call"
                Respond("call displayed", sCmdId)
                If m_bRejectCall Then
                    Respond("call rejected", sCmdId)
                ElseIf m_iAcceptDelaySec > 0 Then
                    m_sCallId = sCmdId
                    m_i64CallAcceptAt = DAT_GetCurrentSecond() + m_iAcceptDelaySec
                Else
                    Respond("call accepted", sCmdId)
                End If
            Case "cancel call"
                m_i64CallAcceptAt = 0
                Respond("call canceled", sCmdId)
            Case "msg"
                Respond("msg displayed", sCmdId)
            Case "windowpos", "accept call", "finish alarmhandling", "multiview", "close connection", "fullscreen",
                 "alarmblocker", "select so", "set od", "select bq", "alarm", "select cam", "open connection"
                Respond(sCmd & " OK", sCmdId)
            Case Else
                ' cRcpSvrNplBase answers "unknown AMS_RCP command"
                bProcessed = False
        End Select
    End Sub

    Private Sub Me_evTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double) Handles Me.evTimer
        If eTimerType <> frmTimerMgr.TIMER_TYPE.TIMERS_SECONDS Then Exit Sub
        If m_i64CallAcceptAt = 0 OrElse DAT_GetCurrentSecond() < m_i64CallAcceptAt Then Exit Sub
        m_i64CallAcceptAt = 0
        If IsTcpConnected() Then Respond("call accepted", m_sCallId)
    End Sub

    Private Sub EventhandlerDispose()
        RemoveHandler evRcpLineReceived, AddressOf EventhandlerRcpLineReceived
    End Sub

End Class
