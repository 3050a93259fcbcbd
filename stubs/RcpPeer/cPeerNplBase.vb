' Stand-in (stubs/RcpPeer): common part of the two RCP servers that stand in for the video workstation (AMS_RCP)
' and the BQA host (BQA_RCP). The RCP handshake, login with password, alive and logout are cRcpSvrNplBase's own
' work; this class gives it the password of the command line and writes the received and sent lines to stdout.
Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports TelveRen

Public Class cPeerNplBase
    Inherits cRcpSvrNplBase

    Private WithEvents m_oOutLines As New cDefragLines
    ''' <summary>
    ''' Data received before cRcpSvrNplBase recognised its connect line; written out once it did.
    ''' </summary>
    Private m_sPending As String = ""
    ''' <summary>
    ''' The connection once this module serves it: its data is written out before cRcpSvrNplBase
    ''' processes it.
    ''' </summary>
    Private m_oTcp As ctlTcpRcp = Nothing

    Public Sub New(ByVal sLocalRcpEndpoint As String, ByVal sRcpName As String, ByVal sRcpKey As String)
        MyBase.New(sLocalRcpEndpoint, sRcpName, sRcpKey)
        ' added after cRcpSvrNplBase's own handler, so it sees whether that one claimed the data
        AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        AddHandler evGetRcpPassword, AddressOf EventhandlerGetRcpPassword
        AddHandler evRcpDisconnectX, AddressOf EventhandlerRcpDisconnect
        AddHandler evDispose, AddressOf EventhandlerDispose
    End Sub

    ''' <summary>
    ''' Answers a command (sId: its id, or further items beginning with a TAB) and writes the answer out.
    ''' </summary>
    Protected Function Respond(ByVal sRsp As String, Optional ByVal sId As String = "") As Boolean
        Return RcpRespond(sRsp, sId)
    End Function

    ''' <summary>
    ''' Writes out each line sent, also the answers that cRcpSvrNplBase gives itself.
    ''' </summary>
    Protected Overloads Overrides Function TcpSend(ByVal sData As String) As Boolean
        PeerOutSent(p_sRcpName, TcpIndex, sData)
        Return MyBase.TcpSend(sData)
    End Function

    Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
        If m_oTcp IsNot Nothing Then Exit Sub
        m_sPending &= sData
        If Not bThisIsForMe Then Exit Sub
        ' the connect line, which cRcpSvrNplBase has answered already
        m_oOutLines.Analyse(m_sPending)
        m_sPending = ""
        m_oTcp = Tcp
        AddHandler m_oTcp.evTcpReceive, AddressOf TcpReceiveHandler
    End Sub

    ''' <summary>
    ''' Raised by the connection before its text goes to the protocol module.
    ''' </summary>
    Private Sub TcpReceiveHandler(ByVal Sender As ctlTcpRcp, ByRef aby() As Byte, ByRef oRcp As IRcp)
        m_oOutLines.Analyse(Sender.StringEncoder.GetString(aby))
    End Sub

    Private Sub m_oOutLines_evLineComplete(ByRef sLine As String) Handles m_oOutLines.evLineComplete
        PeerOut(p_sRcpName, TcpIndex, "<--", sLine)
    End Sub

    Private Sub EventhandlerGetRcpPassword(ByRef sPwd As String, ByRef bPwdEncryption As Boolean)
        ' the client sends the password encoded with the RCP key (cSEC)
        sPwd = m_sRcpPwd
        bPwdEncryption = True
    End Sub

    Private Sub EventhandlerRcpDisconnect(ByVal eReason As DISCONNECTREASON, ByRef sReason As String)
        If m_oTcp Is Nothing Then Exit Sub
        PeerOut(p_sRcpName, TcpIndex, "--", "connection closed (" & eReason.ToString & ": " & sReason & ")")
        RemoveHandler m_oTcp.evTcpReceive, AddressOf TcpReceiveHandler
        m_oTcp = Nothing
    End Sub

    Private Sub EventhandlerDispose()
        If m_oTcp IsNot Nothing Then RemoveHandler m_oTcp.evTcpReceive, AddressOf TcpReceiveHandler
        m_oTcp = Nothing
        RemoveHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        RemoveHandler evGetRcpPassword, AddressOf EventhandlerGetRcpPassword
        RemoveHandler evRcpDisconnectX, AddressOf EventhandlerRcpDisconnect
        cObjectMgr.DisposeObj(m_oOutLines)
    End Sub

End Class
