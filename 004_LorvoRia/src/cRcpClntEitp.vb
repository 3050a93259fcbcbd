Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text
Imports LorvoRiaGlobal
Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports TelveRen
Imports TelveRen.cRcpBase

''' <summary>
''' Sends one image per frame and tracks only the most recent unacknowledged image.
''' </summary>
<System.Obsolete("use ImageTransferClient instead")> _
Public Class cRcpClntEitp
  Inherits cRcpBase
  Private Const cnstLocalEndpoint As String = "EBÜS ImageTransfer Client"
  Private Const cnstRcpName As String = "EITP"
  Private Const cnstMcStart As String = "magic code=EBÜS Bildübertragung Start"
  Private Const cnstMcEnd As String = "magic code=EBÜS Bildübertragung Ende"
  Private Const cnstMcAcknowledge As String = "magic code=EBÜS Bildübertragung bestätigt"

  Private m_iMyStatusIdx As Integer
  Private m_bRcpConnected As Boolean
  ''' <summary>
  ''' Received text is collected here across calls, because a line may arrive split over several
  ''' chunks.
  ''' </summary>
  Private m_sBuf As String
  ''' <summary>
  ''' Key "so:bq:time-&gt;type" of the image awaiting acknowledgement; empty means none is pending.
  ''' </summary>
  Private m_sSentImg As String
  Private m_lImgCtrSent As Integer
  Private Sub Me_evDispose()
    RemoveHandler evTcpConnected, AddressOf EventhandlerTcpConnected
    RemoveHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
    RemoveHandler evNetworkError, AddressOf EventhandlerNetworkError
    RemoveHandler evTcpClosed, AddressOf EventhandlerClosed
    m_lImgCtrSent = 0
  End Sub
  Public Shadows Event evConnected()
  Public Shadows Event evImgSent(ByVal sSo As String, ByVal sBq As String, ByVal sTc As String, ByVal eType As VIDEOWINTYP)
  Public Shadows Event evError(ByVal sMsg As String)
  Public Sub New()
    MyBase.New(cnstLocalEndpoint, cnstRcpName, True)
    ' The count taken before the Add is the index of this class's own status entry.
    m_iMyStatusIdx = p_losStatus.Count
    p_losStatus.Add("")
    ' Me_evDispose removes exactly these handlers.
    AddHandler evTcpConnected, AddressOf EventhandlerTcpConnected
    AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
    AddHandler evNetworkError, AddressOf EventhandlerNetworkError
    AddHandler evTcpClosed, AddressOf EventhandlerClosed
    AddHandler evDispose, AddressOf Me_evDispose
  End Sub
  ''' <summary>
  ''' This only opens TCP. IsConnected becomes True once "connect OK" has arrived.
  ''' </summary>
  Public Function Connect(ByVal sIpAddress As String, ByVal sTcpPort As String) As Boolean
    ' Login
    Return TcpConnect(sIpAddress, sTcpPort, AccVb_Encoding, True)
  End Function
  Public Sub Disconnect()
    m_bRcpConnected = False
    TcpDisconnect()
  End Sub
  Public ReadOnly Property IsConnected() As Boolean
    Get
      Return m_bRcpConnected
    End Get
  End Property
  Public Function SendImg(ByVal sSo As String, ByVal sBq As String, ByVal sTc As String, ByVal eType As VIDEOWINTYP, aby() As Byte) As Boolean
    Dim sMsg As String
    Dim sImg As String = ""
    If (Not m_bRcpConnected) Then
      LogMgr.LogMsg(Me, Me.GetType.ToString & ".SendImg: Could not send image because EITP is not connected", cLogMgr.eLOGMSGLEVEL.TRACE)
      Return False
    End If
    ' convert the picture bytes to a string
    If (Not (aby Is Nothing)) Then sImg = AccVb_Encoding.GetString(aby)
    ' send picture header (on error exit rutine with return false)
    sMsg = cnstMcStart & _
              vbTab & "so=" & sSo & _
              vbTab & "bq=" & sBq & _
              vbTab & "time=" & sTc & _
              vbTab & "type=" & CInt(eType) & _
              vbTab & "imglen=" & Len(sImg) & _
              vbCrLf
    If (Not (TcpSend(sMsg & sImg & cnstMcEnd & vbCrLf))) Then
      ' The counter only grows after a successful send, so +1 names the image that failed.
      p_losStatus(m_iMyStatusIdx) = "could not send img " & m_lImgCtrSent + 1
      m_sSentImg = ""
      Return False
    End If
    ' remember image, so that we get aware in TcpIncomingData after receiving UsimgOk or a closed connection
    sMsg = sSo & ":" & sBq & ":" & sTc & "->" & CInt(eType)
    ' Only one key is kept. A new send replaces it, so an ack for the earlier image is then
    ' reported as a mismatch.
    If (Len(m_sSentImg) <> 0) Then
      LogMgr.LogMsg(Me, Me.GetType.ToString & ".SendImg: A new imgage was sent, but acknowledge for previous image was not received yet: " & sMsg & " != " & m_sSentImg, cLogMgr.eLOGMSGLEVEL.TRACE)
    End If
    m_sSentImg = sMsg
    ' remember the sending of a image in the status
    m_lImgCtrSent += 1
    p_losStatus(m_iMyStatusIdx) = m_lImgCtrSent & ". image sending..."
    ' end
    Return True
  End Function
  Private Sub EventhandlerTcpConnected()
    ' send login string
    If (Not (TcpSend("connect " & p_sLocalRcpEndpoint & " to " & p_sRcpName & vbCrLf))) Then
      ErrorHandler(Me.GetType.ToString, MultiLang_Row(1267, "Absenden der Protokoll-Anmeldung ist fehlgeschlagen") & "!")
      Return
    End If
    ' disable further logging of this image stuff
    TcpDisableLogging()
  End Sub
  Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
    '.purp EITP-Interpreter
    Dim iPos1 As Integer
    Dim iPos2 As Integer
    m_sBuf &= sData
    If (Not (m_bRcpConnected)) Then
      ' login not yet finished
      ' check, whether login reponse is in the string
      iPos1 = InStr(1, m_sBuf, "connect OK" & vbCrLf)
      If (iPos1 <> 0) Then
        ' login response is in the string, remove it
        iPos2 = InStr(iPos1, m_sBuf, vbCrLf)
        m_sBuf = Left(m_sBuf, iPos1 - 1) & Mid(m_sBuf, iPos2 + Len(vbCrLf))
        ' let the outside world know that login was successful
        p_losStatus(m_iMyStatusIdx) = "OK"
        m_bRcpConnected = True
        RaiseEvent evConnected()
      End If
    Else
      ' login already done
      ' check whether line completes or removes opts
      Dim oLi As New cStringList("", vbTab, "=")
      ' is acknowledge of an sent image involved
      iPos1 = InStr(1, m_sBuf, cnstMcAcknowledge)
      ' Every complete ack line is consumed. One without its CRLF yet stays in the buffer for the
      ' next call.
      Do While (iPos1 > 0)
        ' check for end magic code
        iPos2 = InStr(iPos1, m_sBuf, vbCrLf)
        If (iPos2 = 0) Then Exit Do
        ' The whole acknowledge line is involved, copy it, and remove it from the buffer
        oLi.sList = Mid(m_sBuf, iPos1, iPos2 - iPos1)
        m_sBuf = Left(m_sBuf, iPos1 - 1) & Mid(m_sBuf, iPos2 + Len(vbCrLf))
        ' compute the sent img of the ack
        Dim sSo As String = oLi.GetValue("so", "")
        Dim sBq As String = oLi.GetValue("bq", "")
        Dim sTc As String = oLi.GetValue("time", "")
        Dim eType As VIDEOWINTYP = CType(AccVb_String2Int32(oLi.GetValue("type", "")), VIDEOWINTYP)
        Dim sImg As String = sSo & ":" & sBq & ":" & sTc & "->" & CInt(eType)
        ' check whether the ack is for the image, which was sent
        If (sImg = m_sSentImg) Then
          m_sSentImg = ""
          RaiseEvent evImgSent(sSo, sBq, sTc, eType)
          p_losStatus(m_iMyStatusIdx) = m_lImgCtrSent & ". image sent, remaining buflen = " & Len(m_sBuf)
        Else
          ErrorHandler(Me.GetType.ToString, "Die Gegenstelle hat den Empfang von Bild '" & sImg & "' bestätigt, gesendet wurde aber Bild '" & m_sSentImg & "'")
          p_losStatus(m_iMyStatusIdx) = "Error: Unexpected sentreceipt, remaining buflen = " & Len(m_sBuf)
        End If
        ' continue with next line
        iPos1 = InStr(1, m_sBuf, cnstMcAcknowledge)
      Loop
      ' end
      cObjectMgr.DisposeObj(oLi)
    End If
  End Sub
  Private Sub EventhandlerNetworkError(ByVal Sender As Object, ByVal oNetworkError As cNetworkError)
    ' network error wird von einer tiefer liegenden TCP-Ebene erkannt
    oNetworkError.ThisErrorWasHandledBy(Me)
    ErrorHandler(oNetworkError.Caller, oNetworkError.ErrorDescription)
  End Sub
  Private Sub EventhandlerClosed()
    ' Die VMS-Gegenstelle schließt die Verbindung
    p_losStatus(m_iMyStatusIdx) = "closed"
    m_bRcpConnected = False
    ' This clears partial data and any pending ack, so neither carries into a new connection.
    m_sBuf = ""
    m_sSentImg = ""
  End Sub
  Private Sub ErrorHandler(ByVal sModule As String, ByVal sMsg As String)
    If Len(sModule) <> 0 Then sModule = sModule & ": "
    LogMgr.LogMsg(Me, Me.GetType.ToString & " with protocol " & p_sRcpName & " connected to " & RemoteRcpEndpointDescription & " receives TcpError: Status=" & GetStatus(-1) & ", Msg=" & sModule & sMsg, cLogMgr.eLOGMSGLEVEL.CURTRCKNT)
    AccVb_Msg(Me, cTelveRen.MSGLEVEL, MultiLang_Row(1290, "Protokoll-Modul") & " " & p_sLocalRcpEndpoint, sModule & sMsg, "", Nothing, "", "RcpErrClntEitp", MSG_ACCEPTSTAT.MSGACCEPT_SRCHERR, True, True)
    RaiseEvent evError(sModule & sMsg)
  End Sub
End Class
