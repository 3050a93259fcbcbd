''' <summary>
''' A protocol module on a pooled TCP connection (ctlTcpRcp). The TCP manager and the dispatcher
''' reach every module through this interface; cRcpBase implements it.
''' </summary>
Public Interface IRcp
    ''' <summary>
    ''' Binds the module to the connection; called before the socket connects, or when a dispatcher
    ''' offers the incoming data of an accepted connection.
    ''' </summary>
    Sub Init(ByVal oTcp As ctlTcpRcp)
    ReadOnly Property Protocol As String
    ''' <summary>
    ''' True: Dispose also disconnects the TCP connection of the module.
    ''' </summary>
    Property DisconnectTcpAtDispose As Boolean
    Sub Dispose()
End Interface
