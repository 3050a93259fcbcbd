Option Strict On
Option Explicit On
Option Infer Off

Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports AccVbLib.cObjectMgr
Imports TelveRen
Imports TelveRen.cRcpBase

''' <summary>
''' Session order is login, then "select bqa" for the chosen index, then the "connect" event once
''' the BQA confirms the selection.
''' </summary>
Public Class cRcpClntBqaBase
  Inherits cRcpClntNplBase
  ' Base class for all RCP clients, which connect to a BQA
  Protected Const MINVER_BQA_RCP As String = "1.12.0"
  Private Const cnstRcpName As String = "BQA_RCP"
  Private Const RCPKEY As String = "<RCP_KEY>" ' the key is different sign than local ENDPOINT, because the connected endpoint must proof, that the local side is allowed to connect to the remote endpoint
  Private m_lBqaIndex As Integer
  ''' <summary>
  ''' RS_IDLE becomes RS_SELECT_BQA after login, RS_BQA_SELECTED after "select bqa OK", and RS_END
  ''' on a vbr "cmd=end". Disconnect sets RS_DISCONNECTED unless RS_END was reached first.
  ''' </summary>
  Private Shadows Enum eRcpStat
    RS_IDLE
    RS_SELECT_BQA
    RS_BQA_SELECTED
    RS_END
    RS_DISCONNECTED
  End Enum
  Private m_eRcpStat As eRcpStat
  Private Shadows m_iMyStatusIdx As Integer
  Private Shadows m_sRcpPwd As String
  Public Sub New(ByRef sLocalRcpEndpoint As String, ByRef sMinRemoteVersion As String)
    MyBase.New(sLocalRcpEndpoint, cnstRcpName, sLocalRcpEndpoint, RCPKEY, sMinRemoteVersion)
    m_eRcpStat = eRcpStat.RS_IDLE
    m_sRcpPwd = ""
    ' The count taken before the Add is the index of this class's own status entry. With two
    ' entries already in the list, the slot is 2. SetStatus only ever overwrites this slot.
    m_iMyStatusIdx = p_losStatus.Count
    p_losStatus.Add("Idle")
    ' announce events of listener and connected tcp client to BQA_RCP
    AddHandler evRcpLoginOk, AddressOf EventhandlerLoginOk
    ' Me_evDispose removes exactly these five handlers, so both lists must be changed together.
    AddHandler evRcpLineReceived, AddressOf EventhandlerRcpLineReceived
    AddHandler evRcpAliveOk, AddressOf EventhandlerAliveOk
    AddHandler evRcpError, AddressOf EventhandlerRcpError
    AddHandler evRcpDisconnectX, AddressOf EventhandlerRcpDisconnect
    '.trace Public constructor
    LogMgr.LogMsg(Me, Me.GetType.ToString & ".New", cLogMgr.eLOGMSGLEVEL.COMM)
  End Sub
  Private Sub Me_evDispose() Handles Me.evDispose
    RemoveHandler evRcpLoginOk, AddressOf EventhandlerLoginOk
    RemoveHandler evRcpLineReceived, AddressOf EventhandlerRcpLineReceived
    RemoveHandler evRcpAliveOk, AddressOf EventhandlerAliveOk
    RemoveHandler evRcpError, AddressOf EventhandlerRcpError
    RemoveHandler evRcpDisconnectX, AddressOf EventhandlerRcpDisconnect
  End Sub
  Protected Event evCmdReceived(ByVal oRcpLine As cStringList)
  Protected Event evError(ByVal sMsg As String)
  Protected Event evDisconnected()
  Protected Function BqaRcpConnect(ByRef sIpAddress As String, ByRef sTcpPort As String, ByRef sRcpPwd As String, ByRef sBqaIndex As String) As Boolean
    '.purp Connect to BQA
    Dim sMsg As String
    Dim oLi As List(Of String)
    m_sRcpPwd = sRcpPwd
    ' This must be set before RcpConnect, because EventhandlerLoginOk reads it to build the select
    ' command.
    m_lBqaIndex = AccVb_String2Int32(sBqaIndex)
    sMsg = "connect " & p_sLocalRcpEndpoint & " to " & "BQA[" & sBqaIndex & "]@" & sIpAddress & ":" & sTcpPort
    LogMgr.LogMsg(Me, sMsg, cLogMgr.eLOGMSGLEVEL.COMM)
    ' forward remaining Args as additional login parameters (which are the same as CFG parameters)
    oLi = New List(Of String) From {"devtype=" & p_sLocalRcpEndpoint}
    ' The BQA is not selected yet when this returns; selection happens later in
    ' EventhandlerLoginOk.
    BqaRcpConnect = MyBase.RcpConnect(sIpAddress, "", sTcpPort, sRcpPwd, oLi, RCPTIMEOUT, False)
  End Function
  Private Sub EventhandlerLoginOk()
    Dim sMsg As String
    ' With index 3 the command is "select bqa<TAB>bqa=3".
    sMsg = "select bqa" & vbTab & "bqa=" & m_lBqaIndex
    RcpSendCmd(sMsg, "", RCPTIMEOUT)
    ' "select bqa OK" is only accepted while in this state.
    SetStatus(eRcpStat.RS_SELECT_BQA)
  End Sub
  Private Sub EventhandlerRcpLineReceived(ByRef sLine As String, ByRef sRsp As String, ByRef sId As String, ByRef bProcessed As Boolean)
    '.purp VBR-Interpreter
    Dim oRcpLine As New cStringList(sLine, vbTab, "=")
    ' Only the Case Else clears this, so responses not matched here are left for other handlers.
    bProcessed = True
    Try
      Select Case sRsp
        Case "select bqa OK"
          ' A repeated or late OK is reported as unrequested and does not change the state.
          If (m_eRcpStat = eRcpStat.RS_SELECT_BQA) Then
            SetStatus(eRcpStat.RS_BQA_SELECTED)
            RcpResetTimeout()
            LogMgr.LogMsg(Me, "Connection to BQA[" & m_lBqaIndex & "]@" & Tcp.RemoteHost & " (" & Tcp.RemoteIP & ") via TCP[" & Tcp.Index & "] was established successfully!", cLogMgr.eLOGMSGLEVEL.COMM)
            ' send own capabilities
            RcpSendEvent("connect", cRcpMgr.eRcpParamTest.PrintOrEscalate, "")
          Else
            UnrequestedResponse(sRsp, "")
          End If
        ' ErrorHandler also disconnects.
        Case "select bqa failed"
          ErrorHandler(Me.GetType.ToString & ".LineComplete", "BQA-Auswahl fehlgeschlagen, Grund: " & oRcpLine.GetValue("cmt", ""))
        Case "vbr"
          ' vbr commands are forwarded only after selection, but "cmd=end" below is checked in any
          ' state.
          If (m_eRcpStat = eRcpStat.RS_BQA_SELECTED) Then
            ' if the tcp connection was not established with a IMG_EXP command, then RCP command RCPCMD_VBR is expected
            RaiseEvent evCmdReceived(oRcpLine)
          End If
          '.watch Kommando End
          If oRcpLine.ExistValue("cmd") Then
            Select Case oRcpLine.GetValue("cmd", "")
              Case "end"
                ' do not disconnect here, because the program shutdown triggers usr_base_logout, which sends the result
                SetStatus(eRcpStat.RS_END)
                LogMgr.LogMsg(Me, "VBR-Interpreter end", cLogMgr.eLOGMSGLEVEL.COMM)
                ' Because RS_END is already set, a later Disconnect terminates the program.
                RcpLogout("")
            End Select
          End If
        Case Else
          bProcessed = False
      End Select
      '.cover
    Catch ex As Exception
      Dim sOtherInfo As String = ""
      ' Tcp may be Nothing here, so the connection index is added only when it exists.
      If (Tcp IsNot Nothing) Then sOtherInfo = "Connection index: " & Tcp.Index & vbCr
      AccVb_Msg(Me, cTelveRen.MSGLEVEL, Me.GetType.ToString, ex.ToString, "?", Nothing, _
                "Remote endpoint: " & RemoteRcpEndpointDescription & vbCr & _
                sOtherInfo & _
                "Received RCP line: " & AccVb_Escaping(sLine), "", MSG_ACCEPTSTAT.MSGACCEPT_SRCHERR, True, True)
    End Try
    '.do
    cObjectMgr.DisposeObj(oRcpLine)
  End Sub
  Private Sub EventhandlerAliveOk()
  End Sub
  Private Sub EventhandlerRcpError(ByRef sModule As String, ByRef sMsg As String)
    ' sModule is ByRef, so the caller's variable also gets the ": " suffix.
    If Len(sModule) <> 0 Then sModule = sModule & ": "
    '.trace BQA_RCP Error Event wird empfangen
    LogMgr.LogMsg(Me, "RcpClntVi with protocol " & p_sRcpName & " receives TcpError: Status=" & GetStatus(-1) & ", Msg=" & sModule & sMsg, cLogMgr.eLOGMSGLEVEL.CURTRCKNT)
    RaiseEvent evError(sModule & sMsg)
    ' Every RCP error ends the session, after listeners have received evError.
    RcpLogout("")
  End Sub
  Private Sub EventhandlerRcpDisconnect(ByVal eReason As cRcpBase.DISCONNECTREASON, ByRef sReason As String)
    SetStatus(eRcpStat.RS_IDLE)
    RaiseEvent evDisconnected()
    ' Every disconnect, whatever the reason, ends in AccVb_Terminate after evDisconnected was
    ' raised.
    AccVb_Terminate("BQA_RCP Disconnected cause " & eReason.ToString & ": " & sReason)
  End Sub
  Private Sub SetStatus(ByVal eRcpStat As eRcpStat)
    m_eRcpStat = eRcpStat
    p_losStatus(m_iMyStatusIdx) = m_eRcpStat.ToString
  End Sub
  Private Sub Disconnect()
    TcpDisconnect()
    If (m_eRcpStat = eRcpStat.RS_END) Then
      AccVb_Terminate("Kommando End empfangen")
    Else
      SetStatus(eRcpStat.RS_DISCONNECTED)
    End If
  End Sub
  Private Sub ErrorHandler(ByVal sModule As String, ByVal sMsg As String)
    '.trace BQA_RCP Error aufgetreten
    LogMgr.LogMsg(Me, p_sLocalRcpEndpoint & ".OnErr: Status=" & GetStatus(-1) & ", Module=" & sModule & ", Msg=" & sMsg, cLogMgr.eLOGMSGLEVEL.CURTRCKNT)
    AccVb_Msg(Me, cTelveRen.MSGLEVEL, "VI_RCP", sMsg, "", Nothing, "", "", MSG_ACCEPTSTAT.MSGACCEPT_SRCHERR, True, True)
    Disconnect()
  End Sub
End Class
