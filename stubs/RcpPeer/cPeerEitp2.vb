' Stand-in (stubs/RcpPeer) for the BQA host's EITP2 image receiver, as LorvoRia's ImageTransferClient uses it:
' the sign-on, then per image a header line and exactly imglen bytes, each answered by the acknowledgement that
' echoes so, bq, time and type.
Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports TelveRen

Public Class cPeerEitp2
    Inherits cRcpBase

    Private Const cnstLocalRcpEndpoint As String = "BqaHost ImageTransfer"
    Private Const cnstRcpName As String = "EITP2"

    Private m_iMyStatusIdx As Integer
    Private m_bConnectOK As Boolean = False
    Private m_sBuf As String = ""
    ''' <summary>
    ''' Header of the image whose bytes are being received (Nothing: waiting for a header).
    ''' </summary>
    Private m_oImg As cStringList = Nothing
    Private m_iImgLen As Integer = 0
    Private m_lImgCtr As Integer = 0

    Public Sub New()
        MyBase.New(cnstLocalRcpEndpoint, cnstRcpName, True)
        m_iMyStatusIdx = p_losStatus.Count
        p_losStatus.Add("")
        AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        AddHandler evTcpClosed, AddressOf EventhandlerTcpClosed
        AddHandler evDispose, AddressOf EventhandlerDispose
    End Sub

    Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
        m_sBuf &= sData
        If Not m_bConnectOK Then
            Dim iPos As Integer = InStr(m_sBuf, vbCrLf)
            If iPos = 0 Then Exit Sub
            Dim sLine As String = Left(m_sBuf, iPos - 1)
            ' the client's endpoint holds blanks and an "Ü" in the client's encoding: only the ends are compared
            If Not (sLine.StartsWith("connect ") AndAlso sLine.EndsWith(" to " & cnstRcpName)) Then Exit Sub
            bThisIsForMe = True
            m_bConnectOK = True
            m_sBuf = Mid(m_sBuf, iPos + 2)
            p_sRemoteRcpEndpoint = Mid(sLine, 9, Len(sLine) - 8 - Len(" to " & cnstRcpName))
            PeerOut(p_sRcpName, TcpIndex, "<--", sLine)
            ' one character per byte from now on, so that imglen counts the characters and the acknowledgement
            ' echoes the header's bytes unchanged
            Tcp.StringEncoder = Text.Encoding.GetEncoding(28591)
            TcpDisableLogging()
            Send("connect OK")
        End If

        Do
            If m_oImg Is Nothing Then
                Dim iPos As Integer = InStr(m_sBuf, vbCrLf)
                If iPos = 0 Then Exit Do
                Dim sHeader As String = Left(m_sBuf, iPos - 1)
                m_sBuf = Mid(m_sBuf, iPos + 2)
                PeerOut(p_sRcpName, TcpIndex, "<--", sHeader)
                m_oImg = New cStringList(sHeader, vbTab, "=")
                m_iImgLen = AccVb_String2Int32(m_oImg.GetValue("imglen", ""))
            Else
                If Len(m_sBuf) < m_iImgLen Then Exit Do
                m_sBuf = Mid(m_sBuf, m_iImgLen + 1)
                m_lImgCtr += 1
                PeerOut(p_sRcpName, TcpIndex, "<--", "(" & m_iImgLen & " bytes of image " & m_lImgCtr & ")")
                p_losStatus(m_iMyStatusIdx) = m_lImgCtr & " images received"
                Send("so=" & m_oImg.GetValue("so", "") & vbTab &
                     "bq=" & m_oImg.GetValue("bq", "") & vbTab &
                     "time=" & m_oImg.GetValue("time", "") & vbTab &
                     "type=" & m_oImg.GetValue("type", "") & vbTab &
                     "status=image " & m_lImgCtr & " received, " & m_iImgLen & " bytes")
                cObjectMgr.DisposeObj(m_oImg)
                m_oImg = Nothing
            End If
        Loop
    End Sub

    Private Sub Send(ByVal sLine As String)
        PeerOut(p_sRcpName, TcpIndex, "-->", sLine)
        TcpSend(sLine & vbCrLf)
    End Sub

    Private Sub EventhandlerTcpClosed()
        If m_bConnectOK Then PeerOut(p_sRcpName, TcpIndex, "--", "connection closed")
        m_bConnectOK = False
        m_sBuf = ""
        cObjectMgr.DisposeObj(m_oImg)
        m_oImg = Nothing
    End Sub

    Private Sub EventhandlerDispose()
        RemoveHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        RemoveHandler evTcpClosed, AddressOf EventhandlerTcpClosed
        cObjectMgr.DisposeObj(m_oImg)
    End Sub

End Class
