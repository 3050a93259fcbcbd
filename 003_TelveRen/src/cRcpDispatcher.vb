''' <summary>
''' A class that keeps a list of IRcp objects, and forwards their dispose events when being disposed.
''' </summary>
Public Class cRcpDispatcher
    Inherits AccVbLib.cAccVbClass


    Private ReadOnly m_oTcp As ctlTcpRcp

    Private ReadOnly m_loIRcp As New List(Of IRcp)

    ''' <summary>
    ''' This is our 'Init' method, but NOT implementing the 'Init' method of our base class cAccVbClass, which makes no sense here, so I leave it Friend.
    ''' </summary>
    ''' <param name="oTCP"></param>
    Friend Sub New(oTCP As ctlTcpRcp, loIRcp As List(Of IRcp))
        m_oTcp = oTCP
        ' The caller's list is kept by reference, not copied, so protocols added through
        ' AddProtocol also land in the caller's list.
        m_loIRcp = loIRcp

        ' An empty list is only reported. The dispatcher stays usable, and AddProtocol can still
        ' add handlers later.
        If m_loIRcp.Count = 0 Then
            AccVbLib.AccVb_AppError("RcpDispatcher", "There was an incoming TCP call, but no protocol module to handle it")
        Else
            For Each o In m_loIRcp
                o.Init(m_oTcp)
            Next
        End If
    End Sub
    Private m_oExeptThisRcpFromClose As IRcp = Nothing
    ''' <summary>
    ''' A variant for dispose which allows to exept 'oExeptThis from being close.
    ''' </summary>
    ''' <param name="oExeptThisRcpFromClose"></param>
    Friend Shadows Sub Dispose(Optional oExeptThisRcpFromClose As IRcp = Nothing)
        ' This must be set before MyBase.Dispose so the evDispose handler can skip the module that
        ' asked for the dispose.
        m_oExeptThisRcpFromClose = oExeptThisRcpFromClose
        MyBase.Dispose()
    End Sub

    Private Sub cRcpDispatcher_evDispose() Handles Me.evDispose
        For Each o In m_loIRcp
            If o IsNot m_oExeptThisRcpFromClose Then
                ' make sure to destroy only protocol modules that do NOT disconnect the tcp at dispose.
                ' Because we are called by them at dispose !
                o.DisconnectTcpAtDispose = False
                o.Dispose()
            End If
        Next
    End Sub

    Public Sub AddProtocol(oRcp As IRcp)
        m_loIRcp.Add(oRcp)
        ' Modules added later get the same Init with the TCP control as those passed to the
        ' constructor.
        oRcp.Init(m_oTcp)
    End Sub
End Class
