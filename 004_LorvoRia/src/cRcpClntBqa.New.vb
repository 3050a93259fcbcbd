''' <summary>
''' The other part of cRcpClntBqa: its constructor, which also attaches the handler that
''' Me_evDispose removes.
''' </summary>
Partial Public Class cRcpClntBqa

    ''' <summary>
    ''' sLocalRcpEndpoint is the device type of this client: the BQA receives it in the connect line
    ''' ("connect &lt;devtype&gt; to BQA_RCP"), as login name and as devtype.
    ''' </summary>
    Public Sub New(ByVal sLocalRcpEndpoint As String)
        MyBase.New(sLocalRcpEndpoint, MINVER_BQA_RCP)
        ' Without this no vbr push reaches evBqaClntCmd or evBqaClntUrl.
        AddHandler evCmdReceived, AddressOf EventhandlerCmdReceived
    End Sub

End Class
