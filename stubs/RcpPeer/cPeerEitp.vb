' Stand-in (stubs/RcpPeer) for the BQA host's older EITP image receiver, as LorvoRia's cRcpClntEitp uses it: the
' sign-on, then per image the start line, the image as text and the end code, answered by the acknowledgement
' line that echoes so, bq, time and type.
Imports AccVbLib
Imports TelveRen

Public Class cPeerEitp
    Inherits cPeerLineBase

    Private Const cnstLocalRcpEndpoint As String = "BqaHost ImageTransfer"
    Private Const cnstRcpName As String = "EITP"
    Private Const cnstMcStart As String = "magic code=EBÜS Bildübertragung Start"
    Private Const cnstMcEnd As String = "magic code=EBÜS Bildübertragung Ende"
    Private Const cnstMcAcknowledge As String = "magic code=EBÜS Bildübertragung bestätigt"

    ''' <summary>
    ''' Start line of the image being received (Nothing: waiting for one).
    ''' </summary>
    Private m_oImg As cStringList = Nothing
    Private m_lImgCtr As Integer = 0

    Public Sub New()
        MyBase.New(cnstLocalRcpEndpoint, cnstRcpName)
    End Sub

    Protected Overrides Function SignOn() As Boolean
        ' the client writes its lines and the image text in Windows-1252, one character per byte
        Return ConnectLineSignOn(Text.Encoding.GetEncoding(1252))
    End Function

    Protected Overrides Sub Analyse()
        Do
            If m_oImg Is Nothing Then
                Dim iPos As Integer = InStr(m_sBuf, vbCrLf)
                If iPos = 0 Then Exit Do
                Dim sStart As String = Left(m_sBuf, iPos - 1)
                m_sBuf = Mid(m_sBuf, iPos + 2)
                PeerOut(p_sRcpName, TcpIndex, "<--", sStart)
                If sStart.StartsWith(cnstMcStart & vbTab) Then m_oImg = New cStringList(sStart, vbTab, "=")
            Else
                ' the image text runs up to the end code
                Dim iPos As Integer = InStr(m_sBuf, cnstMcEnd & vbCrLf)
                If iPos = 0 Then Exit Do
                Dim iImgLen As Integer = iPos - 1
                m_sBuf = Mid(m_sBuf, iPos + Len(cnstMcEnd & vbCrLf))
                m_lImgCtr += 1
                PeerOut(p_sRcpName, TcpIndex, "<--", "(" & iImgLen & " characters of image " & m_lImgCtr & ", imglen=" & m_oImg.GetValue("imglen", "") & ")")
                PeerOut(p_sRcpName, TcpIndex, "<--", cnstMcEnd)
                p_losStatus(m_iMyStatusIdx) = m_lImgCtr & " images received"
                Send(cnstMcAcknowledge & vbTab &
                     "so=" & m_oImg.GetValue("so", "") & vbTab &
                     "bq=" & m_oImg.GetValue("bq", "") & vbTab &
                     "time=" & m_oImg.GetValue("time", "") & vbTab &
                     "type=" & m_oImg.GetValue("type", ""))
                cObjectMgr.DisposeObj(m_oImg)
            End If
        Loop
    End Sub

    Protected Overrides Sub Reset()
        cObjectMgr.DisposeObj(m_oImg)
    End Sub

End Class
