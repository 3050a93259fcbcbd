' Runs the client side of a line-based command protocol on top of cRcpBase's TCP connection:
' connect, challenge login, commands with a deadline, logout and close. Incoming data is
' reassembled into lines by m_oDefragLines, and each line is parsed into name/value pairs that
' drive the state held in m_eConStat through SetStatus. A one-second timer closes the connection
' once the deadline in m_i64SecTimeout, set by RcpConnect and RcpSendCmd, has passed. Every ending
' goes through CloseConnection, which raises evRcpDisconnectX and leaves CONSTAT_CLOSED. Other
' replies reach subclasses through evRcpLineReceived only once authentication is valid.
Imports System.Text

Public Class cRcpClntMimetraBase
  Inherits cRcpBase


#Region " Token "

  ''' <summary>
  ''' Field names of the protocol; outgoing commands are sent as "cmd=&lt;text&gt;", and replies
  ''' carry their kind in the rsp field.
  ''' </summary>
  Private Const tokenLogin As String = "login"
  Private Const tokenRsp As String = "rsp" 'Login, Logout
  Private Const tokenAnswer As String = "answer" '"ok",...
  Private Const tokenProtocolversion As String = "protocolversion"
  Private Const tokenServerchallenge As String = "serverchallenge" '<MD5 string> Wird zur Sanktionierung verwendet
  Private Const tokenClientresponse As String = "clientresponse" '<MD5 string> Ist die Antwort der Gegenstelle

#End Region


#Region " Members "

  ''' <summary>
  ''' Credentials kept from RcpConnect; they are only read to build the challenge response when the
  ''' server's login reply carries a server challenge.
  ''' </summary>
  Private m_sRcpUsr As String = ""
  Private m_sRcpPwd As String = ""
  Private m_eConStat As eConStat = eConStat.CONSTAT_IDLE
  ''' <summary>
  ''' Last command line sent, quoted in the timeout message and in the close reason.
  ''' </summary>
  Private m_sLastSentCmd As String = ""
  ''' <summary>
  ''' Absolute deadline in seconds as returned by DAT_GetCurrentSecond; 0 means no deadline is armed
  ''' and the timer check does nothing.
  ''' </summary>
  Private m_i64SecTimeout As Long = 0
  ''' <summary>
  ''' Slot in the shared p_losStatus list that belongs to this instance; SetStatus writes only this
  ''' entry.
  ''' </summary>
  Private m_iMyStatusIdx As Integer
  ''' <summary>
  ''' Reassembles raw TCP fragments into whole lines and raises evLineComplete for each one.
  ''' </summary>
  Private WithEvents m_oDefragLines As New AccVbLib.cDefragLines

#End Region


#Region " New "
  Public Sub New(ByRef sLocalRcpEndpoint As String, ByRef sRcpName As String)
    MyBase.New(sLocalRcpEndpoint, sRcpName, True)
    ' The index is taken before the Add, so it points at the entry added on the next line; with
    ' two existing entries, for example, the slot is 2.
    m_iMyStatusIdx = p_losStatus.Count
    p_losStatus.Add("")
    AddHandler evTcpConnected, AddressOf EventhandlerTcpConnected
    AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
    AddHandler evNetworkError, AddressOf EventhandlerNetworkError
    AddHandler evTcpClosed, AddressOf EventhandlerTcpClosed
    AddHandler Me.evDispose, AddressOf EventhandlerDispose
    ' The one-second tick drives the deadline check in Me_evTimer.
    AccVbLib.AccVbLib.TimerMgr.Subscribe(Me, AccVbLib.frmTimerMgr.TIMER_TYPE.TMR_TYPE_1SEC, AccVbLib.frmTimerMgr.eTimerEventsDependingOnAppStatus.Connected)
  End Sub

  ''' <summary>
  ''' Detaches the base-class handlers added in New so a disposed instance no longer receives TCP
  ''' events.
  ''' </summary>
  Private Sub cRcpClntMimetraBase_evDispose() Handles Me.evDispose
    RemoveHandler evTcpConnected, AddressOf EventhandlerTcpConnected
    RemoveHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
    RemoveHandler evNetworkError, AddressOf EventhandlerNetworkError
    RemoveHandler evTcpClosed, AddressOf EventhandlerTcpClosed
    RemoveHandler Me.evDispose, AddressOf EventhandlerDispose
  End Sub

#End Region

#Region " Connect/Disconnect "

  ''' <summary>
  ''' Returns False if the instance is disposed or TcpConnect fails, and leaves the state unchanged
  ''' in both cases. On success the state becomes CONSTAT_CONNECT_TCP and a deadline covers the TCP
  ''' connect. EventhandlerTcpConnected re-arms that deadline when it sends the login. Called at
  ''' second 1000 with the default 30, for example, the deadline is 1030.
  ''' </summary>
  Public Function RcpConnect(sIpAddress As String, sRemoteHostName As String, sTcpPort As String, sRcpUsr As String, sRcpPwd As String, Optional i64TimeoutSeconds As Long = 30) As Boolean
    If IsDisposed() Then Return False
    m_sRcpUsr = sRcpUsr
    m_sRcpPwd = sRcpPwd
    p_sRemoteHostName = sRemoteHostName
    AccVbLib.AccVbLib.LogMgr.LogMsg(Me, Me.GetType.ToString & ".RcpConnect from " & p_sLocalHostName & " to " & p_sRcpName & "@" & sRemoteHostName & "(" & sIpAddress & ":" & sTcpPort & ")", AccVbLib.cLogMgr.LOGLEVEL.DEBUG)
    If Not TcpConnect(sIpAddress, sTcpPort, Nothing, True) Then
      Return False
    End If
    SetStatus(eConStat.CONSTAT_CONNECT_TCP)
    m_i64SecTimeout = AccVbLib.DateAndTimeLib.DAT_GetCurrentSecond() + i64TimeoutSeconds
    Return True
  End Function

  Public Function RcpGetConStat() As eConStat
    Return m_eConStat
  End Function

#End Region


#Region " Send "

#Region " RcpSendCmd "

  ''' <summary>
  ''' Sends one CRLF-terminated line "cmd=&lt;sCmd&gt;". A positive timeout arms a new deadline
  ''' counted from now, 0 clears it, and a negative value keeps whatever deadline was armed before.
  ''' When the send fails, nothing is recorded or re-armed.
  ''' </summary>
  Public Function RcpSendCmd(ByRef sCmd As String, Optional i64TimeoutSeconds As Long = 30) As Boolean
    If Not IsTcpConnected() Then
      AccVbLib.AccVbLib.LogMgr.LogMsg(Me, Me.GetType.ToString & ".RcpSendCmd: Could not send following command to '" & RemoteRcpEndpointDescription & " cause TCP[" & TcpIndex & "] is not connected: " & sCmd, AccVbLib.cLogMgr.LOGLEVEL.WARN)
      Return False
    End If
    Dim sLine As String = "cmd=" & sCmd & vbCrLf
    If Not TcpSend(sLine) Then
      AccVbLib.AccVbLib.LogMgr.LogMsg(Me, Me.GetType.ToString & ".RcpSendCmd: Could not send following command to '" & RemoteRcpEndpointDescription & " cause TcpSend failed: " & sCmd, AccVbLib.cLogMgr.LOGLEVEL.WARN)
      Return False
    End If
    ' Recorded only after a successful send, so after a failed send a later timeout still names
    ' the previous command.
    m_sLastSentCmd = "cmd=" & sCmd
    If i64TimeoutSeconds > 0 Then
      m_i64SecTimeout = AccVbLib.DateAndTimeLib.DAT_GetCurrentSecond() + i64TimeoutSeconds
    ElseIf i64TimeoutSeconds = 0 Then
      m_i64SecTimeout = 0
    End If
    Return True
  End Function
#End Region

#Region " RcpResetTimeout "

  ''' <summary>
  ''' Clears the deadline. It is called after a successful login, so the authenticated session has
  ''' no pending timeout until the next command arms one.
  ''' </summary>
  Public Sub RcpResetTimeout()
    m_i64SecTimeout = 0
  End Sub
#End Region

#Region " RcpLogout "

  Public Sub RcpLogout(Optional sCaller As String = "")
    ' When authenticated, logout is sent with a 5 second timeout. Closing then waits for the
    ' logout reply or the timeout. A logout that cannot be sent closes at once, as below.
    If m_eConStat = eConStat.CONSTAT_AUTHVALID AndAlso RcpSendCmd("logout", 5) Then
      SetStatus(eConStat.CONSTAT_LOGOUT)
      Exit Sub
    End If
    ' Len of a non-empty string is non-zero and counts as True, so a caller name becomes " by
    ' <name>" in the close reason.
    If Len(sCaller) Then
      sCaller = " by " & sCaller
    End If
    ' Reached when not authenticated or when the logout command could not be sent; the connection
    ' is closed and TCP disconnected at once.
    CloseConnection(DISCONNECTREASON.DCR_LOGOUTFORCED, "RcpLogout was called" & sCaller & " in connection status " & m_eConStat.ToString, True)
  End Sub

#End Region

#End Region

#Region " Receive "


#Region " Protected events "

  Protected Event evGetRcpTimeout(ByRef i64RcpTimeout As Long)
  Protected Event evGetRcpPassword(ByRef sPwd As String, bPwdEncryption As Boolean)
  Protected Event evRcpRemoteVersion(ByRef sVersion As String, ByRef sLine As String)
  Protected Event evRcpLoginOk()
  ''' <summary>
  ''' Subscribers set bProcessed to True for lines they handle. It starts False, and a line left
  ''' unhandled is logged as an unknown response.
  ''' </summary>
  Protected Event evRcpLineReceived(ByRef sLine As String, dicParams As Dictionary(Of String, String), ByRef bProcessed As Boolean)
  Protected Event evRcpAliveOk()
  Protected Event evRcpLogoutOK()
  Protected Event evRcpError(ByRef sModule As String, ByRef sMsg As String)
  ''' <summary>
  ''' Raised once per close by CloseConnection, before the TCP disconnect and before the state
  ''' becomes CONSTAT_CLOSED.
  ''' </summary>
  Protected Event evRcpDisconnectX(eReason As DISCONNECTREASON, ByRef sReason As String)
#End Region

#Region " Protected UnrequestedResponse "

  ''' <summary>
  ''' Logs a reply that does not fit the current state; the line is escaped so control characters
  ''' stay readable in the log.
  ''' </summary>
  Protected Sub UnrequestedResponse(ByRef sLine As String, Optional sStatus As String = "")
    If Len(sStatus) Then
      sStatus = " in status " & sStatus
    End If
    AccVbLib.AccVbLib.LogMgr.LogMsg(Me, RemoteRcpEndpointDescription & " has sent '" & AccVbLib.AccVbLib.AccVb_Escaping(sLine) & "', but " & LocalRcpEndpointDescription & " was not expecting this" & sStatus & ".", AccVbLib.cLogMgr.LOGLEVEL.WARN)
  End Sub

#End Region

#Region " evTimer "

  Private Sub Me_evTimer(eTimerType As AccVbLib.frmTimerMgr.TIMER_TYPE, dblTimerValue As Double) Handles Me.evTimer
    Select Case eTimerType

      Case AccVbLib.frmTimerMgr.TIMER_TYPE.TMR_TYPE_1SEC
        '-------------------------------------------------
        If m_i64SecTimeout Then
          If AccVbLib.DateAndTimeLib.DAT_GetCurrentSecond() > m_i64SecTimeout Then
            ' In CONSTAT_LOGOUT no user message is shown when the logout reply does not arrive,
            ' but every state, including this one, still closes the connection below.
            Select Case m_eConStat
              Case eConStat.CONSTAT_LOGOUT
              Case Else
                AccVbLib.AccVbLib.AccVb_Msg(Me, AccVbLib.AccVbLib.MSGLEVEL.ERR, p_sLocalRcpEndpoint, LanguageText.GetText(142, "Timeout bei Verbindung zu '%0' im Zustand %1 nach Absenden von '%2'", RemoteRcpEndpointDescription, m_eConStat.ToString, m_sLastSentCmd), LanguageText.GetText(122, "Bitte prüfen Sie die Netzwerkverbindungen"), Nothing, "", "RcpErr_" & p_sRcpName & "_Timeout", AccVbLib.AccVbLib.MSG_ACCEPTSTAT.G5, True, False)
            End Select
            ' When it completes a close, CloseConnection sets m_i64SecTimeout back to 0, which
            ' stops further ticks from firing.
            CloseConnection(DISCONNECTREASON.DCR_CMDTIMEOUT, "Timeout in state " & m_eConStat.ToString & " after sending '" & m_sLastSentCmd & "'", True)
          End If
        End If
        '-------------------------------------------------

    End Select
  End Sub

#End Region

#End Region


#Region " TCP-Events "

  ''' <summary>
  ''' Starts the login as soon as TCP is up: sends "cmd=login" with the default 30-second deadline
  ''' and moves to CONSTAT_LOGIN to await the server's login reply.
  ''' </summary>
  Private Sub EventhandlerTcpConnected()
    If IsDisposed() Then Exit Sub
    RcpSendCmd(tokenLogin)
    SetStatus(eConStat.CONSTAT_LOGIN)
  End Sub

  Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
    If IsDisposed() Then Exit Sub
    ' Only buffers the fragment; complete lines are handled in m_oDefragLines_evLineComplete.
    m_oDefragLines.Analyse(sData)
  End Sub

  Private Sub EventhandlerNetworkError(ByVal Sender As Object, ByVal oNetworkError As cNetworkError)
    If IsDisposed() Then Exit Sub
    ' Marks the error as taken by this instance, then turns it into a close with DCR_TCPERROR.
    oNetworkError.ThisErrorWasHandledBy(Me)
    ErrorHandler(DISCONNECTREASON.DCR_TCPERROR, oNetworkError.Caller, oNetworkError.ErrorDescription)
  End Sub

  Private Sub EventhandlerTcpClosed()
    If IsDisposed() Then Exit Sub
    ' No disconnect is requested here, so TcpDisconnect is not called on this path. The close is
    ' skipped if the state is already CONSTAT_CLOSED.
    CloseConnection(DISCONNECTREASON.DCR_TCPCLOSED, "EventhandlerTcpClosed")
  End Sub

#End Region

#Region " Dispose "
  ''' <summary>
  ''' Runs on evDispose. It stops all timer subscriptions so no deadline check follows, resets the
  ''' state and deadline, and disposes the line reassembler.
  ''' </summary>
  Private Sub EventhandlerDispose()
    AccVbLib.AccVbLib.TimerMgr.Unsubscribe(Me, AccVbLib.frmTimerMgr.TIMER_TYPE.TMR_TYPE_ALL)
    SetStatus(eConStat.CONSTAT_IDLE)
    m_i64SecTimeout = 0
    AccVbLib.cObjectMgr.DisposeObj(m_oDefragLines)
  End Sub
#End Region


#Region " m_oDefragLines.evLineComplete "

  ''' <summary>
  ''' Parses one complete line and dispatches on its rsp field. Syntax errors are logged, but the
  ''' line is still processed with whatever pairs were recovered.
  ''' </summary>
  Private Sub m_oDefragLines_evLineComplete(ByRef sLine As String) Handles m_oDefragLines.evLineComplete
    Dim sError As String = Nothing
    Dim Params As Dictionary(Of String, String) = AccVb_DeEscapingMimetraParams(sLine, sError)
    If Len(sError) Then
      AccVbLib.AccVbLib.LogMgr.LogMsg(Me, LocalRcpEndpointDescription & " has detected syntax errors in response from " & RemoteRcpEndpointDescription & " via " & p_sRcpName & ": " & sError & vbCrLf & AccVbLib.AccVbLib.AccVb_Escaping(sLine), AccVbLib.cLogMgr.LOGLEVEL.WARN)
    End If
    Dim sRsp As String = AccVbLib.AccVbLib.AccVB_Get(Params, tokenRsp)
    ' Starts True so that login, logout and not-logged-in lines are never reported as unknown;
    ' only the pass-through branch sets it False.
    Dim bLineWasProcessed As Boolean = True
    Try
      Select Case sRsp
        Case tokenLogin
          Select Case m_eConStat
            Case eConStat.CONSTAT_LOGIN, eConStat.CONSTAT_AUTH  'warum auch login? weil die Rückantwort auch bei Login kommt, wenn er schon früher funktionierte
              Dim sProtVer As String = AccVbLib.AccVbLib.AccVB_Get(Params, tokenProtocolversion)
              If Len(sProtVer) Then
                RaiseEvent evRcpRemoteVersion(sProtVer, sLine)
              End If
              ' The answer is compared in lower case by prefix, so "OK" and "ok, ..." both count
              ' as success. Success clears the deadline and raises evRcpLoginOk.
              If LCase(AccVbLib.AccVbLib.AccVB_Get(Params, tokenAnswer)).StartsWith("ok") Then
                SetStatus(eConStat.CONSTAT_AUTHVALID)           'Der Login ist ok
                RcpResetTimeout()
                RaiseEvent evRcpLoginOk()
              Else
                ' A reply without success that carries a server challenge is answered with a
                ' second login command. That command holds the MD5 string of
                ' "user:password:challenge", re-arms the 30-second deadline and moves the state to
                ' CONSTAT_AUTH, where the next login reply is accepted. A reply with neither ok
                ' nor a challenge changes nothing and is left to the deadline.
                Dim sChallange As String = AccVbLib.AccVbLib.AccVB_Get(Params, tokenServerchallenge)
                If Len(sChallange) Then
                  Dim sClientResponse As String = AccVbLib.AccVbLib.AccVb_MD5string(m_sRcpUsr & ":" & m_sRcpPwd & ":" & sChallange)
                  RcpSendCmd(tokenLogin & ";" & tokenClientresponse & "=" & sClientResponse)
                  SetStatus(eConStat.CONSTAT_AUTH)
                End If
              End If
            Case Else
              UnrequestedResponse(sLine)
          End Select
        ' A logout reply is accepted only after RcpLogout has sent one. It raises evRcpLogoutOK
        ' and closes with DCR_LOGOUTOK.
        Case "logout"
          Select Case m_eConStat
            Case eConStat.CONSTAT_LOGOUT
              RaiseEvent evRcpLogoutOK()
              CloseConnection(DISCONNECTREASON.DCR_LOGOUTOK, "logout OK", True)
            Case Else
              UnrequestedResponse(sLine)
          End Select
        Case Else
          ' Any other reply goes to subclasses only in CONSTAT_AUTHVALID; before that it is logged
          ' and dropped.
          If m_eConStat = eConStat.CONSTAT_AUTHVALID Then
            bLineWasProcessed = False
            RaiseEvent evRcpLineReceived(sLine, Params, bLineWasProcessed)
          Else
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, RemoteRcpEndpointDescription & " has sent '" & AccVbLib.AccVbLib.AccVb_Escaping(sLine) & "', but " & LocalRcpEndpointDescription & " was not logged in.", AccVbLib.cLogMgr.LOGLEVEL.WARN)
          End If
      End Select
      If Not bLineWasProcessed Then
        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, LocalRcpEndpointDescription & " has received an unknown response from " & RemoteRcpEndpointDescription & " via " & p_sRcpName & ": " & AccVbLib.AccVbLib.AccVb_Escaping(sLine), AccVbLib.cLogMgr.LOGLEVEL.WARN)
      End If
    Catch ex As Exception
      ' Exceptions thrown while dispatching, including from evRcpLineReceived subscribers, are
      ' reported with the connection details and the escaped line. The connection is not closed
      ' here.
      AccVbLib.AccVbLib.AccVb_Msg(Me, AccVbLib.AccVbLib.MSGLEVEL.EXCEPTION, Me.GetType.ToString & ".cRcpClntNplBase.m_oDefragLines_evLineComplete", ex.ToString, "?", Nothing, "Remote endpoint: " & RemoteRcpEndpointDescription & vbLf & "Connection index: " & TcpIndex & vbLf & "Connection status: " & m_eConStat.ToString() & vbLf & "Received RCP line: " & AccVbLib.AccVbLib.AccVb_Escaping(sLine), "RcpErr_ExceptionLineComplete", AccVbLib.AccVbLib.MSG_ACCEPTSTAT.G5, True, True)
    End Try
  End Sub

#Region " AccVb_DeEscapingMimetraParams "
  ''' <summary>
  ''' Splits a line like "rsp=login;answer=ok" into the pairs rsp → login and answer → ok. A ';'
  ''' ends a pair, the first '=' separates name from value, and later '=' signs stay in the value,
  ''' so "a=b=c" gives a → "b=c". Backslash escapes work in names and values, and "\;" yields a
  ''' literal ';'. Returns Nothing for a Nothing input and an empty dictionary for an empty string.
  ''' </summary>
  Public Function AccVb_DeEscapingMimetraParams(ByRef s As String, Optional ByRef sError As String = Nothing) As Dictionary(Of String, String)
    If s Is Nothing Then Return Nothing
    Dim dicRc As New Dictionary(Of String, String)()

    Dim sbParamName As New StringBuilder
    Dim sbParamValue As New StringBuilder
    Dim bWasEscapeChar As Boolean = False
    Dim bWithinValue As Boolean = False
    Dim sbErrors As New StringBuilder

    ' Routes a character to the name or the value depending on whether the pair's '=' has been
    ' seen.
    Dim AddChar As Action(Of Char) =
      Sub(ch As Char)
        If bWithinValue Then
          sbParamValue.Append(ch)
        Else
          sbParamName.Append(ch)
        End If
      End Sub

    For i As Integer = 0 To s.Length - 1
      Dim ch As Char = s.Chars(i)
      If bWasEscapeChar Then
        bWasEscapeChar = False
        Select Case ch
          Case "\"c : AddChar("\"c)
          Case "a"c : AddChar(ChrW(7))
          Case "b"c : AddChar(ControlChars.Back)
          Case "f"c : AddChar(ControlChars.FormFeed)
          Case "n"c : AddChar(ControlChars.Lf)
          Case "r"c : AddChar(ControlChars.Cr)
          Case "t"c : AddChar(ControlChars.Tab)
          Case "v"c : AddChar(ControlChars.VerticalTab)
          Case "e"c : AddChar(ChrW(27))
          Case "'"c : AddChar("'"c)
          Case """"c : AddChar(""""c)
          Case "?"c : AddChar("?"c)
          Case ";"c : AddChar(";"c)
          ' An unknown escape keeps the character itself and records its position and character
          ' code as an error.
          Case Else
            AddChar(ch)
            sbErrors.Append("[" & i & "]='" & ch & "'(" & Asc(ch) & "), ")
        End Select
      Else
        Select Case ch
          Case ";"c
            If bWithinValue Then
              ' Dictionary.Add throws ArgumentException when a name repeats within one line.
              dicRc.Add(sbParamName.ToString, sbParamValue.ToString)
              sbParamName.Clear()
              sbParamValue.Clear()
              bWithinValue = False
            Else
              ' A ';' before any '=' only records an error; the name text collected so far is not
              ' cleared.
              sbErrors.Append("[" & i & "]=';' without previous param value, ")
            End If
          Case "="c
            If bWithinValue Then
              AddChar(ch)
            Else
              ' An empty name is reported, but the value is still collected and stored under the
              ' empty name.
              If sbParamName.Length = 0 Then
                sbErrors.Append("[" & i & "]='=' without previous param name, ")
              End If
              bWithinValue = True
            End If
          Case Else
            ' A backslash only sets the flag, and the next character decides what is added; a
            ' trailing backslash adds nothing.
            If ch = "\"c Then
              bWasEscapeChar = True
            Else
              AddChar(ch)
            End If
        End Select
      End If
    Next
    ' The last pair needs no closing ';'.
    If bWithinValue Then dicRc.Add(sbParamName.ToString, sbParamValue.ToString)
    If sbErrors.Length Then
      ' sError is only assigned when errors were found. Each entry ends in ", ", which Substring
      ' strips from the logged text.
      sError = sbErrors.ToString
      AccVbLib.AccVbLib.LogMgr.LogMsg("AccVbLib", "AccVb_DeEscapingMimetraParams: Invalid escaped chars [<position>]='<character>'(<asciicode>): " & sError.Substring(0, sError.Length - 2) & " in string '" & s & "'", AccVbLib.cLogMgr.LOGLEVEL.WARN)
    End If
    Return dicRc
  End Function
#End Region

#End Region

  ''' <summary>
  ''' States in the order of a normal session: idle, TCP connect, login sent, challenge response
  ''' sent, authenticated, logout sent, closed.
  ''' </summary>
  Public Enum eConStat
    CONSTAT_IDLE = 0
    CONSTAT_CONNECT_TCP = 1
    CONSTAT_LOGIN = 2
    CONSTAT_AUTH = 3
    CONSTAT_AUTHVALID = 4
    CONSTAT_LOGOUT = 5
    CONSTAT_CLOSED = 6
  End Enum

#Region " State machine "

  ''' <summary>
  ''' Sets the state and writes a matching status text into this instance's p_losStatus slot. Every
  ''' state change in the class goes through here, so the text always matches m_eConStat.
  ''' </summary>
  Private Sub SetStatus(eConStat As eConStat)
    m_eConStat = eConStat
    Select Case m_eConStat
      Case eConStat.CONSTAT_IDLE
        p_losStatus(m_iMyStatusIdx) = ""
      Case eConStat.CONSTAT_CONNECT_TCP
        p_losStatus(m_iMyStatusIdx) = "Connecting on TCP level..."
      Case eConStat.CONSTAT_LOGIN
        p_losStatus(m_iMyStatusIdx) = "Login requested..."
      Case eConStat.CONSTAT_AUTH
        p_losStatus(m_iMyStatusIdx) = "Authentication sent..."
      Case eConStat.CONSTAT_AUTHVALID
        p_losStatus(m_iMyStatusIdx) = "Authentication is valid"
      Case eConStat.CONSTAT_LOGOUT
        p_losStatus(m_iMyStatusIdx) = "Logout sent..."
      Case eConStat.CONSTAT_CLOSED
        p_losStatus(m_iMyStatusIdx) = "Connection was closed"
      Case Else
        p_losStatus(m_iMyStatusIdx) = "Error: Invalid Status " & m_eConStat.ToString
    End Select
  End Sub

#End Region

#Region " P R I V A T E     F U N C T I O N S "

#Region " ErrorHandler "

  ''' <summary>
  ''' Ignores errors during logout or while the base class is disconnecting. Otherwise it logs,
  ''' raises evRcpError with the remote endpoint appended to the message, then closes with a TCP
  ''' disconnect.
  ''' </summary>
  Private Sub ErrorHandler(eReason As DISCONNECTREASON, sModule As String, sMsg As String)
    If (m_eConStat = eConStat.CONSTAT_LOGOUT) Or p_bDisconnecting Then Exit Sub
    Dim sCaller As String = sModule
    If Len(sCaller) Then sCaller = sCaller & ": "
    sMsg = sMsg & ", " & LanguageText.GetText(127, "Gegenstelle") & ": " & RemoteRcpEndpointDescription
    AccVbLib.AccVbLib.LogMgr.LogMsg(Me, Me.GetType.ToString & " with protocol " & p_sLocalRcpEndpoint & " receives TcpError: Status=" & GetStatus(-1) & ", Msg=" & sCaller & sMsg, AccVbLib.cLogMgr.LOGLEVEL.ERR)
    RaiseEvent evRcpError(sModule, sMsg)

    CloseConnection(eReason, "ErrorHandler", True)

  End Sub

#End Region

  ''' <summary>
  ''' Every close in this class ends here. The log entry is written on each call, even when the
  ''' state is already CONSTAT_CLOSED and nothing else happens.
  ''' </summary>
  Private Sub CloseConnection(eReason As DISCONNECTREASON, sReason As String, Optional bDisconnect As Boolean = False)
    AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & TcpIndex & "] " & Me.GetType.ToString & ".CloseConnection: Reason=" & sReason & AccVbLib.AccVbLib.TimerMgr.CheckTimerStatus(100), AccVbLib.cLogMgr.LOGLEVEL.DEBUG)
    If m_eConStat = eConStat.CONSTAT_CLOSED Then Exit Sub
    ' Static keeps the flag across calls on this instance. It blocks re-entry while
    ' evRcpDisconnectX subscribers or TcpDisconnect run, so a nested CloseConnection call returns
    ' at once.
    Static bDisconnectXBlocked As Boolean = False
    If bDisconnectXBlocked Then Exit Sub
    bDisconnectXBlocked = True
    RaiseEvent evRcpDisconnectX(eReason, sReason)
    If bDisconnect Then
      TcpDisconnect()
    End If
    ' After this, closes from the timer, TCP events or errors return early until the state leaves
    ' CONSTAT_CLOSED.
    SetStatus(eConStat.CONSTAT_CLOSED)
    p_sRemoteRcpEndpoint = ""
    m_i64SecTimeout = 0
    bDisconnectXBlocked = False
  End Sub

#End Region

End Class
