' Stand-in (stubs/RcpPeer) for the BQA host's BQA_RCP server, as LorvoRia's cRcpClntBqa uses it: after the login
' "select bqa" is confirmed, the client's events (connect, status) are written out, and the vbr lines typed on
' the standard input are pushed to every client that has selected its bqa.
Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports TelveRen

Public Class cPeerBqaRcp
    Inherits cPeerNplBase

    Private Const cnstLocalRcpEndpoint As String = "BqaHost"
    Private Const cnstRcpName As String = "BQA_RCP"
    ' the key with which LorvoRia's client encodes the password
    Private Const cnstRcpKey As String = "<RCP_KEY>"

    ''' <summary>
    ''' Connections that have selected a bqa, in order.
    ''' </summary>
    Private Shared ReadOnly m_loSelected As New List(Of cPeerBqaRcp)

    Public Sub New()
        MyBase.New(cnstLocalRcpEndpoint, cnstRcpName, cnstRcpKey)
        AddHandler evRcpLineReceived, AddressOf EventhandlerRcpLineReceived
        AddHandler evRcpDisconnectX, AddressOf EventhandlerRcpDisconnect
        AddHandler evDispose, AddressOf EventhandlerDispose
    End Sub

    ''' <summary>
    ''' Sends "rsp=vbr" with the given TAB-separated items (idx=, url=, cmd=) to every client that has
    ''' selected its bqa.
    ''' </summary>
    Public Shared Sub SendVbr(ByVal sItems As String)
        If m_loSelected.Count = 0 Then Console.WriteLine("RcpPeer: no BQA client has selected its bqa")
        For Each o As cPeerBqaRcp In m_loSelected.ToArray()
            o.Respond("vbr", vbTab & sItems)
        Next
    End Sub

    Private Sub EventhandlerRcpLineReceived(ByRef sLine As String, ByRef sCmd As String, ByRef sCmdId As String, ByRef bProcessed As Boolean)
        bProcessed = True
        Select Case sCmd
            Case "select bqa"
                Dim oPrm As New cStringList(sLine, vbTab, "=")
                Dim iBqa As Integer = AccVb_String2Int32(oPrm.GetValue("bqa", ""))
                cObjectMgr.DisposeObj(oPrm)
                If iBqa < 1 Then
                    Respond("select bqa failed", sCmdId & vbTab & "cmt=there is no BQA with index " & iBqa)
                Else
                    If Not m_loSelected.Contains(Me) Then m_loSelected.Add(Me)
                    Respond("select bqa OK", sCmdId)
                End If
            Case cnstEvt
                ' events get no answer; the line is written out as received
            Case Else
                bProcessed = False
        End Select
    End Sub

    Private Sub EventhandlerRcpDisconnect(ByVal eReason As DISCONNECTREASON, ByRef sReason As String)
        m_loSelected.Remove(Me)
    End Sub

    Private Sub EventhandlerDispose()
        m_loSelected.Remove(Me)
        RemoveHandler evRcpLineReceived, AddressOf EventhandlerRcpLineReceived
        RemoveHandler evRcpDisconnectX, AddressOf EventhandlerRcpDisconnect
    End Sub

End Class
