' Drives the client side of an RCP line protocol over a TCP connection owned by the base class.
' After the socket connects it sends a connect line, optionally with a random AES seed. It then
' walks a handshake of version exchange, login and password authentication, where each step is
' triggered by the remote's reply line and recorded in m_eConStat. Incoming TCP data is
' reassembled into lines by m_oDefragLines, whose line event runs this state machine and, once
' authenticated, hands unknown lines to subclasses through evRcpLineReceived. A single absolute
' deadline, m_i64SecTimeout, is set by each sent command and checked on a timer tick; expiry, TCP
' errors, remote closure, failed authentication and logout all end in CloseConnection.
Imports System.Text

Imports AccVbLib


Public Class cRcpClntNplBase
    Inherits cRcpBase


    '=== Properties ===

    Public Enum CONSTAT As Integer
        ''' <summary>
        ''' In a normal handshake the states advance in declaration order: IDLE, then CONNECT_TCP
        ''' after RcpConnect, CONNECT_RCP once the connect line is sent, CHECKVER, LOGIN, AUTH, and
        ''' AUTHVALID when login_ok arrives. LOGOUT and CLOSED are entered from RcpLogout and
        ''' CloseConnection. LOGIN can also jump straight to AUTHVALID if the remote answers
        ''' login_ok without asking for authentication.
        ''' </summary>
        CONSTAT_IDLE = 0
        CONSTAT_CONNECT_TCP = 1
        CONSTAT_CONNECT_RCP = 2
        CONSTAT_CHECKVER = 3
        CONSTAT_LOGIN = 4
        CONSTAT_AUTH = 5
        CONSTAT_AUTHVALID = 6
        CONSTAT_LOGOUT = 7
        CONSTAT_CLOSED = 8
    End Enum


    ''' <summary>
    ''' Key handed to cSEC when the password plus the remote's aid value is encoded for the auth
    ''' command.
    ''' </summary>
    Private ReadOnly m_sRcpKey$ = ""
    ''' <summary>
    ''' Set on each RcpConnect and read only when the remote asks for authentication.
    ''' </summary>
    Private m_sRcpPwd$ = ""
    ''' <summary>
    ''' Every reply line is checked against this state to decide whether it was expected; it changes
    ''' through SetStatus, except in RcpLogout, which assigns LOGOUT directly.
    ''' </summary>
    Private m_eConStat As CONSTAT = CONSTAT.CONSTAT_IDLE
    ''' <summary>
    ''' Sent as the name value of the login command that follows the version check.
    ''' </summary>
    Private ReadOnly m_sMyLoginName$ = ""
    ''' <summary>
    ''' Lower bound passed to AccVb_CheckVersion; a remote below it only produces a warning, and the
    ''' handshake continues.
    ''' </summary>
    Private ReadOnly m_sMinRemoteVersion$ = ""
    ''' <summary>
    ''' Supplied by RcpConnect; each entry is appended to the get version command followed by a tab,
    ''' and Nothing adds nothing.
    ''' </summary>
    Private m_losAdditionalVersionInfo As List(Of String)

    ''' <summary>
    ''' Text of the last command line without CRLF, quoted in timeout messages and logs.
    ''' </summary>
    Private m_sLastSentCmd$ = ""
    ''' <summary>
    ''' Absolute deadline in seconds as returned by DAT_GetCurrentSecond, where 0 means no reply is
    ''' awaited. Example: a command sent at second 1000 with timeout 30 gives 1030, and the
    ''' per-second tick closes the connection at the first second greater than 1030.
    ''' </summary>
    Private m_i64SecTimeout& = 0

    ''' <summary>
    ''' Index of this instance's slot in the base class status list; it is taken as the list count
    ''' just before the slot is added, so it points at that new entry.
    ''' </summary>
    Private m_iMyStatusIdx%
    ' Remote Version info
    Private m_sRemoteProduct$ = ""
    ''' <summary>
    ''' These remote fields stay empty until a get_version_ok reply arrives in CHECKVER state, and
    ''' CloseConnection does not clear them.
    ''' </summary>
    Private m_sRemoteProtocol$ = ""
    Private m_sRemoteVersion$ = ""
    Private m_sRemoteProductVersion$ = ""
    Private m_sRemotePlatform$ = ""
    Private m_sRemoteLocalIp$ = ""
    Private m_sRemoteMachineName$ = ""

    ''' <summary>
    ''' Chosen per RcpConnect; when set, the connect line carries a random seed and AES is switched
    ''' on for the TCP link after that line is sent.
    ''' </summary>
    Private m_bEncrypt As Boolean = False

    ''' <summary>
    ''' Collects fragments of incoming TCP data and raises evLineComplete for each full line; it is
    ''' disposed in EventhandlerDispose.
    ''' </summary>
    Private WithEvents m_oDefragLines As New cDefragLines()


    ''' <summary>
    ''' Registers a status slot, wires the base class TCP and dispose events to this class's
    ''' handlers, and subscribes to two timer types that drive alive checks and timeout handling
    ''' regardless of application status.
    ''' </summary>
    Public Sub New(sLocalRcpEndpoint$, sRcpName$, sMyLoginName$, sRcpKey$, sMinRemoteVersion$)
        MyBase.New(sLocalRcpEndpoint, sRcpName, True)

        m_sMyLoginName = sMyLoginName
        m_sRcpKey = sRcpKey
        m_sMinRemoteVersion = sMinRemoteVersion

        ' Register status variable
        m_iMyStatusIdx = p_losStatus.Count
        p_losStatus.Add("")

        '=== TCP Event Handler ===
        AddHandler evTcpConnected, AddressOf Me.EventhandlerTcpConnected
        AddHandler evTcpIncomingData, AddressOf Me.EventhandlerTcpIncomingData
        AddHandler evNetworkError, AddressOf Me.EventhandlerNetworkError
        AddHandler evTcpClosed, AddressOf Me.EventhandlerTcpClosed

        '=== General Event Handler ===
        AddHandler MyBase.evDispose, AddressOf Me.EventhandlerDispose

        ' Register Timer
        TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TIMER3_SECONDS, frmTimerMgr.eTimerEventsDependingOnAppStatus.ALWAYS)
        ' The TIMER3_SECONDS tick schedules alive commands, while the TIMERS_SECONDS tick sends
        ' postponed alives and enforces the deadline in m_i64SecTimeout.
        TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TIMERS_SECONDS, frmTimerMgr.eTimerEventsDependingOnAppStatus.ALWAYS)

    End Sub


    ''' <summary>
    ''' Detaches the handlers added in the constructor when the base class raises evDispose, so a
    ''' disposed instance stops reacting to TCP events.
    ''' </summary>
    Private Sub cRcpClntNplBase_evDispose() Handles MyBase.evDispose
        RemoveHandler evTcpConnected, AddressOf Me.EventhandlerTcpConnected
        RemoveHandler evTcpIncomingData, AddressOf Me.EventhandlerTcpIncomingData
        RemoveHandler evNetworkError, AddressOf Me.EventhandlerNetworkError
        RemoveHandler evTcpClosed, AddressOf Me.EventhandlerTcpClosed
        RemoveHandler MyBase.evDispose, AddressOf Me.EventhandlerDispose
    End Sub


    ''' <summary>
    ''' Returns False when the instance is disposed or TcpConnect fails, and True once TcpConnect
    ''' reports success. The RCP handshake itself runs later from EventhandlerTcpConnected and the
    ''' line handler, so True does not mean login succeeded; callers watch RcpGetConStat or
    ''' evRcpLoginOk for that.
    ''' </summary>
    Public Function RcpConnect( _
    ByVal sIpAddress$, _
    ByVal sRemoteHostName$, _
    ByVal sTcpPort$, _
    ByVal sRcpPwd$, _
    ByVal losMyAdditionalVersionInfo As List(Of String), _
    Optional ByVal i64TimeoutSeconds& = 30, _
    Optional ByVal bEncrypt As Boolean = False _
    ) As Boolean

        'Called to connect to a remote Rcp with a specific name
        '=========================================================================================================================

        If IsDisposed() Then Return False

        ' Stored before connecting so the event handlers that run the handshake have the password,
        ' remote host name and encryption choice.
        m_sRcpPwd = sRcpPwd
        p_sRemoteHostName = sRemoteHostName
        m_bEncrypt = bEncrypt
        LogMgr.LogMsg(Me, Me.GetType().ToString & ".RcpConnect from " & p_sRcpName & "@" & p_sLocalHostName & If(m_bEncrypt, " encrypted", "") & " to " & p_sRcpName & "@" & sRemoteHostName & "(" & sIpAddress & ":" & sTcpPort & ")", LogMgr.ACCVB_LOG_MSG_TYPES.DEBUGMSG)

        ' IP-Verbindung aufbauen
        If Not TcpConnect(sIpAddress, sTcpPort, Nothing, True) Then Return False
        SetStatus(CONSTAT.CONSTAT_CONNECT_TCP)

        ' Timeout setzen
        m_i64SecTimeout = DAT_GetCurrentSecond() + i64TimeoutSeconds

        ' The deadline just set covers the TCP connect phase; EventhandlerTcpConnected later
        ' replaces it with its own 30-second deadline. The list reference is kept as is and read
        ' only when connect OK arrives.
        m_losAdditionalVersionInfo = losMyAdditionalVersionInfo

        Return True

    End Function


    Public Function RcpGetConStat() As CONSTAT
        Return m_eConStat
    End Function


    ''' <summary>
    ''' Sends one line, "cmd=" plus sCmd plus an optional id plus CRLF, and arms the deadline. sId
    ''' is normalized: "7" becomes the delimiter followed by "id=7", while a value that already
    ''' starts with the delimiter is sent unchanged. A positive timeout sets now plus that many
    ''' seconds, zero clears the deadline, and a negative value leaves any existing deadline in
    ''' place. When TCP is down or TcpSend fails it returns False without touching the deadline.
    ''' </summary>
    Public Function RcpSendCmd(ByRef sCmd$, Optional ByVal sId$ = "", Optional ByVal i64TimeoutSeconds& = 30) As Boolean
        'Called for remote command executions
        '=========================================================================================================================

        ' Prepare
        If Len(sId) AndAlso
        Left(sId, 1) <> cnstEventDelimiter Then
            sId = cnstEventDelimiter & "id=" & sId
        End If

        ' Check
        If Not IsTcpConnected() Then
            LogMgr.LogMsg(Me, Me.GetType().ToString & ".RcpSendCmd: Could not send following command to '" & RemoteRcpEndpointDescription & " cause TCP[" & TcpIndex & "] is not connected: " & sCmd & sId, 2)
            Return False
        End If

        ' Send
        Dim sSend$
        sSend = "cmd=" & sCmd & sId & vbCrLf
        If Not TcpSend(sSend) Then
            LogMgr.LogMsg(Me, Me.GetType().ToString & ".RcpSendCmd: Could not send following command to '" & RemoteRcpEndpointDescription & " cause TcpSend failed: " & sCmd & sId, 2)
            Return False
        End If

        ' Remember what we sent
        m_sLastSentCmd = "cmd=" & sCmd & sId

        ' Set Timeout
        If i64TimeoutSeconds > 0 Then
            ' Example: i64TimeoutSeconds 30 at second 500 gives a deadline of 530, replacing
            ' whatever deadline the previous command set.
            m_i64SecTimeout = DAT_GetCurrentSecond() + i64TimeoutSeconds
        ElseIf i64TimeoutSeconds = 0 Then
            m_i64SecTimeout = 0
        End If

        Return True

    End Function


    ''' <summary>
    ''' Sends an event indication carrying index, type and text as delimiter-separated key=value
    ''' pairs. Unlike RcpSendCmd it refuses unless the handshake has reached AUTHVALID, and it never
    ''' changes the deadline, so no reply is awaited.
    ''' </summary>
    Public Function RcpSendEvent(ByVal sTyp$, Optional ByVal lIdx% = 0, Optional ByVal sTxt$ = "") As Boolean

        Dim sSend$

        ' TCP connected?
        sSend = "cmd=" & cnstEvt & cnstEventDelimiter & cnstEventIndex & "=" & lIdx & cnstEventDelimiter & cnstEventTyp & "=" & sTyp & cnstEventDelimiter & cnstEventText & "=" & sTxt & vbCrLf
        ' The line is built before the checks so that the refusal logs can show exactly what would
        ' have been sent.
        If Not IsTcpConnected() Then
            LogMgr.LogMsg(Me, Me.GetType().ToString & ".RcpSendCmd: Could not send following indication to '" & RemoteRcpEndpointDescription & " cause TCP/IP is not connected: " & sSend, 2)
            Return False
        End If

        ' Check Valid connection
        If m_eConStat <> CONSTAT.CONSTAT_AUTHVALID Then
            LogMgr.LogMsg(Me, Me.GetType().ToString & ".RcpSendCmd: Could not send following indication to '" & RemoteRcpEndpointDescription & " cause RCP is not authenticated: " & sSend, 2)
            Return False
        End If

        ' Absenden
        If Not TcpSend(sSend) Then
            LogMgr.LogMsg(Me, Me.GetType().ToString & ".RcpSendCmd: Could not send following indication to '" & RemoteRcpEndpointDescription & " cause TcpSend failed: " & sSend, 2)
            Return False
        End If

        ' OK
        Return True

    End Function


    ''' <summary>
    ''' Once the deadline is cleared, the per-second tick skips timeout handling and a postponed
    ''' alive can be sent.
    ''' </summary>
    Public Sub RcpResetTimeout()
        m_i64SecTimeout = 0
    End Sub


    ''' <summary>
    ''' In AUTHVALID it sends a logout command and moves to LOGOUT, so the connection is closed
    ''' later by logout_ok or by the 5-second deadline. In any other state it tears the connection
    ''' down at once with DCR_LOGOUTFORCED, and sCaller only adds to the reason text.
    ''' </summary>
    Public Sub RcpLogout(Optional ByVal sCaller$ = "")

        If m_eConStat = CONSTAT.CONSTAT_AUTHVALID Then

            ' Send Logout 
            'If the sending fails, we won't be able to react anyway, this only ensures a proper timeout will be set
            RcpSendCmd(rcpOutCmd.cmdlogout, , 5)

            ' Note status for timeouts
            m_eConStat = CONSTAT.CONSTAT_LOGOUT

        Else

            If Len(sCaller) Then sCaller = " by " + sCaller

            CloseConnection(DISCONNECTREASON.DCR_LOGOUTFORCED, "RcpLogout was called" & sCaller & " in connection status " & m_eConStat.ToString, True)

        End If

    End Sub


    Public ReadOnly Property RemoteProduct$()
        Get
            Return m_sRemoteProduct
        End Get
    End Property


    Public ReadOnly Property RemoteProtocol$()
        Get
            Return m_sRemoteProtocol
        End Get
    End Property


    Public ReadOnly Property RemoteVersion$()
        Get
            Return m_sRemoteVersion
        End Get
    End Property


    Public ReadOnly Property RemoteProductVersion$()
        Get
            Return m_sRemoteProductVersion
        End Get
    End Property


    Public ReadOnly Property RemotePlatform$()
        Get
            Return m_sRemotePlatform
        End Get
    End Property


    Public ReadOnly Property RemoteLocalIp$()
        Get
            Return m_sRemoteLocalIp
        End Get
    End Property


    Public ReadOnly Property RemoteMachineName$()
        Get
            Return m_sRemoteMachineName
        End Get
    End Property


#Region "Events"
    ''' <summary>
    ''' Raised by ErrorHandler just before the connection is closed; sMsg already includes the
    ''' remote endpoint description.
    ''' </summary>
    Protected Event evRcpError(ByRef sModule$, ByRef sMsg$)
    <Obsolete("please use event evRcpDisconnectX instead")>
    Protected Event evRcpDisconnect()
    ''' <summary>
    ''' Raised by CloseConnection once per close, before the socket is disconnected and before the
    ''' state becomes CLOSED.
    ''' </summary>
    Protected Event evRcpDisconnectX(ByVal eReason As DISCONNECTREASON, ByRef sReason$)
    Protected Event evGetRcpPassword(ByRef sPwd$, ByVal bPwdEncryption As Boolean)
    Protected Event evGetRcpTimeout(ByRef i64RcpTimeout&)
    ''' <summary>
    ''' Raised after the remote version fields are stored and checked, and before the login command
    ''' is sent.
    ''' </summary>
    Protected Event evRcpRemoteVersion(ByRef sVersion$, ByRef sLine$)
    Protected Event evRcpLoginOk()
    ''' <summary>
    ''' The handler sets bProcessed to True when it consumed the line; if it stays False, the line
    ''' is logged as an unknown response.
    ''' </summary>
    Protected Event evRcpLineReceived(ByRef sLine$, ByRef sRsp$, ByRef sCmdId$, ByRef bProcessed As Boolean)
    ''' <summary>
    ''' Raised for every complete line that gets past the CONNECT_RCP handling, not only for
    ''' alive_ok replies.
    ''' </summary>
    Protected Event evRcpAliveOk()
    Protected Event evRcpLogoutOK()

    <Obsolete("Use cAccVbClass.evTimer instead!")>
    Protected Event evRcpTimer(ByRef eTimerType As frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue#)
#End Region


    ''' <summary>
    ''' Only logs; the connection stays open and the state does not change.
    ''' </summary>
    Protected Sub UnrequestedResponse(ByRef sLine$, Optional ByVal sStatus$ = "")

        If Len(sStatus) Then sStatus = " in status " + sStatus
        LogMgr.LogMsg(Me, RemoteRcpEndpointDescription & " has sent '" & AccVb_Escaping(sLine) & "', but " & LocalRcpEndpointDescription & " was not expecting this" & sStatus & ".", 2)

    End Sub


    '=== Timer Events ===

    Private Sub Me_evTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double) Handles MyBase.evTimer

        ' A Static local keeps its value between ticks for this instance. It is set when an alive
        ' was due but a reply to another command was still awaited.
        Static bAlivePostponed As Boolean = False

        Select Case eTimerType

            Case frmTimerMgr.TIMER_TYPE.TIMER3_SECONDS

                If m_eConStat = CONSTAT.CONSTAT_AUTHVALID Then
                    ' An alive goes out only when no other reply is pending, so its 30-second
                    ' deadline never overwrites a deadline set by an earlier command; otherwise
                    ' the alive is postponed.
                    If m_i64SecTimeout = 0 Then
                        ' Request an answer every 30sec to make sure,
                        ' the connection is still established
                        RcpSendCmd(rcpOutCmd.cmdalive)
                    Else ' Der Zeitinerval bleibt auf 30 sec. und die Sendung von Alive verzögert sich...
                        bAlivePostponed = True
                    End If
                End If


            Case frmTimerMgr.TIMER_TYPE.TIMERS_SECONDS

                ' A postponed alive is sent on the first fast tick after the deadline has been
                ' cleared.
                If bAlivePostponed Then
                    If m_i64SecTimeout = 0 Then
                        RcpSendCmd(rcpOutCmd.cmdalive)
                        bAlivePostponed = False
                    End If
                End If

                '----- laufend (sekündlich) alle hängenden Timeouts abarbeiten -----
                If m_i64SecTimeout <> 0 Then

                    ' Command Timeout
                    If DAT_GetCurrentSecond() > m_i64SecTimeout Then

                        ' Expiry in LOGOUT is the expected end when the remote never confirms the
                        ' logout, so no warning is shown; every other state warns the user. Both
                        ' paths then close with DCR_CMDTIMEOUT.
                        Select Case m_eConStat
                            Case CONSTAT.CONSTAT_LOGOUT
                                ' Abgesendetes Logout Timeout

                            Case Else
                                AccVb_Msg(Me, MSGLEVEL.MSG_WARNING _
                                 , p_sLocalRcpEndpoint _
                                 , LanguageText.GetText(142, "Timeout bei Verbindung zu '%0' im Zustand %1 nach Absenden von '%2'", RemoteRcpEndpointDescription, m_eConStat.ToString, m_sLastSentCmd) _
                                 , LanguageText.GetText(122, "Bitte prüfen Sie die Netzwerkverbindungen") _
                                 , Nothing _
                                 , "" _
                                 , "RcpErr_" & p_sRcpName & "_Timeout" _
                                 , MSG_ACCEPTSTAT.DEBUG_LASTINFO _
                                 , True _
                                 , False _
                                 )

                        End Select

                        ' The comparison is strictly greater-than: a deadline of 1030 expires on
                        ' the tick that reads 1031, so a command gets at least its full timeout.
                        CloseConnection(DISCONNECTREASON.DCR_CMDTIMEOUT, "Timeout in state " & m_eConStat.ToString & " after sending '" & m_sLastSentCmd + "'", True)
                    End If
                End If

        End Select

    End Sub

    '==== TCP EVENT HANDLERS ======================================================================


    '--- evTcpConnected -----------------------------------------------------------------------------
    Private Sub EventhandlerTcpConnected()
        If IsDisposed() Then Exit Sub

        ' Connect "Prozess" starten
        m_sLastSentCmd = "connect " & p_sLocalRcpEndpoint & " to " & p_sRcpName

        ' The array stays empty unless encryption is requested; then 33 random bytes (indices 0 to
        ' 32) are drawn and appended to the connect line in Base64.
        Dim abyRandom(-1) As Byte
        If m_bEncrypt Then
            ReDim abyRandom(0 To 32)

            Using oRng As New Security.Cryptography.RNGCryptoServiceProvider()
                oRng.GetBytes(abyRandom)
            End Using

            m_sLastSentCmd &= " acryt=" & Convert.ToBase64String(abyRandom)
        End If

        ' A fresh 30-second deadline covers the wait for connect OK or connect failed.
        m_i64SecTimeout = DAT_GetCurrentSecond() + 30
        If TcpSend(m_sLastSentCmd & vbCrLf) Then

            ' After the connect line has gone out, a copy of the seed made by ToArray is passed to
            ' cSEC with cnstRcpString. AES is switched on for the TCP link only if Encode returns
            ' True, and the state moves on to CONNECT_RCP either way.
            If m_bEncrypt Then
                Using oSec As New cSEC(cnstRcpString)
                    Dim aAesKey As Byte() = abyRandom.ToArray()
                    If oSec.Encode(aAesKey) Then
                        Tcp.ActivateAes(aAesKey)
                    End If
                End Using
            End If

            ' Connect "Prozess" fortsetzen
            SetStatus(CONSTAT.CONSTAT_CONNECT_RCP)

        Else
            ' A failed send of the connect line is treated like a network error and closes the
            ' connection.
            ErrorHandler(DISCONNECTREASON.DCR_TCPERROR, "", LanguageText.GetText(141, "Absenden der Protokoll-Anmeldung ist fehlgeschlagen."))
        End If

    End Sub


    '--- evTcpIncomingData --------------------------------------------------------------------------
    Private Sub EventhandlerTcpIncomingData(ByRef sData$, ByRef bThisIsForMe As Boolean)
        If IsDisposed() Then Exit Sub

        ' Daten defragmentieren und die vollständigen Zeilen an m_oDefragLines_evLineComplete übergeben
        m_oDefragLines.Analyse(sData)
    End Sub


    '--- evNetworkError ----------------------------------------------------------------------------_
    Private Sub EventhandlerNetworkError(ByVal Sender As Object, ByVal oNetworkError As cNetworkError)
        If IsDisposed() Then Exit Sub

        ' send notification back
        oNetworkError.ThisErrorWasHandledBy(Me)
        ' Marks the error as handled by this instance, then routes it through ErrorHandler, which
        ' does nothing while logging out or while already disconnecting.
        ErrorHandler(DISCONNECTREASON.DCR_TCPERROR, oNetworkError.Caller, oNetworkError.ErrorDescription)
    End Sub


    '--- evTcpClosed --------------------------------------------------------------------------------
    Private Sub EventhandlerTcpClosed()
        If IsDisposed() Then Exit Sub

        ' bDisconnect is left False because the socket is already closed; only the state and the
        ' events are updated.
        CloseConnection( _
         DISCONNECTREASON.DCR_TCPCLOSED, _
         "EventhandlerTcpClosed")
    End Sub


    '=== GENERAL EVENT HANDLERS ===================================================================

    Private Sub EventhandlerDispose()


        ' All timer ticks are stopped first, so no alive or timeout handling runs during teardown.
        ' The state goes to IDLE rather than CLOSED, and no disconnect event is raised.
        TimerMgr.Unsubscribe(Me, frmTimerMgr.TIMER_TYPE.TIMER_ALL)

        '--- initialise to disconnected state with now further activitities
        SetStatus(CONSTAT.CONSTAT_IDLE)
        m_i64SecTimeout = 0

        ' Properly dispose
        cObjectMgr.DisposeObj(m_oDefragLines)

    End Sub


    '==== RCP DEFRAG EVENT HANDLERS ======================================================================


    '--- evLineComplete ----------------------------------------------
    Private Sub m_oDefragLines_evLineComplete(ByRef sLine$) Handles m_oDefragLines.evLineComplete

        '--- special code handles in my base class, not propageted to my child classes ---
        If m_eConStat = CONSTAT.CONSTAT_CONNECT_RCP Then

            ' In CONNECT_RCP only an exact "connect OK" and a "connect failed" line followed by
            ' the delimiter are handled here; any other line falls through to the general parser
            ' below.
            If (sLine = "connect OK") Then

                ' Example: entries "a" and "b" append "a", tab, "b", tab after the last delimiter
                ' of the get version command.
                Dim sbAdditionalVersionInfo As New StringBuilder

                If Not m_losAdditionalVersionInfo Is Nothing Then
                    For Each s In m_losAdditionalVersionInfo
                        sbAdditionalVersionInfo.Append(s)
                        sbAdditionalVersionInfo.Append(ControlChars.Tab)
                    Next
                End If

                Dim sEncoding = Tcp.StringEncoder

                ' Lists this side's product, versions, platform, machine name, protocol name,
                ' local IP, operating time and string encoding as key=value pairs, mirroring the
                ' fields read back from get_version_ok.
                Dim sCmd = String.Concat( _
                        "get version" & cnstEventDelimiter, _
                        rcpVersInfo.gvproduct & "=", AccVb_AppFamily, "_", AccVb_AppComponent, cnstEventDelimiter, _
                        rcpVersInfo.gvversion & "=", My.Application.Info.Version.ToString(), cnstEventDelimiter, _
                        rcpVersInfo.gvproductversion & "=", Application.ProductVersion, cnstEventDelimiter, _
                        rcpVersInfo.gvplatform & "=", If(AccVb_GetAppBits = 64, "x64", "x86"), cnstEventDelimiter, _
                        rcpVersInfo.gvmachinename & "=", System.Environment.MachineName, cnstEventDelimiter, _
                        rcpVersInfo.gvprotocol & "=", p_sRcpName, cnstEventDelimiter, _
                        rcpVersInfo.gvlocalipa & "=", Tcp.LocalIP, cnstEventDelimiter, _
                        rcpVersInfo.gvelapsedoperatingtime & "=", DAT_GetElapsedOperatingTime(), cnstEventDelimiter, _
                        rcpVersInfo.gvstringencoding & "=", sEncoding.CodePage.ToString & ": " & sEncoding.EncodingName, cnstEventDelimiter, _
                        sbAdditionalVersionInfo.ToString())

                ' The default 30-second timeout applies here, replacing the connect deadline.
                RcpSendCmd(sCmd)

                SetStatus(CONSTAT.CONSTAT_CHECKVER)
                Exit Sub

            ElseIf (sLine.StartsWith("connect failed" & cnstEventDelimiter)) Then

                ' Everything after the prefix becomes the reason, with each delimiter turned into
                ' " - ", so two delimiter-separated parts x and y read "x - y".
                Dim sReason = Replace(sLine.Substring(("connect failed" & cnstEventDelimiter).Length), cnstEventDelimiter, " - ")

                ErrorHandler(DISCONNECTREASON.DCR_CONNECTFAILED, "", "Connect failed: " & sReason)
                Exit Sub

            End If

        End If


        RaiseEvent evRcpAliveOk()


        '--- need to parse the line here ---
        Dim oSl As New cStringList(sLine, cnstEventDelimiter, "=")
        Dim sRsp = oSl.GetValue(rcpOut.rsp, "")
        Dim sCmdId = oSl.GetValue(rcpOut.id, "")

        ' True by default, so only the Case Else branch in AUTHVALID, where a subclass must claim
        ' the line, can lead to the unknown-response log.
        Dim bProcessed As Boolean = True

        Try

            Select Case sRsp

                ' alive_ok clears the deadline whichever command set it, which also releases a
                ' postponed alive.
                Case rcpsig.alive_ok
                    ' Alive, don't do anything

                    ' definitive answer from remote RCP Endpoint need for and available in response to disconnect (ErrorHandler)
                    m_i64SecTimeout = 0

                Case rcpsig.get_version_ok

                    ' Each handshake reply is accepted only in the state that expects it;
                    ' otherwise UnrequestedResponse logs it and nothing changes.
                    If m_eConStat = CONSTAT.CONSTAT_CHECKVER Then
                        ' Set remote version
                        m_sRemoteProduct = oSl.GetValue(rcpVersInfo.gvproduct, "")
                        m_sRemoteProtocol = oSl.GetValue(rcpVersInfo.gvprotocol, "")
                        ' The version is normalized by AccVb_UniformVersion before it is stored
                        ' and compared with the minimum.
                        m_sRemoteVersion = AccVb_UniformVersion(oSl.GetValue(rcpVersInfo.gvversion, ""))
                        m_sRemoteProductVersion = oSl.GetValue(rcpVersInfo.gvproductversion, "")
                        m_sRemotePlatform = oSl.GetValue(rcpVersInfo.gvplatform, "")
                        m_sRemoteLocalIp = oSl.GetValue(rcpVersInfo.gvlocalipa, "")
                        m_sRemoteMachineName = oSl.GetValue(rcpVersInfo.gvmachinename, "")

                        ' Check remote version
                        If Not AccVb_CheckVersion(m_sRemoteVersion, m_sMinRemoteVersion, Consts.cnst_verify_versioncompatisminor) Then
                            ' Minor version can be different
                            AccVb_Msg(Me, MSGLEVEL.MSG_WARNING _
                             , LanguageText.GetText(146, "Versionskontrolle Protokoll") & " " & p_sRcpName _
                             , LanguageText.GetText(144, "Der Arbeitsplatz '%0' läuft noch mit der veralteten Softwareversion %1.\rDie Funktionssicherheit ist dadurch eventuell beeinträchtigt.", p_sRemoteHostName, m_sRemoteVersion) _
                             , LanguageText.GetText(145, "Bitte bringen Sie alle Arbeitsplätze auf den neuesten Softwarestand") _
                             , Nothing _
                             , "" _
                             , "RcpErr_" & Me.GetType().ToString & "_outdatetremoteswversion" _
                             , MSG_ACCEPTSTAT.DEBUG_LASTINFO _
                             , True _
                             , False _
                             )
                        End If
                        RaiseEvent evRcpRemoteVersion(m_sRemoteVersion, sLine)

                        ' RcpLogin senden
                        RcpSendCmd(rcpOutCmd.cmdlogin & cnstEventDelimiter & rcpIn.name & "=" & m_sMyLoginName)
                        ' Login is sent right after the version check, even when the remote is
                        ' below the minimum version.
                        SetStatus(CONSTAT.CONSTAT_LOGIN)

                    Else
                        UnrequestedResponse(sLine)
                    End If

                Case rcpsig.please_authenticate

                    ' User authentifizieren
                    If m_eConStat = CONSTAT.CONSTAT_LOGIN Then
                        '---- password configured ? -----------
                        Dim sAuth$ = m_sRcpPwd & oSl.GetValue(rcpOut.aid, "")

                        ' STRING anti-SPY-X
                        Dim oSec As New cSEC(m_sRcpKey)
                        ' The auth string is the configured password followed by the remote's aid
                        ' value. It is passed through cSEC with m_sRcpKey, the cSEC object is
                        ' disposed, and the result is sent as hex.
                        oSec.Encode(sAuth)
                        cObjectMgr.DisposeObj(oSec)

                        ' ab auf String
                        sAuth = AccVb_String2Hex(sAuth)

                        ' RcpAuth senden.
                        RcpSendCmd(rcpOutCmd.cmdauth & cnstEventDelimiter & rcpIn.auth & "=" & sAuth)
                        SetStatus(CONSTAT.CONSTAT_AUTH)

                    Else
                        UnrequestedResponse(sLine)
                    End If

                Case rcpsig.auth_failed

                    ' Accepted in any state; it closes the connection with DCR_AUTHFAILED through
                    ' ErrorHandler.
                    ErrorHandler(DISCONNECTREASON.DCR_AUTHFAILED, "", LanguageText.GetText(143, "Authentifizierung bei Gegenstelle %0 ist fehlgeschlagen. Bitte RCP-Passwort prüfen!", RemoteRcpEndpointDescription))

                ' The deadline is cleared before evRcpLoginOk is raised, so the connection is not
                ' timed out and the alive checks in the timer start.
                Case rcpsig.login_ok
                    ' Authentification erfolgreich abgeschlossen
                    If m_eConStat = CONSTAT.CONSTAT_AUTH _
                     OrElse m_eConStat = CONSTAT.CONSTAT_LOGIN _
                     Then

                        ' Separate Verbindung erfolgreich aufgebaut!
                        SetStatus(CONSTAT.CONSTAT_AUTHVALID)

                        'Reset timeout
                        RcpResetTimeout()

                        'Raise event to create objects with this RCP
                        RaiseEvent evRcpLoginOk()

                    Else
                        UnrequestedResponse(sLine)
                    End If

                Case rcpsig.logout_ok
                    ' Logout OK !
                    If m_eConStat = CONSTAT.CONSTAT_LOGOUT Then

                        '--- SIGNAL EVENT: logout OK ---
                        RaiseEvent evRcpLogoutOK()

                        ' Closes with bDisconnect True only after listeners have seen
                        ' evRcpLogoutOK.
                        CloseConnection(DISCONNECTREASON.DCR_LOGOUTOK, "logout OK", True)
                    Else
                        UnrequestedResponse(sLine)
                    End If

                Case Else

                    ' Before authentication an unknown line is only logged, and bProcessed stays
                    ' True, so the unknown-response log below is not also written.
                    If m_eConStat = CONSTAT.CONSTAT_AUTHVALID Then

                        ' Call virtual event for edge flavor specific handling
                        bProcessed = False
                        RaiseEvent evRcpLineReceived(sLine, sRsp, sCmdId, bProcessed)
                    Else
                        '--- Note in TcpTrace open, RCP closed at initializing
                        LogMgr.LogMsg(Me, RemoteRcpEndpointDescription & " has sent '" & AccVb_Escaping(sLine) & "', but " & LocalRcpEndpointDescription & " was not logged in.", 2)
                    End If

            End Select

            If Not bProcessed Then
                LogMgr.LogMsg(Me, LocalRcpEndpointDescription & " has received an unknown response from " & RemoteRcpEndpointDescription & " via " & p_sRcpName & ": " & AccVb_Escaping(sLine), 2)
            End If

        Catch ex As Exception

            ' Any exception from the branches above, including those from subclass handlers of the
            ' raised events, is caught here and reported with the connection context.
            AccVb_Msg(Me, MSGLEVEL.MSG_ERROR _
             , Me.GetType().ToString & ".cRcpClntNplBase.m_oDefragLines_evLineComplete" _
             , ex.ToString _
             , "?" _
             , Nothing _
             , "Remote endpoint: " & RemoteRcpEndpointDescription _
                    & vbLf & "Login name: " & m_sMyLoginName _
                    & vbLf & "Connection index: " & TcpIndex _
                    & vbLf & "Connection status: " & m_eConStat.ToString _
                    & vbLf & "Received RCP line: " & AccVb_Escaping(sLine) _
             , "RcpErr_ExceptionLineComplete" _
             , MSG_ACCEPTSTAT.DEBUG_LASTINFO _
             , True _
             , True _
             )

        End Try

        ' Runs after the Try in both the normal and the exception path.
        cObjectMgr.DisposeObj(oSl)

    End Sub


    '==== Intern ===================================================================

    Private Sub SetStatus(ByVal eConStat As CONSTAT)

        ' Every state gets a fixed text in this instance's status slot, and IDLE empties it.
        m_eConStat = eConStat

        Select Case m_eConStat

            Case CONSTAT.CONSTAT_IDLE
                p_losStatus(m_iMyStatusIdx) = ""

            Case CONSTAT.CONSTAT_CONNECT_TCP
                p_losStatus(m_iMyStatusIdx) = "Connecting on TCP level..."

            Case CONSTAT.CONSTAT_CONNECT_RCP
                p_losStatus(m_iMyStatusIdx) = "Connecting on RCP level..."

            Case CONSTAT.CONSTAT_CHECKVER
                p_losStatus(m_iMyStatusIdx) = "Waiting for version info..."

            Case CONSTAT.CONSTAT_LOGIN
                p_losStatus(m_iMyStatusIdx) = "Login requested..."

            Case CONSTAT.CONSTAT_AUTH
                p_losStatus(m_iMyStatusIdx) = "Authentication sent..."

            Case CONSTAT.CONSTAT_AUTHVALID
                p_losStatus(m_iMyStatusIdx) = "Authentication is valid"

            Case CONSTAT.CONSTAT_LOGOUT
                p_losStatus(m_iMyStatusIdx) = "Logout sent..."

            Case CONSTAT.CONSTAT_CLOSED
                p_losStatus(m_iMyStatusIdx) = "Connection was closed"

            Case Else
                p_losStatus(m_iMyStatusIdx) = "Error: Invalid Status " & m_eConStat.ToString

        End Select

    End Sub


    ''' <summary>
    ''' Reports an error once: it returns early while logging out or when the base class already
    ''' flags disconnecting. Otherwise it logs with the current status, raises evRcpError and closes
    ''' with bDisconnect True. Example: "Connect failed: x - y" gets ", " plus the localized
    ''' remote-side label and the remote endpoint description appended.
    ''' </summary>
    Private Sub ErrorHandler(ByVal eReason As DISCONNECTREASON, ByVal sModule$, ByVal sMsg$)

        Dim sCallerMod$

        ' already disconnecting? return
        If (m_eConStat = CONSTAT.CONSTAT_LOGOUT _
         Or p_bDisconnecting) Then Exit Sub

        ' prepare
        sCallerMod = sModule
        If Len(sCallerMod) Then sCallerMod &= ": "

        ' Gegenstellenangabe anhängen
        sMsg = sMsg & ", " & LanguageText.GetText(127, "Gegenstelle") & ": " & RemoteRcpEndpointDescription

        LogMgr.LogMsg(Me, Me.GetType().ToString & " with protocol " & p_sLocalRcpEndpoint & " receives TcpError: Status=" & GetStatus(-1) & ", Msg=" & sCallerMod & sMsg, LogMgr.ACCVB_LOG_MSG_TYPES.ERRORS)

        ' send back error to class owner / user
        RaiseEvent evRcpError(sModule, sMsg)

        CloseConnection(eReason, "ErrorHandler", True)

    End Sub


    Private Sub CloseConnection(ByVal eReason As DISCONNECTREASON, ByVal sReason$, Optional ByVal bDisconnect As Boolean = False)

        'bDisconnect = false: 
        '  - socket is already disconnected, either by us or remotely (during error handling) : the reason is used to inform disconnect/closure
        '            -> do NOT call "TcpDisconnect"

        'bDisconnect = true: 
        '  - socket should be closed by us : dont inform anyone about the reason
        '  - valid connection: send LOGOUT over an established connection and wait for answer
        '  - no valid connection: hard disconnect the socket immediately
        '            -> do call "TcpDisconnect"

        LogMgr.LogMsg(Me, "TCP[" & TcpIndex & "] " & Me.GetType().ToString & ".CloseConnection: Reason=" & sReason & AccVbLib.TimerMgr.CheckTimerStatus(100), LogMgr.ACCVB_LOG_MSG_TYPES.DEBUGMSG)


        ' Closing an already closed connection does nothing beyond the log line above.
        If (m_eConStat = CONSTAT.CONSTAT_CLOSED) Then

        Else

            ' A Static local for this instance blocks re-entry, so a nested call made during the
            ' close, for example from a handler of evRcpDisconnectX, returns without acting.
            Static bCloseConnectionRunsAlready As Boolean = False

            If (Not bCloseConnectionRunsAlready) Then
                bCloseConnectionRunsAlready = True

                '--- CHECK healthy call to class modules ---
                TcpCloseReason = sReason ' remember Reason for LOGGING
                ' Listeners see the reason while the state is still the pre-close one; the socket
                ' is disconnected only afterwards.
                RaiseEvent evRcpDisconnectX(eReason, sReason)

                If bDisconnect = True Then
                    TcpDisconnect()
                End If

                SetStatus(CONSTAT.CONSTAT_CLOSED)

                ' The remote endpoint name is cleared here, but the remote version fields are
                ' kept.
                p_sRemoteRcpEndpoint = ""

                '--- initialise to disconnected state with now further activitities ---
                m_i64SecTimeout = 0
                ' The guard is reset last, so a later connection on this instance can be closed
                ' again.
                bCloseConnectionRunsAlready = False
            End If


        End If

    End Sub


End Class
