Imports AccVbLib.AccVbLib

Partial Public Class cRcpClntBqa
    Inherits cRcpClntBqaBase

    '/// Events
    '/// ******
    Public Event evBqaClntCmd(ByVal lIdx As Integer, ByVal sCmd As String)
    Public Event evBqaClntUrl(ByVal lIdx As Integer, ByVal sUrl As String)
    ''' <summary>
    ''' Runs when evDispose is raised and detaches EventhandlerCmdReceived from evCmdReceived, so
    ''' received lines no longer reach this handler.
    ''' </summary>
    Private Sub Me_evDispose() Handles Me.evDispose
        RemoveHandler evCmdReceived, AddressOf EventhandlerCmdReceived
    End Sub

    '/// public Methods
    '/// **************
    Public Sub Connect(ByRef sIpAddress As String, ByRef sTcpPort As String, ByRef sRcpPwd As String, ByRef sBqaIndex As String)
        ' Forwards all four strings unchanged to BqaRcpConnect; this class adds no validation of
        ' its own.
        BqaRcpConnect(sIpAddress, sTcpPort, sRcpPwd, sBqaIndex)
    End Sub

    ''' <summary>
    ''' Turns one received line into client events. If a line has both a cmd and a url key, both
    ''' events fire with the same idx, cmd first.
    ''' </summary>
    Private Sub EventhandlerCmdReceived(ByVal oRcpLine As AccVbLib.cStringList)

        ' An index of 0 is treated as instance 1.
        Dim idx As Integer = AccVb_String2Int32(oRcpLine.GetValue("idx", ""))
        If (idx = 0) Then
            idx = 1
        End If

        'cmd
        If oRcpLine.ExistValue("cmd") Then
            ' The whole received line (sList) is logged at level 10, not just the cmd value.
            LogMgr.LogMsg(Me, Me.GetType().ToString & ".EventhandlerCmdReceived cmd: " & oRcpLine.sList, 10)
            RaiseEvent evBqaClntCmd(idx, oRcpLine.GetValue("cmd", ""))
        End If

        'Url
        If oRcpLine.ExistValue("url") Then
            ' Checked independently of cmd, so a url key is handled whether or not a cmd key was
            ' present.
            LogMgr.LogMsg(Me, Me.GetType().ToString & ".EventhandlerCmdReceived url: " & oRcpLine.sList, 10)
            ' The index is passed on so only the matching form instance acts on the URL.
            RaiseEvent evBqaClntUrl(idx, oRcpLine.GetValue("url", ""))
        End If
    End Sub
End Class
