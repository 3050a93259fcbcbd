' Stand-in (stubs/RcpPeer) for a Mimetra device, as TelveRen's cRcpClntMimetraBase talks to it: login with a
' challenge (the client answers with the MD5 of user:password:challenge; user and password from the command
' line), a reply to each command, logout.
Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports TelveRen

''' <summary>
''' Claims a connection whose first line is cmd=login, then splits the buffer at each LF, drops a
''' trailing CR and answers every line. A login without clientresponse issues a fresh challenge and
''' clears the login, and the status slot shows the login state after each line.
''' </summary>
Public Class cPeerMimetra
    Inherits cPeerLineBase

    Private Const cnstLocalRcpEndpoint As String = "Mimetra"
    Private Const cnstRcpName As String = "Mimetra"
    Private Const cnstProtocolVersion As String = "1.0"

    Private m_sChallenge As String = ""
    Private m_bLoggedIn As Boolean = False

    Public Sub New()
        MyBase.New(cnstLocalRcpEndpoint, cnstRcpName)
    End Sub

    Protected Overrides Function SignOn() As Boolean
        ' a Mimetra client begins with its login, it sends no connect line
        Dim iPos As Integer = InStr(m_sBuf, vbLf)
        Return iPos > 0 AndAlso Left(m_sBuf, iPos - 1).TrimEnd(ControlChars.Cr) = "cmd=login"
    End Function

    Protected Overrides Sub Analyse()
        Dim iPos As Integer = InStr(m_sBuf, vbLf)
        While iPos > 0
            Dim sLine As String = Left(m_sBuf, iPos - 1).TrimEnd(ControlChars.Cr)
            m_sBuf = Mid(m_sBuf, iPos + 1)
            LineReceived(sLine)
            iPos = InStr(m_sBuf, vbLf)
        End While
    End Sub

    Private Sub LineReceived(ByVal sLine As String)
        PeerOut(p_sRcpName, TcpIndex, "<--", sLine)
        ' cmd=<command>[;<name>=<value>]...
        Dim asItems() As String = Split(sLine, ";")
        Dim sCmd As String = If(asItems(0).StartsWith("cmd="), Mid(asItems(0), 5), asItems(0))
        Dim sClientResponse As String = ""
        For Each sItem As String In asItems
            If sItem.StartsWith("clientresponse=") Then sClientResponse = Mid(sItem, Len("clientresponse=") + 1)
        Next
        Select Case sCmd
            Case "login"
                If Len(sClientResponse) = 0 Then
                    m_sChallenge = Guid.NewGuid().ToString("N")
                    m_bLoggedIn = False
                    Send("rsp=login;answer=challenge;serverchallenge=" & m_sChallenge & ";protocolversion=" & cnstProtocolVersion)
                ElseIf Len(m_sChallenge) <> 0 AndAlso
                       LCase(sClientResponse) = LCase(AccVb_MD5string(m_sMimetraUsr & ":" & m_sMimetraPwd & ":" & m_sChallenge)) Then
                    m_bLoggedIn = True
                    m_sChallenge = ""
                    Send("rsp=login;answer=ok;protocolversion=" & cnstProtocolVersion)
                Else
                    m_bLoggedIn = False
                    Send("rsp=login;answer=denied")
                End If
            Case "logout"
                m_bLoggedIn = False
                Send("rsp=logout;answer=ok")
            Case Else
                Send("rsp=" & sCmd & ";answer=" & If(m_bLoggedIn, "ok", "not logged in"))
        End Select
        p_losStatus(m_iMyStatusIdx) = If(m_bLoggedIn, "logged in", "not logged in")
    End Sub

    Protected Overrides Sub Reset()
        m_bLoggedIn = False
    End Sub

End Class
