Partial Public Class RcpSvrHttp

    Private Const cnstLocalRcpEndpoint As String = "HTTP Server"
    Private Const cnstRcpName As String = "HTTP"

    ''' <summary>
    ''' Constructor without a root dir: only what the application hands over through
    ''' TcpMgr.evHttpRequest is sent, every other page is answered with 423.
    ''' </summary>
    Public Sub New()
        MyBase.New(cnstLocalRcpEndpoint, cnstRcpName, True)
        m_iMyStatusIdx = p_losStatus.Count
        p_losStatus.Add("")
        m_oDefragLines = New AccVbLib.cDefragLines
        AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        AddHandler evDispose, AddressOf EventhandlerDispose
    End Sub

End Class
