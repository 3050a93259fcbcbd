' Stand-in (stubs/RcpPeer): common part of the line-based receivers that stand in for the BQA host's image
' receivers (EITP2, EITP) and a Mimetra device: the status slot, the buffer of received text, claiming the
' connection when the client's first data is recognised, and writing the sent lines to stdout.
Imports AccVbLib
Imports TelveRen

Public MustInherit Class cPeerLineBase
    Inherits cRcpBase

    Protected m_iMyStatusIdx As Integer
    ''' <summary>
    ''' True once this module has recognised the client's first data and serves the connection.
    ''' </summary>
    Protected m_bMine As Boolean = False
    ''' <summary>
    ''' Received text not analysed yet.
    ''' </summary>
    Protected m_sBuf As String = ""

    Protected Sub New(ByVal sLocalRcpEndpoint As String, ByVal sRcpName As String)
        MyBase.New(sLocalRcpEndpoint, sRcpName, True)
        m_iMyStatusIdx = p_losStatus.Count
        p_losStatus.Add("")
        AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        AddHandler evTcpClosed, AddressOf EventhandlerTcpClosed
        AddHandler evDispose, AddressOf EventhandlerDispose
    End Sub

    ''' <summary>
    ''' Looks at the start of m_sBuf: True when it is this protocol's client (the module then serves the connection).
    ''' </summary>
    Protected MustOverride Function SignOn() As Boolean

    ''' <summary>
    ''' Takes what it can from m_sBuf.
    ''' </summary>
    Protected MustOverride Sub Analyse()

    ''' <summary>
    ''' Forgets the state of a connection (closed or disposed).
    ''' </summary>
    Protected Overridable Sub Reset()
    End Sub

    ''' <summary>
    ''' Sign-on of the image receivers: the line "connect &lt;endpoint&gt; to &lt;name&gt;", answered by "connect OK";
    ''' from then on the connection's text is read and written with oEncoding.
    ''' </summary>
    Protected Function ConnectLineSignOn(ByVal oEncoding As Text.Encoding) As Boolean
        Dim iPos As Integer = InStr(m_sBuf, vbCrLf)
        If iPos = 0 Then Return False
        Dim sLine As String = Left(m_sBuf, iPos - 1)
        ' the client's endpoint holds blanks and an "Ü" in the client's encoding: only the ends are compared
        If Not (sLine.StartsWith("connect ") AndAlso sLine.EndsWith(" to " & p_sRcpName)) Then Return False
        m_sBuf = Mid(m_sBuf, iPos + 2)
        p_sRemoteRcpEndpoint = Mid(sLine, 9, Len(sLine) - 8 - Len(" to " & p_sRcpName))
        PeerOut(p_sRcpName, TcpIndex, "<--", sLine)
        Tcp.StringEncoder = oEncoding
        TcpDisableLogging()
        Send("connect OK")
        Return True
    End Function

    Protected Sub Send(ByVal sLine As String)
        TcpSend(sLine & vbCrLf)
    End Sub

    ''' <summary>
    ''' Writes out each line sent.
    ''' </summary>
    Protected Overloads Overrides Function TcpSend(ByVal sData As String) As Boolean
        PeerOutSent(p_sRcpName, TcpIndex, sData)
        Return MyBase.TcpSend(sData)
    End Function

    Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
        m_sBuf &= sData
        If Not m_bMine Then
            If Not SignOn() Then Exit Sub
            bThisIsForMe = True
            m_bMine = True
        End If
        Analyse()
    End Sub

    Private Sub EventhandlerTcpClosed()
        If m_bMine Then PeerOut(p_sRcpName, TcpIndex, "--", "connection closed")
        m_bMine = False
        m_sBuf = ""
        Reset()
    End Sub

    Private Sub EventhandlerDispose()
        RemoveHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        RemoveHandler evTcpClosed, AddressOf EventhandlerTcpClosed
        Reset()
    End Sub

End Class
