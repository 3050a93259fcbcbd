' Stand-in (stubs/RcpPeer) for the BQA host's EITP2 image receiver, as LorvoRia's ImageTransferClient uses it:
' the sign-on, then per image a header line and exactly imglen bytes, each answered by the acknowledgement that
' echoes so, bq, time and type.
Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports TelveRen

Public Class cPeerEitp2
    Inherits cPeerLineBase

    Private Const cnstLocalRcpEndpoint As String = "BqaHost ImageTransfer"
    Private Const cnstRcpName As String = "EITP2"

    ''' <summary>
    ''' Header of the image whose bytes are being received (Nothing: waiting for a header).
    ''' </summary>
    Private m_oImg As cStringList = Nothing
    Private m_iImgLen As Integer = 0
    Private m_lImgCtr As Integer = 0

    Public Sub New()
        MyBase.New(cnstLocalRcpEndpoint, cnstRcpName)
    End Sub

    Protected Overrides Function SignOn() As Boolean
        ' one character per byte from now on, so that imglen counts the characters and the acknowledgement
        ' echoes the header's bytes unchanged
        Return ConnectLineSignOn(Text.Encoding.GetEncoding(28591))
    End Function

    Protected Overrides Sub Analyse()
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
            End If
        Loop
    End Sub

    Protected Overrides Sub Reset()
        cObjectMgr.DisposeObj(m_oImg)
    End Sub

End Class
