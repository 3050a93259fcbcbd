Option Strict On
Option Explicit On

Imports System.Text
Imports System.Threading
Imports AccVbLib

Public Class cRcpSvrNplBase
  Inherits cRcpBase

  ''' <summary>
  ''' Key that cSEC uses in the "auth" handling to decode an encrypted authentication reply; it is
  ''' set once from the constructor.
  ''' </summary>
  Private ReadOnly m_sRcpKey As String = ""

  ''' <summary>
  ''' Login state of the single remote peer: IDLE before any connection or after dispose, NOAUTH
  ''' after "connect OK", AUTHPENDING after a password challenge, AUTHVALID after a successful
  ''' login, then LOGOUT or CLOSED.
  ''' </summary>
  Public Enum CONSTAT
    CONSTAT_IDLE
    CONSTAT_NOAUTH
    CONSTAT_AUTHPENDING
    CONSTAT_AUTHVALID
    CONSTAT_LOGOUT
    CONSTAT_CLOSED
  End Enum
  Private m_eConStat As CONSTAT = CONSTAT.CONSTAT_IDLE
  ''' <summary>
  ''' Becomes True once the connect request is accepted. From then on, incoming data bypasses
  ''' connect parsing and goes straight to the line assembler.
  ''' </summary>
  Private m_bConnectOK As Boolean = False

  Private m_sRemoteLoginName As String = ""
  Private m_lRcpAuthId As Integer = 0
  ''' <summary>
  ''' Second of the most recent received data, from DAT_GetCurrentSecond. The value 0 means no
  ''' activity has been recorded, and the 30-second inactivity check is skipped.
  ''' </summary>
  Private m_i64LastActivity As Long = 0

  ''' <summary>
  ''' Responses queued by RcpRespond with bDelayed. The 5-second timer moves them on and sends them.
  ''' </summary>
  Private m_sbDelayedResponse As New StringBuilder
  ''' <summary>
  ''' Position of this instance's own entry in p_losStatus, reserved in the constructor and
  ''' overwritten by SetStatus.
  ''' </summary>
  Private m_iMyStatusIdx As Integer

  Private m_sRemoteProduct As String = ""
  Private m_sRemoteProtocol As String = ""
  Private m_sRemoteVersion As String = ""
  Private m_sRemoteProductVersion As String = ""

  Private m_sRemotePlatform As String = ""

  Private m_sRemoteLocalIp As String = ""

  Private m_sRemoteMachineName As String = ""

  ''' <summary>
  ''' When True, a connect request that did not activate encryption is answered with "connect
  ''' failed" and the TCP connection is dropped.
  ''' </summary>
  Private ReadOnly m_bForceEncryption As Boolean

  ''' <summary>
  ''' Turns raw TCP text into complete lines and raises evLineComplete for each one. Once the
  ''' connection is accepted, it is the only path by which commands reach the command handler.
  ''' </summary>
  Private WithEvents m_oDefragLines As New cDefragLines

  ''' <summary>
  ''' OPEN-PARAM bForceEncryption: Close connection when encrption is not possible. As long as the other
  ''' components have no encryption the default will stay FALSE to avoid the need for immediate upgrades.
  ''' </summary>
  Public Sub New(ByVal sLocalRcpEndpoint As String, ByVal sRcpName As String, sRcpKey As String, Optional ByVal bForceEncryption As Boolean = False)

    ' The slot index below is taken from the list count before the empty entry is added, so it
    ' points at that new entry.
    MyBase.New(sLocalRcpEndpoint, sRcpName, True)

    m_sRcpKey = sRcpKey
    m_bForceEncryption = bForceEncryption

    m_iMyStatusIdx = p_losStatus.Count
    p_losStatus.Add("")

    ' These handlers are removed again in cRcpSvrNplBase_evDispose.
    AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
    AddHandler evNetworkError, AddressOf EventhandlerNetworkError
    AddHandler evTcpClosed, AddressOf EventhandlerTcpClosed
    AddHandler evDispose, AddressOf EventhandlerDispose

    ' The 5-second tick flushes delayed responses and the 30-second tick checks for inactivity.
    ' Both are removed with TIMER_ALL in EventhandlerDispose.
    TimerMgr.Subscribe(
       Me,
       frmTimerMgr.TIMER_TYPE.TIMER_GERMANCENTRALTIME5SECONDS,
       frmTimerMgr.eTimerEventsDependingOnAppStatus.etimereventsAllWaysExecuteTheseEvents)
    TimerMgr.Subscribe(
       Me,
       frmTimerMgr.TIMER_TYPE.TIMER_APPRUNSECONDS30,
       frmTimerMgr.eTimerEventsDependingOnAppStatus.etimereventsAllWaysExecuteTheseEvents)

  End Sub

  ''' <summary>
  ''' Detaches the four handlers added in the constructor, so a disposed instance stops reacting to
  ''' base-class events.
  ''' </summary>
  Private Sub cRcpSvrNplBase_evDispose() Handles MyBase.evDispose

    RemoveHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
    RemoveHandler evNetworkError, AddressOf EventhandlerNetworkError
    RemoveHandler evTcpClosed, AddressOf EventhandlerTcpClosed
    RemoveHandler evDispose, AddressOf EventhandlerDispose

  End Sub

  Public Function RcpGetConStat() As CONSTAT

    Return m_eConStat

  End Function

  ''' <summary>
  ''' Builds one response line, "rsp=&lt;sRsp&gt;&lt;tab&gt;id=&lt;sId&gt;" plus CRLF. Returns False
  ''' without sending if the instance is disposed or TCP is not connected. Otherwise it either
  ''' queues the line or sends it at once and returns the TcpSend result.
  ''' </summary>
  Public Function RcpRespond(ByVal sRsp As String, Optional ByVal sId As String = "", Optional ByVal bDelayed As Boolean = False) As Boolean

    ' An id that already starts with a tab is used unchanged, so callers can pass extra fields.
    ' For example, sId "7" becomes "<tab>id=7", giving "rsp=alive OK<tab>id=7". An empty id plus
    ' fields, such as "<tab>time=...", adds no id field at all.
    If Len(sId) <> 0 Then  'Has ID
      If Left$(sId, 1) <> vbTab Then sId = vbTab & "id=" & sId
    End If

    Dim sResponse As String = "rsp=" & sRsp & sId & vbCrLf

    If IsDisposed() Then
      LogMgr.LogMsg(Me,
                    Me.GetType.ToString & ".RcpRespond: " &
                    "Could not send following response " &
                    "to '" & GetRemoteLoginName() &
                    "@" & RemoteRcpEndpointDescription &
                    " cause " & InstanceName & " is disposed:" &
                    AccVb_Escaping(sResponse) &
                    TimerMgr.CheckTimerStatus(100) & vbCrLf &
                    AccVb_GetCurrentStacktrace(),
                    2
                   )
      Return False
    End If

    If Not IsTcpConnected() Then
      LogMgr.LogMsg(Me,
                    Me.GetType.ToString & ".RcpRespond: " &
                    "Could not send following response " &
                    "to '" & GetRemoteLoginName() &
                    "@" & RemoteRcpEndpointDescription &
                    " cause TCP/IP is not connected: " &
                    AccVb_Escaping(sResponse) &
                    TimerMgr.CheckTimerStatus(100) & vbCrLf &
                    AccVb_GetCurrentStacktrace(),
                    2
                   )
      Return False
    End If


    ' Queued lines are not sent here. The 5-second timer stages them on one tick and sends them on
    ' the next, so True here only means the line was queued.
    If bDelayed Then
      m_sbDelayedResponse.Append(sResponse)
      Return True

    End If

    Return TcpSend(sResponse)

  End Function

  Public ReadOnly Property RemoteProduct() As String
    Get
      Return m_sRemoteProduct
    End Get
  End Property

  Public ReadOnly Property RemoteProtocol() As String
    Get
      Return m_sRemoteProtocol
    End Get
  End Property


  Public ReadOnly Property RemoteVersion() As String
    Get
      Return m_sRemoteVersion
    End Get
  End Property

  Public ReadOnly Property RemoteProductVersion() As String
    Get
      Return m_sRemoteProductVersion
    End Get
  End Property

  Public ReadOnly Property RemotePlatform() As String
    Get
      Return m_sRemotePlatform
    End Get
  End Property

  Public ReadOnly Property RemoteLocalIp() As String
    Get
      Return m_sRemoteLocalIp
    End Get
  End Property

  Public ReadOnly Property RemoteMachineName() As String
    Get
      Return m_sRemoteMachineName
    End Get
  End Property

  ''' <summary>
  ''' All these events return their results through ByRef parameters. Each caller presets a default
  ''' first, for example True for readiness and licence and 0 for the timeout, so a missing handler
  ''' leaves that default in force.
  ''' </summary>
  Protected Event evCheckReadyness(ByRef bIsReady As Boolean)
  Protected Event evCheckLicence(ByRef bLicenceOk As Boolean)
  Protected Event evCheckVersion(ByRef sRemoteVersionInfo As String, ByRef losMyAdditionalVersionInfo As List(Of String))

  Protected Event evGetRcpTimeout(ByRef i64RcpTimeout As Long)
  ''' <summary>
  ''' Subscribers return the RCP password here. An empty password means login needs no
  ''' authentication, and bPwdEncryption controls whether the plain-text comparison is tried during
  ''' "auth".
  ''' </summary>
  Protected Event evGetRcpPassword(ByRef sPwd As String, ByRef bPwdEncryption As Boolean)

  ''' <summary>
  ''' Raised only for commands the base class does not handle, and only while the peer is
  ''' authenticated. The handler must set bProcessed to True, or an "unknown command" response is
  ''' sent.
  ''' </summary>
  Protected Event evRcpLineReceived(ByRef sLine As String, ByRef sCmd As String, ByRef sCmdId As String, ByRef bProcessed As Boolean)
  Protected Event evRcpLogout()
  Protected Event evRcpError(ByRef sModule As String, ByRef sMsg As String)
  <Obsolete("please use event evRcpDisconnectX instead")>
  Protected Event evRcpDisconnect()
  Protected Event evRcpDisconnectX(ByVal eReason As DISCONNECTREASON, ByRef sReason As String)
  <Obsolete("Use cAccVbClass.evTimer instead!")>
  Protected Event evRcpTimer(ByRef eTimerType As frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double)

  Protected Function GetRemoteLoginName() As String

    Return m_sRemoteLoginName

  End Function

  ''' <summary>
  ''' Shows a localized error saying that a connection for this RCP name was refused for lack of the
  ''' licence option sOptionName. The option name is also part of the message key passed to
  ''' AccVb_Msg.
  ''' </summary>
  Protected Sub MsgNoLicence(ByRef sOptionName As String)

    AccVb_Msg(Me, MSGLEVEL.msgerror,
              LanguageText.GetText(128, "Lizenzprüfung") & " " & p_sRcpName,
              LanguageText.GetText(129, "Von %0 erfolgt ein Aufschaltungswunsch für %1 über %2, der abgelehnt wurde, weil dafür keine Lizenz freigeschaltet ist.",
                           RemoteRcpEndpointDescription,
                           p_sRemoteRcpEndpoint,
                           p_sRcpName),
              LanguageText.GetText(130, "Bitte bestellen Sie eine Lizenz '%0' für Ihren PC", sOptionName),
              Nothing,
              "",
              "RcpErr_" & Me.GetType.ToString & "_NOLICENCEFOR_" & sOptionName,
              MSG_ACCEPTSTAT.MSG_ACCEPTSTAT_DEFAULT,
              True,
              False
             )

  End Sub

  Private Sub Me_evTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double) Handles Me.evTimer

    Select Case eTimerType

      Case frmTimerMgr.TIMER_TYPE.TIMER_GERMANCENTRALTIME5SECONDS

        ' In an instance method, a VB Static local keeps its value per instance between calls. It
        ' holds the batch of delayed responses staged on the previous 5-second tick.
        Static oDelayedResponse As New StringBuilder

        ' Sends the batch staged on the previous tick. If TCP is down, the batch is kept, and
        ' later batches are appended to it.
        If oDelayedResponse.Length <> 0 AndAlso IsTcpConnected() Then
          TcpSend(oDelayedResponse.ToString)
          oDelayedResponse.Clear()
        End If

        ' Moves newly queued responses into the stage for the next tick. A response queued just
        ' after a tick therefore leaves about 5 to 10 seconds later.
        If m_sbDelayedResponse.Length <> 0 Then
          oDelayedResponse.Append(m_sbDelayedResponse.ToString)
          m_sbDelayedResponse.Clear()
        End If  '  m_sbDelayedResponse.Length<>0

      Case frmTimerMgr.TIMER_TYPE.TIMER_APPRUNSECONDS30

        If m_bConnectOK Then

          Dim i64RcpTimeout As Long = 0
          RaiseEvent evGetRcpTimeout(i64RcpTimeout)
          ' A timeout of 0 or less from the subscribers disables the check, as does a connection
          ' that has not yet received data since the last reset.
          If i64RcpTimeout > 0 AndAlso m_i64LastActivity <> 0 Then
            ' Example: with a timeout of 60 and last activity at second 1000, the connection is
            ' closed on the first 30-second tick after second 1060. The actual close can therefore
            ' come up to about 30 seconds late.
            If DAT_GetCurrentSecond() > m_i64LastActivity + i64RcpTimeout Then
              AccVb_Msg(Me, MSGLEVEL.msgerror,
                        p_sLocalRcpEndpoint,
                        LanguageText.GetText(121, "Seit mehr als %0 Sekunden wurden von '%1' keine Daten mehr empfangen. Die Verbindung wird deshalb getrennt.",
                        CStr(i64RcpTimeout),
                        RemoteRcpEndpointDescription),
                        LanguageText.GetText(122, "Bitte prüfen Sie die Netzwerkverbindungen"),
                        Nothing,
                        "",
                        "RcpErr_" & p_sRcpName & "_Timeout",
                        MSG_ACCEPTSTAT.MSG_ACCEPTSTAT_DEFAULT,
                        True,
                        False
                       )
              ' Passes True so the TCP link is actively disconnected, not just marked closed.
              CloseConnection(DISCONNECTREASON.DCR_CMDTIMEOUT, "Timeout: No incoming data for " & i64RcpTimeout & " seconds", True)

            End If  '  DAT_GetCurrentSecond() > m_i64LastActivity + i64RcpTimeout
          End If  '  i64RcpTimeout>0

        End If  '  m_bConnectOK

    End Select

  End Sub

  ''' <summary>
  ''' Handles all incoming TCP data. Before acceptance, it collects text until AccVb_IsThisForMe
  ''' recognizes a connect request for this endpoint and RCP name. It then runs the optional
  ''' encryption setup and the encryption, readiness and licence checks, and answers "connect OK".
  ''' </summary>
  Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)

    If IsDisposed() Then Exit Sub

    ' Every received chunk, including partial connect text, resets the inactivity timer.
    m_i64LastActivity = DAT_GetCurrentSecond()

    If m_bConnectOK Then

      ' After acceptance, all data goes to the line assembler, which raises evLineComplete per
      ' line.
      If m_oDefragLines IsNot Nothing Then m_oDefragLines.Analyse(sData)
      Exit Sub  '  m_bConnectOK

    End If  '  m_bConnectOK

    ' Per-instance buffer, because a connect request can arrive split over several chunks. It is
    ' emptied only after a successful "connect OK".
    Static sConnectLine As String = ""

    sConnectLine = sConnectLine & sData

    Dim sFullCmd As String = Nothing

    ' While this returns False, the data is left unclaimed: bThisIsForMe is not set, and the text
    ' stays in sConnectLine for the next chunk.
    m_bConnectOK = AccVb_IsThisForMe(sConnectLine, p_sRemoteRcpEndpoint, p_sLocalRcpEndpoint, p_sRcpName, sFullCmd)
    If Not m_bConnectOK Then Exit Sub  '  Not m_bConnectOK

    ' Tells the raising code that this instance has claimed the connection.
    bThisIsForMe = True
    p_sRemoteHostName = HostTab.GetNameFromIpAddress(Tcp.RemoteIP)

    If Len(sFullCmd) <> 0 Then

      Dim oPrm As New cStringList(sFullCmd, " ", "=")

      ' The connect command is split on spaces into name=value pairs. The optional "acryt" value
      ' is Base64 text carrying key material for AES.
      Dim sEncriptionKey As String = oPrm.GetValue("acryt", "")
      DisposeObj(oPrm)

      If Len(sEncriptionKey) <> 0 Then
        Dim arbToBeDecoded() As Byte
        Try
          ' Invalid Base64 refuses the connect request silently: the state is reset, the
          ' connection is not claimed, and no reply is sent.
          arbToBeDecoded = System.Convert.FromBase64String(sEncriptionKey)
        Catch ex As Exception
          LogMgr.LogMsg(Me, "Invalid value of param 'acryt' when " & RemoteRcpEndpointDescriptionWithoutPort & " tries to connect to " & LocalRcpEndpointDescription & ": '" & sEncriptionKey & "'", 2)
          m_bConnectOK = False
          bThisIsForMe = False
          Exit Sub
        End Try
        If arbToBeDecoded IsNot Nothing Then
          Using oSEC As New cSEC(cnstRcpString)
            Dim arbKey() As Byte = arbToBeDecoded.ToArray
            ' The decoded bytes are transformed in place by cSEC. AES is switched on only if that
            ' step reports success, so otherwise the connection stays unencrypted and the
            ' forced-encryption check below applies.
            If oSEC.Encode(arbKey) Then Tcp.ActivateAes(arbKey)
          End Using
        End If  '  arbToBeDecoded IsNot Nothing
      End If  '  Len(sEncriptionKey)<>0

    End If  '  len(sFullCmd)<>0

    ' The rejection checks run in a fixed order: encryption, then readiness, then licence. Each
    ' sends a tab-separated "connect failed" line naming the reason and the RCP name, then
    ' disconnects.
    If m_bForceEncryption And Not Tcp.IsEncrypted Then
      TcpSend("connect failed" & vbTab &
              "This server only accepts encrypted connections" & vbTab &
              p_sRcpName & vbCrLf
             )
      TcpDisconnect()
      Exit Sub  '  m_bForceEncryption And Not Tcp.IsEncrypted
    End If

    ' Defaults to True, so without a subscriber the server counts as ready.
    Dim bReady As Boolean = True
    RaiseEvent evCheckReadyness(bReady)
    If Not bReady Then
      TcpSend("connect failed" & vbTab &
              "This server is not ready for incoming connections, please try again later" & vbTab &
              p_sRcpName & vbCrLf
             )
      TcpDisconnect()
      Exit Sub  '  Not bReady
    End If  '  Not bReady

    Dim bLicenceOk As Boolean = True
    RaiseEvent evCheckLicence(bLicenceOk)

    If Not bLicenceOk Then
      TcpSend("connect failed" & vbTab &
              "No license found for requested service on this server" & vbTab &
              p_sRcpName & vbCrLf
             )
      TcpDisconnect()
      Exit Sub  '  Not bLicenceOk
    End If  '  Not bLicenceOk

    ' Only a successfully sent acknowledgement moves the state to NOAUTH. A failed send ends in
    ' ErrorHandler with DCR_SENDOKFAILED.
    If TcpSend("connect OK" & vbCrLf) Then

      SetStatus(CONSTAT.CONSTAT_NOAUTH)

      ' Replays the whole collected connect text through this method. Because m_bConnectOK is now
      ' True, it goes to the line assembler, so any command lines that arrived in the same chunks
      ' as the connect request are processed.
      EventhandlerTcpIncomingData(sConnectLine, False)
      sConnectLine = ""

      Exit Sub  '  TcpSend("connect OK")

    End If  '  TcpSend("connect OK")


    ErrorHandler(DISCONNECTREASON.DCR_SENDOKFAILED, "", "Protocol acknowledgement could not be sent to " & RemoteRcpEndpointDescription)

  End Sub

  Private Sub EventhandlerNetworkError(ByVal Sender As Object, ByVal oNetworkError As cNetworkError)

    If IsDisposed() Then Exit Sub

    ' Marks the error as handled by this instance before it is turned into a connection close.
    oNetworkError.ThisErrorWasHandledBy(Me)
    ErrorHandler(DISCONNECTREASON.DCR_TCPERROR, oNetworkError.Caller(), oNetworkError.ErrorDescription)

  End Sub

  Private Sub EventhandlerTcpClosed()

    If IsDisposed() Then Exit Sub

    ' Passes False because the TCP link is already closed and needs no active disconnect.
    CloseConnection(DISCONNECTREASON.DCR_TCPCLOSED, "EventhandlerTcpClosed", False)

  End Sub

  ''' <summary>
  ''' Runs on dispose: stops all timer events, clears the status text slot and the activity time,
  ''' and releases the line assembler. Because of this, the incoming-data handler checks that the
  ''' assembler is not Nothing.
  ''' </summary>
  Private Sub EventhandlerDispose()

    TimerMgr.Unsubscribe(Me, frmTimerMgr.TIMER_TYPE.TIMER_ALL)

    SetStatus(CONSTAT.CONSTAT_IDLE)
    m_i64LastActivity = 0

    DisposeObj(m_oDefragLines)

  End Sub

  ''' <summary>
  ''' Handles one complete line of tab-separated name=value pairs, with "cmd" and the optional "id".
  ''' Connection-level commands are answered here in any state. Login and auth drive the CONSTAT
  ''' state, and anything else is passed to subscribers only once the peer is authenticated.
  ''' </summary>
  Private Sub m_oDefragLines_evLineComplete(ByRef sLine As String) Handles m_oDefragLines.evLineComplete

    Dim oPrm As New cStringList(sLine, vbTab, "=")
    Dim sCmd As String = oPrm.GetValue("cmd", "")
    Dim sId As String = oPrm.GetValue("id", "")

    ' Starts as True, so only the Case Else path for an authenticated peer can lead to the
    ' "unknown command" reply.
    Dim bProcessed As Boolean = True
    Try  'process this command
      Select Case sCmd

        Case "alive"
          RcpRespond("alive OK", sId)

        Case "test alive"
          RcpRespond("test alive OK", sId)

        Case "echo on"
          ' Switches the TCP echo setting on the connection.
          Tcp.Echo = True
          RcpRespond("echo on OK", sId)

        Case "echo off"
          Tcp.Echo = False
          RcpRespond("echo off OK", sId)

        Case "get time"

          ' The time field is appended after the id, for example "rsp=get time
          ' OK<tab>id=7<tab>time=<UTC17 text>".
          RcpRespond("get time OK", sId & vbTab & "time=" & DAT_GetCurrentTimeInUTC17())

        Case "get version"

          '  Server must deposit its version information here:
          m_sRemoteProduct = oPrm.GetValue("product", "")
          ' The remote version is stored only after being normalized by AccVb_UniformVersion.
          m_sRemoteVersion = AccVb_UniformVersion(oPrm.GetValue("version", ""))
          m_sRemoteProductVersion = oPrm.GetValue("productversion", "")
          m_sRemotePlatform = oPrm.GetValue("platform", "")
          m_sRemoteProtocol = oPrm.GetValue("protocol", "")
          m_sRemoteLocalIp = oPrm.GetValue("localipa", "")
          m_sRemoteMachineName = oPrm.GetValue("machinename", "")

          Dim losMyVersion As New List(Of String)
          ' Subscribers get the raw line and may append "name=value" entries to losMyVersion,
          ' which are added to the reply. A subscriber may also close the connection, which the
          ' check below guards against.
          RaiseEvent evCheckVersion(sLine, losMyVersion)

          If Tcp Is Nothing Then
            LogMgr.LogMsg(Me, Me.GetType.ToString & " with protocol " & p_sLocalRcpEndpoint & " was closed in event handler CheckVersion", 2)
            Exit Select
          End If  '  tcp Is Nothing

          ' Each extra entry is followed by a tab, so the reply ends with a trailing tab when
          ' extras are present.
          Dim sb As New StringBuilder
          For Each sMyVersion As String In losMyVersion
            sb.Append(sMyVersion)
            sb.Append(vbTab)
          Next  '  sMyVersion

          ' The reply reports this application's identity, its bitness as x64 or x86, and the code
          ' page and name of the string encoding currently used on the connection.
          With Tcp.StringEncoder
            RcpRespond("get version OK",
                       sId &
                       vbTab & "product=" & AccVb_GetAppName() &
                       vbTab & "version=" & My.Application.Info.Version.ToString &
                       vbTab & "productversion=" & Application.ProductVersion &
                       vbTab & "platform=" & If(AccVb_GetAppBits() = 64, "x64", "x86") &
                       vbTab & "machinename=" & Environment.MachineName &
                       vbTab & "protocol=" & p_sRcpName &
                       vbTab & "localipa=" & Tcp.LocalIP &
                       vbTab & "elapsedoperatingtime=" & DAT_GetElapsedOperatingTime() &
                       vbTab & "stringencoding=" & .CodePage.ToString & ": " & .EncodingName &
                       vbTab & sb.ToString
                      )
          End With  '  ....StringEncoder

        Case "set stringencoding"

          Dim sCodePage As String = oPrm.GetValue("encoding", "")
          If Len(sCodePage) = 0 Then
            RcpRespond("set stringencoding failed", sId & vbTab & "cmt=param 'encoding' was missing or empty")
            Exit Select '  Len(sCodePage)=0
          End If  '  Len(sCodePage)=0

          Try  '  get new encoding from given codepage

            Dim sEncoding As String = sCodePage  '  default=codepage

            ' Accepts "utf8" and "utf7" as short forms. Otherwise the text is passed on as is,
            ' either as a number, for example "1252", or as an encoding name such as "utf-8".
            Select Case LCase(sEncoding)
              Case "utf8" : sEncoding = "utf-8"
              Case "utf7" : sEncoding = "utf-7"
            End Select  '  lcase(...)

            Dim DesiredEncoding As System.Text.Encoding
            If IsNumeric(sEncoding) Then
              DesiredEncoding = System.Text.Encoding.GetEncoding(CInt(sEncoding))
            Else
              DesiredEncoding = System.Text.Encoding.GetEncoding(sEncoding)
            End If

            ' Encodings unknown to .NET throw, which ends in the catch block below with a "failed"
            ' reply. The current encoding is then left unchanged.
            Tcp.StringEncoder = DesiredEncoding

            RcpRespond("set stringencoding OK",
                       sId &
                       vbTab & "encoding=" & DesiredEncoding.CodePage.ToString & ": " & DesiredEncoding.EncodingName
                      )
          Catch ex As Exception
            RcpRespond("set stringencoding failed", sId & vbTab & "cmt=Encoding '" & sCodePage & "' is not available here")
            Exit Select

          End Try  '  get new encoding from given codepage

        Case "login"

          ' The login name is stored before any password check, so it appears in status text and
          ' error reports even if authentication later fails.
          m_sRemoteLoginName = oPrm.GetValue("name", "")

          Dim sPwd As String = ""
          Dim bPwdEncryption As Boolean = False
          ' The password is fetched again at each login and each auth, so subscribers may change
          ' it between the two.
          RaiseEvent evGetRcpPassword(sPwd, bPwdEncryption)

          If Len(sPwd) <> 0 Then  '  a password was requested

            '  Pwd is not empty, so we have to authenticate:
            '  - generate an internal value
            '  - send this as id to the requestor
            '  - it will then decrypt this id using the standard rcp key as base for encryption
            '  - then it will send back this value in cmd 'auth'
            '  - this o the server will decrypt and compare it with the internal value in
            '    m_lRcpAuthId: is it is the same the requestor knows our secret key/pwd
            '  - note: the password itself will not be send via rcp!
            '  - outcome after this code is: CONSTAT_AUTHPENDING or CONSTAT_NOAUTH

            Using oRng As New System.Security.Cryptography.RNGCryptoServiceProvider
              ' Four random bytes give an unsigned 32-bit number. Modulo 100000000 keeps the
              ' challenge between 0 and 99999999, so it fits an Integer. For example, 123456789
              ' becomes 23456789.
              Dim arbRnd(3) As Byte
              oRng.GetBytes(arbRnd)
              m_lRcpAuthId = CInt(BitConverter.ToUInt32(arbRnd, 0) Mod 100000000UI)
            End Using
            ' The state is set before the response, so an "auth" line arriving right after the
            ' challenge finds AUTHPENDING.
            SetStatus(CONSTAT.CONSTAT_AUTHPENDING)
            RcpRespond("please authenticate", sId & vbTab & "aid=" & m_lRcpAuthId)
            Exit Select

          Else  '  password is empty
            ' With no password configured, login succeeds at once, and no "auth" step is required.
            SetStatus(CONSTAT.CONSTAT_AUTHVALID)  '  no pwd needed -> authenticated
            RcpRespond("login OK", sId)
            Exit Select

          End If  '  Len(sPwd)

        Case "auth"

          ' "auth" is accepted only directly after a password challenge. Any other state resets to
          ' NOAUTH, reports the attempt and replies "auth failed".
          If m_eConStat <> CONSTAT.CONSTAT_AUTHPENDING Then

            SetStatus(CONSTAT.CONSTAT_NOAUTH)
            AccVb_Msg(Me, MSGLEVEL.msgerror,
                       LanguageText.GetText(123, "Authentifizierungsprüfung für %0", p_sRcpName),
                       LanguageText.GetText(126, "Login von '%0' wurde abgelehnt, " &
                                    "weil die Gegenstelle die Authentifizierungsdaten ohne vorangehendes Login gesendet hat.",
                                    RemoteRcpEndpointDescription),
                       "?",
                       Nothing,
                       "",
                       "RcpErr_" & p_sRcpName & " auth without login " & RemoteRcpEndpointDescriptionWithoutPort,
                       MSG_ACCEPTSTAT.MSG_ACCEPTSTAT_DEFAULT,
                       True,
                       False
                     )

            RcpRespond("auth failed", sId & vbTab & "cmt=wrong status for authentication")
            Exit Select

          End If  '  m_eConStat <> CONSTAT_AUTHPENDING

          ' The expected value is the password followed by the challenge in decimal. For example,
          ' password "abc" with challenge 23456789 must give "abc23456789".
          Dim bAuthOK As Boolean = False

          Dim sPwd As String = ""
          Dim bPwdEncryption As Boolean = False
          RaiseEvent evGetRcpPassword(sPwd, bPwdEncryption)

          '  pwd contains a plain test password
          If Not bPwdEncryption AndAlso oPrm.GetValue("auth", "") = sPwd & CStr(m_lRcpAuthId) Then bAuthOK = True

          ' If the plain comparison fails or is disabled, the "auth" value is treated as hex text.
          ' It is decoded with cSEC using the RCP key, read back as Windows-1252 text and compared
          ' against the same expected value.
          If Not bAuthOK Then  '  must decrypt before compare

            Dim arbPwd() As Byte = AccVb_Hex2aByte(oPrm.GetValue("auth", ""), True)
            Dim oSEC As New cSEC(m_sRcpKey)

            If oSEC.Decode(arbPwd, False) Then

              If System.Text.Encoding.GetEncoding(1252).GetString(arbPwd) = sPwd & CStr(m_lRcpAuthId) Then bAuthOK = True

            End If  '  oSEC.Decode(arbPwd, False)

            DisposeObj(oSEC)

          End If   '  Not bAuthOK

          ' Success sets AUTHVALID, which unlocks subscriber commands. Failure sets NOAUTH, so a
          ' new "login" is needed before the next "auth".
          If bAuthOK Then
            SetStatus(CONSTAT.CONSTAT_AUTHVALID)
            RcpRespond("login OK", sId)
            Exit Select

          Else
            SetStatus(CONSTAT.CONSTAT_NOAUTH)
            AccVb_Msg(Me, MSGLEVEL.msgerror,
                       LanguageText.GetText(123, "Authentifizierungsprüfung für %0", p_sRcpName),
                       LanguageText.GetText(124, "Login von '%0' wurde abgelehnt, weil sich die Gegenstelle mit dem falschen Passwort angemeldet hat.", RemoteRcpEndpointDescription),
                       LanguageText.GetText(125, "Bitte prüfen Sie die Einstellungen für das RCP-Passwort bei allen beteiligten %APPFAMILY%-Komnponenten"),
                       Nothing,
                       "",
                       "RcpErr_" & p_sRcpName & " invalid pwd from " & RemoteRcpEndpointDescriptionWithoutPort,
                       MSG_ACCEPTSTAT.MSG_ACCEPTSTAT_DEFAULT,
                       True,
                       False
                     )

            RcpRespond("auth failed", sId & vbTab & "cmt=invalid authentication")
            Exit Select

          End If  '  bAuthOK

        Case "logout"
          ' Logout is accepted only while the peer is authenticated. Subscribers are notified
          ' before the state and the login name are cleared.
          If m_eConStat = CONSTAT.CONSTAT_AUTHVALID Then
            RaiseEvent evRcpLogout()
            SetStatus(CONSTAT.CONSTAT_LOGOUT)
            m_sRemoteLoginName = ""
            RcpRespond("logout OK", sId)
          Else
            RcpRespond("logout failed", sId & vbTab & "cmt=not authorised")
          End If  '  not  m_eConStat = CONSTAT.CONSTAT_AUTHVALID

        Case "disconnect"
          ' Closes at once and actively disconnects, without sending a response.
          CloseConnection(DISCONNECTREASON.DCR_DISCONNECTRECEIVED, "cmd=disconnect received", True)

        Case Else
          ' Unauthenticated peers get "<cmd> failed" with "not authorised", and the command never
          ' reaches subscribers.
          If m_eConStat = CONSTAT.CONSTAT_AUTHVALID Then
            bProcessed = False  '  no logout nor disconnect: check cmt must not be sent by this event
            RaiseEvent evRcpLineReceived(sLine, sCmd, sId, bProcessed)
          Else
            RcpRespond(sCmd & " failed", sId & vbTab & "cmt=not authorised")
          End If  '  not  m_eConStat = CONSTAT.CONSTAT_AUTHVALID

      End Select  '  Select sCmd

      ' An unclaimed command is logged and answered with the escaped original line, both as "rpt"
      ' and inside the "cmt" text.
      If Not bProcessed Then
        LogMgr.LogMsg(Me, LocalRcpEndpointDescription & " has received an unknown command from " & RemoteRcpEndpointDescription & " via " & p_sRcpName & ": " & AccVb_Escaping(sLine), 2)
        RcpRespond("unknown " & p_sRcpName & " command",
                   sId & vbTab & "rpt=" & AccVb_Escaping(sLine) &
                   vbTab & "cmt=" & p_sLocalRcpEndpoint & " cannot handle command line '" & AccVb_Escaping(sLine) & "'"
                  )
      End If  '  Not bProcessed

    Catch ex As Exception
      ' Any exception while processing a line is reported as fatal, with the endpoint, login name,
      ' connection index, state and escaped line. The connection itself is left open.
      AccVb_Msg(Me, MSGLEVEL.msgfatal,
                Me.GetType().ToString() & ".cRcpSvrNplBase.m_oDefragLines_evLineComplete",
                ex.ToString(),
                "?",
                Nothing,
                "Remote endpoint: " & RemoteRcpEndpointDescription &
                vbLf & "Login name: " & m_sRemoteLoginName &
                vbLf & "Connection index: " & CStr(TcpIndex) &
                vbLf & "Connection status: " & m_eConStat.ToString() &
                vbLf & "Received RCP line: " & AccVb_Escaping(sLine),
                "RcpErr_ExceptionLineComplete",
                MSG_ACCEPTSTAT.MSG_ACCEPTSTAT_DEFAULT,
                True,
                True
               )
    End Try

    ' Runs after the Try block whether or not an exception occurred, so the parameter list is
    ' released in both cases.
    DisposeObj(oPrm)

  End Sub

  ''' <summary>
  ''' Stores the new state and writes its text into this instance's reserved p_losStatus slot. Only
  ''' the AUTHVALID text includes the remote login name, when one is known.
  ''' </summary>
  Private Sub SetStatus(ByVal eConStat As CONSTAT)

    m_eConStat = eConStat
    Dim sRemote As String = ""
    If Len(m_sRemoteLoginName) <> 0 Then sRemote = "for '" & m_sRemoteLoginName & "' "

    Select Case m_eConStat

      Case CONSTAT.CONSTAT_IDLE
        p_losStatus(m_iMyStatusIdx) = ""

      Case CONSTAT.CONSTAT_LOGOUT
        p_losStatus(m_iMyStatusIdx) = "Logout"

      Case CONSTAT.CONSTAT_NOAUTH
        p_losStatus(m_iMyStatusIdx) = "Waiting for Login..."

      Case CONSTAT.CONSTAT_AUTHPENDING
        p_losStatus(m_iMyStatusIdx) = "Authentication pending..."

      Case CONSTAT.CONSTAT_AUTHVALID
        p_losStatus(m_iMyStatusIdx) = "Authentication " & sRemote & "is valid"

      Case CONSTAT.CONSTAT_CLOSED
        p_losStatus(m_iMyStatusIdx) = "Connection closed"

      Case Else
        p_losStatus(m_iMyStatusIdx) = "Error: Invalid Status " & m_eConStat.ToString

    End Select  '  m_eConStat

  End Sub

  Private Sub ErrorHandler(ByVal eReason As DISCONNECTREASON, ByVal sModule As String, ByVal sMsg As String)

    ' Errors after logout or during a disconnect already in progress are ignored, so the close is
    ' not started a second time.
    If (m_eConStat = CONSTAT.CONSTAT_LOGOUT) Or p_bDisconnecting Then
      Exit Sub

    End If  '  m_eConStat=CONSTAT.CONSTAT_LOGOUT

    Dim sCaller As String = sModule
    If Len(sCaller) <> 0 Then sCaller = sCaller & ": "
    ' The remote endpoint description is appended to the message text before it is logged, raised
    ' in evRcpError and used as the close reason.
    sMsg = sMsg & ", " & LanguageText.GetText(127, "Gegenstelle") & ": " & RemoteRcpEndpointDescription
    LogMgr.LogMsg(Me,
                  Me.GetType.ToString() & " with protocol " & p_sLocalRcpEndpoint &
                  " receives TcpError: Status=" & GetStatus(-1) &
                  ", Msg=" & sCaller & sMsg,
                  3
                 )

    RaiseEvent evRcpError(sModule, sMsg)

    ' Every handled error ends the connection with an active disconnect.
    CloseConnection(eReason, "ErrorHandler " & sCaller & sMsg, True)

  End Sub

  ''' <summary>
  ''' Ends the connection. It records the reason, raises evRcpDisconnectX, optionally disconnects
  ''' TCP, sets CLOSED and clears the remote endpoint and the activity time. The log entry is
  ''' written before the guards, so repeated calls are still logged.
  ''' </summary>
  Private Sub CloseConnection(ByVal eReason As DISCONNECTREASON, ByVal sReason As String, Optional ByVal bDisconnect As Boolean = False)

    LogMgr.LogMsg(Me,
                  "TCP[" & CStr(TcpIndex) & "] " &
                  Me.GetType.ToString & ".CloseConnection: " &
                  "Reason=" & sReason &
                  TimerMgr.CheckTimerStatus(100),
                  13
                 )

    ' Once the state is CLOSED, further calls do nothing until a new connection changes the state
    ' again.
    If m_eConStat = CONSTAT.CONSTAT_CLOSED Then
      Exit Sub

    End If  '  m_eConStat = CONSTAT.CONSTAT_CLOSED

    ' Per-instance reentrancy flag. Calls nested inside this method, for example through a
    ' subscriber of evRcpDisconnectX or a TCP-closed event raised by TcpDisconnect, return at
    ' once.
    Static bCloseConnectionRunsAlready As Boolean = False
    If bCloseConnectionRunsAlready Then
      Exit Sub

    End If

    bCloseConnectionRunsAlready = True

    TcpCloseReason = sReason
    ' Subscribers are notified while the state and the remote endpoint still describe the old
    ' connection.
    RaiseEvent evRcpDisconnectX(eReason, sReason)

    If bDisconnect Then TcpDisconnect()

    ' The state is set to CLOSED only after the disconnect, so the CLOSED check above does not
    ' stop a nested call made during the notification. Only the reentrancy flag blocks that call.
    SetStatus(CONSTAT.CONSTAT_CLOSED)

    ' Clearing the remote endpoint and the activity time stops the inactivity check from firing
    ' for a connection that has already ended.
    p_sRemoteRcpEndpoint = ""
    m_i64LastActivity = 0

    bCloseConnectionRunsAlready = False

  End Sub

End Class  '  cRcpSvrNplBase
