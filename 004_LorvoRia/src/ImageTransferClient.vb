' Sends images to a remote peer over a line-based TCP protocol and waits for the peer to
' acknowledge each one. Connect opens the TCP link. When the base class reports the link, a login
' line is sent. The protocol counts as connected only after the peer answers "connect OK", and
' evConnected is then raised. SendImg writes a tab-separated header line followed by the raw image
' bytes and remembers a key for that image. Incoming data goes to m_oDefragLines, whose completed
' lines are matched against that key to raise evImgSent. Progress goes into this instance's own
' slot in p_losStatus, and failures raise evError.
Option Strict Off
Option Explicit On

Imports TelveRen
Imports AccVbLib

Public Class ImageTransferClient

    Inherits TelveRen.cRcpBase

    Private Const cnstLocalEndpoint As String = "EBÜS" & " ImageTransfer Client Ver2"
    Private Const cnstRcpName As String = "EITP2"

    'Protokoll-Relevante Daten:
    Private m_iMyStatusIdx As Integer
    ''' <summary>
    ''' Set only between the peer's "connect OK" and a disconnect or close. SendImg refuses to send
    ''' unless it is set, and incoming lines are read as acknowledgements only while it is set.
    ''' </summary>
    Private m_bRcpConnected As Boolean
    Private m_sBuf As String
    ''' <summary>
    ''' Holds the key of the image whose acknowledgement is still pending; it is empty when nothing
    ''' is pending.
    ''' </summary>
    Private m_sSentImg As String
    ''' <summary>
    ''' Counts the images sent and appears in the status text; a failed send takes its increment
    ''' back.
    ''' </summary>
    Private m_lImgCtrSent As Integer
    ''' <summary>
    ''' Either empty or a tab-led "bqaidx=" field, which SendImg appends right after the time value
    ''' in every header.
    ''' </summary>
    Private m_sBqaIdx As String
    Private WithEvents m_oDefragLines As cDefragLines

    Public Event evConnected()
    Public Event evImgSent(sSo As String, sBq As String, sTc As String, eType As VIDEOWINTYP)
    Public Event evError(ByVal sMsg As String)

    Public Sub New()
        MyBase.New(cnstLocalEndpoint, cnstRcpName, True)
        ' The count taken before the Add is the index of this class's own status entry.
        m_iMyStatusIdx = p_losStatus.Count
        p_losStatus.Add("")
        m_oDefragLines = New cDefragLines
        ' Me_evDispose removes exactly these handlers.
        AddHandler MyBase.evTcpConnected, AddressOf EventhandlerTcpConnected
        AddHandler MyBase.evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        AddHandler MyBase.evNetworkError, AddressOf EventhandlerNetworkError
        AddHandler MyBase.evTcpClosed, AddressOf EventhandlerTcpClosed
        AddHandler MyBase.evDispose, AddressOf Me_evDispose
    End Sub

    '----------------<Public Methods and Properties>------------------------------------------

    Public Function Connect(ByVal sIpAddress As String, ByVal sTcpPort As String, Optional ByVal sBqaIdx As String = "") As Boolean
        ' An empty sBqaIdx leaves any value set by an earlier Connect in place; sBqaIdx "5" gives
        ' a tab followed by "bqaidx=5".
        If Len(sBqaIdx) Then
            Me.m_sBqaIdx = vbTab & "bqaidx=" & sBqaIdx
        End If
        ' The result only reports the TCP connect; the protocol counts as connected later, when
        ' "connect OK" arrives.
        Return TcpConnect(sIpAddress, sTcpPort, AccVb_Encoding, True)
    End Function

    Public Sub Disconnect()
        ' Cleared before the TCP close, so SendImg rejects new images at once.
        m_bRcpConnected = False
        TcpDisconnect()
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return m_bRcpConnected
        End Get
    End Property

    Public Function SendImg(ByVal sSo As String, ByVal sBq As String, ByVal sTc As String,
                            ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal eType As VIDEOWINTYP, ByVal aby() As Byte) As Boolean
        If Not m_bRcpConnected Then
            LogMgr.LogMsg(Me, Me.GetType.ToString & ".SendImg: Could not send image because EITP2 is not connected", 2)
            Return False
        End If

        ' A missing acknowledgement only logs a warning. The new image is still sent and its key
        ' replaces the old one, so a late acknowledgement for the old image is then reported as
        ' unexpected.
        If Len(m_sSentImg) Then
            LogMgr.LogMsg(Me, Me.GetType.ToString & ".SendImg(" & sSo & ":" & sBq & ":" & sTc & "->" & CStr(eType) & ") was called, but acknowledge for previous image '" & m_sSentImg & "' was not received yet", 2)
        End If

        ' The header is one CRLF-terminated line of tab-separated key=value pairs, and imglen
        ' tells the peer how many raw bytes follow. For example, a 640x480 image of 1000 bytes
        ' carries "wid=640", "hei=480" and "imglen=1000".
        Dim sMsg As String = "so=" & sSo & vbTab &
                             "bq=" & sBq & vbTab &
                             "time=" & sTc & m_sBqaIdx & vbTab &
                             "wid=" & CStr(iWidth) & vbTab &
                             "hei=" & CStr(iHeight) & vbTab &
                             "type=" & CStr(eType) & vbTab &
                             "imglen=" & aby.Length & vbCrLf
        ' This key must be built exactly like sAckedImg in m_oDefragLines_evLineComplete, because
        ' the acknowledgement is matched by plain string equality. For example, so=3, bq=7,
        ' time=120000 and type LIVE give "3:7:120000->1".
        m_sSentImg = sSo & ":" & sBq & ":" & sTc & "->" & CStr(eType)
        m_lImgCtrSent += 1
        p_losStatus.Item(m_iMyStatusIdx) = CStr(m_lImgCtrSent) & ". image sending..."
        ' On either send failure, the key and the counter are rolled back, so the next image
        ' reuses this number and no acknowledgement is awaited.
        If Not TcpSend(sMsg) Then
            p_losStatus.Item(m_iMyStatusIdx) = "could not send header of img " & CStr(m_lImgCtrSent)
            m_sSentImg = ""
            m_lImgCtrSent -= 1
            Return False
        End If
        ' The binary data follows the header line directly, with no separator.
        If Not TcpSend(aby) Then
            p_losStatus.Item(m_iMyStatusIdx) = "could not send binary data of img " & CStr(m_lImgCtrSent)
            m_sSentImg = ""
            m_lImgCtrSent -= 1
            Return False
        End If
        Return True
    End Function

    '----------------</Public Methods and Properties>-----------------------------------------

    Private Sub Me_evDispose()
        RemoveHandler MyBase.evTcpConnected, AddressOf EventhandlerTcpConnected
        RemoveHandler MyBase.evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        RemoveHandler MyBase.evNetworkError, AddressOf EventhandlerNetworkError
        RemoveHandler MyBase.evTcpClosed, AddressOf EventhandlerTcpClosed

        Me.m_lImgCtrSent = 0
    End Sub

    Private Sub EventhandlerTcpConnected()
        ' The peer's reply to this login line is handled in m_oDefragLines_evLineComplete.
        If Not TcpSend("connect " & p_sLocalRcpEndpoint & " to " & p_sRcpName & vbCrLf) Then
            ErrorHandler(Me.GetType.ToString, MultiLang_Row(1267, "Absenden der Protokoll-Anmeldung ist fehlgeschlagen") & "!")
        Else
            TcpDisableLogging()
        End If
    End Sub

    Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
        ' m_oDefragLines collects the received text and raises evLineComplete, which is handled
        ' below.
        m_oDefragLines.Analyse(sData)
    End Sub

    Private Sub EventhandlerNetworkError(ByVal Sender As Object, ByVal oNetworkError As TelveRen.cNetworkError)
        ' Marks the error as handled by this instance before reporting it through ErrorHandler.
        oNetworkError.ThisErrorWasHandledBy(Me)
        ErrorHandler(oNetworkError.Caller, oNetworkError.ErrorDescription)
    End Sub

    Private Sub EventhandlerTcpClosed()
        p_losStatus.Item(m_iMyStatusIdx) = "closed"
        m_bRcpConnected = False
        m_sBuf = ""
        ' Dropping the pending key means an acknowledgement that arrives after a reconnect will
        ' not match.
        m_sSentImg = ""
    End Sub

    Private Sub m_oDefragLines_evLineComplete(ByRef sLine As String) Handles m_oDefragLines.evLineComplete
        ' Once connected, every line is treated as an acknowledgement; before that, only "connect
        ' OK" has an effect and other lines are ignored.
        If m_bRcpConnected Then
            Dim oSL As cStringList = New cStringList(sLine, vbTab, "=")
            Dim sSo As String = oSL.GetValue("so", "")
            Dim sBq As String = oSL.GetValue("bq", "")
            Dim sTc As String = oSL.GetValue("time", "")
            Dim sStatus As String = oSL.GetValue("status", "")
            ' The type field carries the enum's numeric value, just as CStr(eType) wrote it in
            ' SendImg.
            Dim eType As VIDEOWINTYP = CType(AccVb_String2Int32(oSL.GetValue("type", "")), VIDEOWINTYP)
            Call cObjectMgr.DisposeObj(oSL)

            ' bqaidx, wid, hei and imglen are not part of the key, so only so, bq, time and type
            ' have to match.
            Dim sAckedImg As String = sSo & ":" & sBq & ":" & sTc & "->" & CStr(eType)
            ' On a mismatch m_sSentImg stays set, so the image that was sent is still awaited.
            If sAckedImg = m_sSentImg Then
                m_sSentImg = ""
                RaiseEvent evImgSent(sSo, sBq, sTc, eType)
                p_losStatus.Item(m_iMyStatusIdx) = CStr(m_lImgCtrSent) & ". image sent, remaining buflen = " & CStr(Len(m_sBuf)) &
                                                   ", status message from remote instance: " & sStatus
            Else
                ErrorHandler(Me.GetType.ToString, "Die Gegenstelle hat den Empfang von Bild '" & sAckedImg & "' bestätigt, gesendet wurde aber Bild '" & m_sSentImg & "', " &
                             "status message from remote instance: " & sStatus)
                p_losStatus.Item(m_iMyStatusIdx) = "Error: Unexpected sentreceipt, remaining buflen = " & CStr(Len(m_sBuf)) &
                                                   ", status message from remote instance: " & sStatus
            End If
            Return
        End If

        If sLine = "connect OK" Then
            p_losStatus.Item(m_iMyStatusIdx) = "OK"
            m_bRcpConnected = True
            RaiseEvent evConnected()
            Return
        End If
    End Sub

    Private Sub ErrorHandler(ByVal sModule As String, ByVal sMsg As String)

        ' Adds ": " only when a module name is given, so "X" and "msg" give "X: msg".
        If Len(sModule) Then sModule &= ": "
        LogMgr.LogMsg(Me, Me.GetType.ToString & " with protocol " & p_sRcpName & " connected to " & RemoteRcpEndpointDescription & " receives TcpError: " &
                           "Status=" & GetStatus() & ", " &
                           "Msg=" & sModule & sMsg, 3)
        AccVb_Msg(Me, MSGLEVEL.MSGERROR, MultiLang_Row(1290, "Protokoll-Modul") & " " & p_sLocalRcpEndpoint,
                  sModule & sMsg, "", Nothing, "", "RcpErrEITP2")

        ' Listeners receive the same module-prefixed text that was logged and shown.
        RaiseEvent evError(sModule & sMsg)
    End Sub

End Class
