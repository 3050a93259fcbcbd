Imports AccVbLib.AccVbLib.LogMgr
Imports AccVbLib
Imports AccVbLib.AccVbLib

''' <summary>
''' Runs one SMTP session at a time over the base class's TCP connection. It is a state machine:
''' CheckServer or SendEmail starts it, and each complete reply line moves it on. The outcome is
''' reported only through evStatusChanged.
''' </summary>
Public Class SmtpSender
	'https://de.wikipedia.org/wiki/Simple_Mail_Transfer_Protocol

	Inherits cRcpBase

	Private Const cnstLocalRcpEndpoint As String = "SMTP Client"
	Private Const cnstRcpName As String = "SMTP"
	''' <summary>
	''' Seconds allowed for each reply. SendCmd adds this to the current second to set
	''' m_i64SecTimeout.
	''' </summary>
	Private Const cnstRcpTimeout As Int16 = 60

	''' <summary>
	''' Any value other than Idle marks the session as busy. SetStatus returns it to Idle when the
	''' session reaches a final status.
	''' </summary>
	Public Enum SMTP_MODE
		SMTPMODE_Idle
		SMTPMODE_CheckServer
		SMTPMODE_SendEmail
	End Enum

	''' <summary>
	''' Status text is built from each value's name. The "SMTPSTAT_" prefix is dropped and
	''' underscores become spaces. Connection_to_SMTP_server_is_OK, Email_was_sent_successful and
	''' Error are the final states.
	''' </summary>
	Public Enum SMTP_STATUS
		SMTPSTAT_Idle
		SMTPSTAT_Disconnected
		SMTPSTAT_Waiting_for_SMTP_server
		SMTPSTAT_Wait_for_Hello
		SMTPSTAT_Start_authentication
		SMTPSTAT_Wait_for_Password_request
		SMTPSTAT_Wait_for_Login_OK
		SMTPSTAT_Wait_for_function_list
		SMTPSTAT_Specify_Sender
		SMTPSTAT_Specify_Receiver
		SMTPSTAT_Prepare_Data
		SMTPSTAT_Send_Data
		SMTPSTAT_Connection_to_SMTP_server_is_OK
		SMTPSTAT_Email_was_sent_successful
		SMTPSTAT_Error
	End Enum

	'Definition der zulässigen Zeilenlänge gemäss Standard
	Public Const MAX_EMAIL_LINE_LEN As Integer = 998

	Private m_eStatus As SMTP_STATUS
	Private m_eMode As SMTP_MODE
	''' <summary>
	''' Absolute second by which the next reply must arrive. Zero means no deadline is running.
	''' </summary>
	Private m_i64SecTimeout As Int64
	''' <summary>
	''' Last command sent successfully, named in the timeout message. When it is empty, the message
	''' names the current state instead.
	''' </summary>
	Private m_sLastCmd As String
	Private m_sEmailFrom As String
	Private m_sEmailTo As String
	Private m_sSmtpServer As String
	''' <summary>
	''' Defaults to "25". SmtpConnect replaces it with any text after the last colon in the server
	''' string.
	''' </summary>
	Private m_sSmtpPort As String
	Private m_sSmtpUsr As String
	Private m_sSmtpPwd As String
	Private m_sEmailSubject As String
	Private m_sEmailContent As String
	''' <summary>
	''' Zero means the body is sent without line-length limiting.
	''' </summary>
	Private m_iMaxLineLength As Integer
	''' <summary>
	''' When True, SmtpConnect skips the sender, receiver, subject and content checks.
	''' </summary>
	Private m_bTestServer As Boolean

	''' <summary>
	''' Index of this instance's entry in p_losStatus. The constructor reserves the slot.
	''' </summary>
	Private m_iMyStatusIdx As Integer

	''' <summary>
	''' Collects TCP chunks and raises evLineComplete once per full reply line.
	''' </summary>
	Private WithEvents m_oDefragLines As cDefragLines

	Public Event evLineSent(sLine As String)
	Public Event evLineReceived(sLine As String)
	Public Event evStatusChanged(eStat As SMTP_STATUS, eMode As SMTP_MODE, ByRef sStatus As String)

	Public Sub New()

		' The status slot index is the list count before the empty entry is added. For example,
		' with two existing entries this instance writes to index 2. The secondly timer
		' subscription drives the reply timeout.
		MyBase.New(cnstLocalRcpEndpoint, cnstRcpName, True)
		m_iMyStatusIdx = p_losStatus.Count
		p_losStatus.Add("")
		m_oDefragLines = New cDefragLines
		AddHandler evTcpConnected, AddressOf EventhandlerTcpConnected
		AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
		AddHandler evNetworkError, AddressOf EventhandlerNetworkError
		AddHandler evTcpClosed, AddressOf EventhandlerTcpClosed
		AddHandler Me.evDispose, AddressOf EventhandlerDispose
		AddHandler Me.evDispose, AddressOf SmtpSender_evDispose
		AddHandler Me.evTimer, AddressOf Me_evTimer
		TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TIMER_TYPE_SECONDLY_TASK, frmTimerMgr.eTimerEventsDependingOnAppStatus.Always)

	End Sub

	''' <summary>
	''' Registered on evDispose together with EventhandlerDispose. It detaches the TCP handlers and
	''' also removes EventhandlerDispose from evDispose.
	''' </summary>
	Private Sub SmtpSender_evDispose()

		RemoveHandler evTcpConnected, AddressOf EventhandlerTcpConnected
		RemoveHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
		RemoveHandler evNetworkError, AddressOf EventhandlerNetworkError
		RemoveHandler evTcpClosed, AddressOf EventhandlerTcpClosed
		RemoveHandler Me.evDispose, AddressOf EventhandlerDispose

	End Sub

	''' <summary>
	''' Returns False only when a session is already running. Validation failures inside SmtpConnect
	''' still return True and arrive as an Error status. Because m_sEmailTo is empty, the session
	''' ends with QUIT after login or greeting.
	''' </summary>
	Public Function CheckServer(ByVal sSmtpServer As String, ByVal sSmtpUsr As String, ByVal sSmtpPwd As String, Optional ByRef sErrMsg As String = "") As Boolean

		If IsBusy() Then
			sErrMsg = "Couldn't check mail server because SMTP connection is busy"
			LogMgr.LogMsg(Me, "RcpClntSmtp: " & sErrMsg, LOG_LEVELS.LOGLEVEL_ERROR)
			Return False
		End If

		m_eMode = SMTP_MODE.SMTPMODE_CheckServer
		m_sEmailFrom = ""
		m_sEmailTo = ""
		m_sSmtpServer = sSmtpServer
		m_sSmtpUsr = sSmtpUsr
		m_sSmtpPwd = sSmtpPwd
		m_sEmailSubject = ""
		m_sEmailContent = ""
		m_bTestServer = True
		SmtpConnect()

		Return True

	End Function

	''' <summary>
	''' The receiver check comes before the busy check, so a missing receiver is reported even
	''' during a running session. Line breaks are removed from sender, receiver and subject so they
	''' cannot split a command or header line.
	''' </summary>
	Public Function SendEmail(
			 ByRef sEmailFrom As String, ByRef sEmailTo As String, ByRef sSmtpServer As String,
			 ByRef sSmtpUsr As String, ByRef sSmtpPwd As String, ByRef sEmailSubject As String,
			 ByRef sEmailContent As String, Optional ByVal iMaxLineLength As Integer = 0,
			 Optional ByRef sErrMsg As String = "") As Boolean

		If Len(sEmailTo) = 0 Then
			sErrMsg = "Couldn't send email because address of email receiver was not specified"
			LogMgr.LogMsg(Me, "RcpClntSmtp: " & sErrMsg, LOG_LEVELS.LOGLEVEL_ERROR)
			Return False
		End If

		If IsBusy() Then
			sErrMsg = "Couldn't send email because SMTP connection is busy"
			LogMgr.LogMsg(Me, "RcpClntSmtp: " & sErrMsg, LOG_LEVELS.LOGLEVEL_ERROR)
			Return False
		End If

		m_eMode = SMTP_MODE.SMTPMODE_SendEmail
		m_sEmailFrom = RemoveLineBreaks(sEmailFrom)
		m_sEmailTo = RemoveLineBreaks(sEmailTo)
		m_sSmtpServer = sSmtpServer
		m_sSmtpUsr = sSmtpUsr
		m_sSmtpPwd = sSmtpPwd
		m_sEmailSubject = RemoveLineBreaks(sEmailSubject)
		m_sEmailContent = sEmailContent
		m_iMaxLineLength = iMaxLineLength
		' Subject umlauts and ß become ASCII pairs, for example "Prüfung" becomes "Pruefung".
		m_sEmailSubject = m_sEmailSubject.Replace("Ä", "AE")
		m_sEmailSubject = m_sEmailSubject.Replace("Ö", "OE")
		m_sEmailSubject = m_sEmailSubject.Replace("Ü", "UE")
		m_sEmailSubject = m_sEmailSubject.Replace("ä", "ae")
		m_sEmailSubject = m_sEmailSubject.Replace("ö", "oe")
		m_sEmailSubject = m_sEmailSubject.Replace("ü", "ue")
		m_sEmailSubject = m_sEmailSubject.Replace("ß", "ss")
		m_bTestServer = False

		SmtpConnect()

		Return True

	End Function

	Public Function IsBusy() As Boolean

		Return (m_eMode <> SMTP_MODE.SMTPMODE_Idle)

	End Function

	''' <summary>
	''' Runs each second. The deadline is cleared before ErrorHandler is called, so a timeout is
	''' reported only once.
	''' </summary>
	Private Sub Me_evTimer(eTimerType As frmTimerMgr.TIMER_TYPE, dblTimerValue As Double)

		If m_i64SecTimeout <> 0 Then
			If DateAndTimeLib.DAT_GetCurrentSecond() > m_i64SecTimeout Then
				m_i64SecTimeout = 0
				If Len(m_sLastCmd) > 0 Then ErrorHandler("", LanguageText.GetRow(86, "Timeout nach senden von") & " '" & m_sLastCmd & "'") Else ErrorHandler("", LanguageText.GetRow(87, "Timeout im Zustand") & " " & m_eStatus.ToString)
			End If
		End If

	End Sub

	Private Sub EventhandlerTcpConnected()

		TcpDisableLogging()

	End Sub

	''' <summary>
	''' Reply handling happens per complete line in m_oDefragLines_evLineComplete, not per chunk.
	''' </summary>
	Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
		m_oDefragLines.Analyse(sData)
	End Sub

	''' <summary>
	''' Marks the error as handled by this instance and then ends the session with an Error status.
	''' </summary>
	Private Sub EventhandlerNetworkError(Sender As Object, oNetworkError As cNetworkError)

		oNetworkError.ThisErrorWasHandledBy(Me)
		ErrorHandler(oNetworkError.Caller, oNetworkError.ErrorDescription)

	End Sub

	Private Sub EventhandlerTcpClosed()

		' Disconnected is not a final state, so the mode stays busy. If a deadline is still
		' pending, the timer later reports a timeout and frees the session.
		SetStatus(SMTP_STATUS.SMTPSTAT_Disconnected, "")

	End Sub

	Private Sub EventhandlerDispose()

		TimerMgr.Unsubscribe(Me, frmTimerMgr.TIMER_TYPE.TIMER_TYPE_SECONDLY_TASK)
		cObjectMgr.DisposeObj(m_oDefragLines)

	End Sub

	Private Sub m_oDefragLines_evLineComplete(ByRef sLine As String) Handles m_oDefragLines.evLineComplete
		Dim lLineResponse As Integer

		RaiseEvent evLineReceived(sLine)

		' The reply code is the first three characters as a number. For example, "250-AUTH LOGIN
		' PLAIN" gives 250.
		lLineResponse = AccVb_String2Int32(Left$(sLine, 3))

		' 220 is the server greeting. With a user name, EHLO asks for the extension list needed
		' for authentication; without one, HELO skips login.
		If lLineResponse = 220 Then
			If Len(m_sSmtpUsr) Then
				SetStatus(SMTP_STATUS.SMTPSTAT_Wait_for_function_list, "")
				SendCmd("EHLO " & m_sSmtpServer)
			Else
				SetStatus(SMTP_STATUS.SMTPSTAT_Wait_for_Hello, "")
				SendCmd("HELO " & m_sSmtpServer)
			End If

		ElseIf lLineResponse = 221 Then
			' Goodbye is expected only after a final status, and clearing the deadline then stops
			' the timer from reporting a timeout. Any earlier goodbye is an error.
			If m_eStatus = SMTP_STATUS.SMTPSTAT_Connection_to_SMTP_server_is_OK Or m_eStatus = SMTP_STATUS.SMTPSTAT_Email_was_sent_successful Then
				m_i64SecTimeout = 0
			Else
				SetStatus(SMTP_STATUS.SMTPSTAT_Error, "Goodbye before session was completed")
			End If

		ElseIf lLineResponse = 250 Then
			' After HELO, an empty receiver means only a server check was requested.
			If m_eStatus = SMTP_STATUS.SMTPSTAT_Wait_for_Hello Then
				If Len(m_sEmailTo) > 0 Then
					SetStatus(SMTP_STATUS.SMTPSTAT_Specify_Sender, "")
					SendCmd("MAIL FROM: <" & m_sEmailFrom & ">")
				Else
					SetStatus(SMTP_STATUS.SMTPSTAT_Connection_to_SMTP_server_is_OK, "")
					SendCmd("QUIT")
				End If
			ElseIf m_eStatus = SMTP_STATUS.SMTPSTAT_Specify_Sender Then
				SetStatus(SMTP_STATUS.SMTPSTAT_Specify_Receiver, "")
				SendCmd("RCPT TO: <" & m_sEmailTo & ">")
			ElseIf m_eStatus = SMTP_STATUS.SMTPSTAT_Specify_Receiver Then
				SetStatus(SMTP_STATUS.SMTPSTAT_Prepare_Data, "")
				SendCmd("DATA")
			ElseIf m_eStatus = SMTP_STATUS.SMTPSTAT_Send_Data Then
				SetStatus(SMTP_STATUS.SMTPSTAT_Email_was_sent_successful, "")
				SendCmd("QUIT")
			ElseIf InStr(sLine, "AUTH") <> 0 AndAlso InStr(sLine, "LOGIN") <> 0 AndAlso m_eStatus = SMTP_STATUS.SMTPSTAT_Wait_for_function_list Then
				SetStatus(SMTP_STATUS.SMTPSTAT_Start_authentication, "")
				SendCmd("AUTH LOGIN")
			End If

		ElseIf lLineResponse = 235 Then
			' 235 means the login was accepted. The next step is again chosen by whether a
			' receiver is set.
			If Len(m_sEmailTo) Then
				SetStatus(SMTP_STATUS.SMTPSTAT_Specify_Sender, "")
				SendCmd("MAIL FROM: <" & m_sEmailFrom & ">")
			Else
				SetStatus(SMTP_STATUS.SMTPSTAT_Connection_to_SMTP_server_is_OK, "")
				SendCmd("QUIT")
			End If

		ElseIf lLineResponse = 334 Then
			' AUTH LOGIN prompts twice with 334. The first prompt is answered with the Base64 user
			' name, the second with the Base64 password.
			If m_eStatus = SMTP_STATUS.SMTPSTAT_Start_authentication Then
				SetStatus(SMTP_STATUS.SMTPSTAT_Wait_for_Password_request, "")
				SendCmd(Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(m_sSmtpUsr)))
			ElseIf m_eStatus = SMTP_STATUS.SMTPSTAT_Wait_for_Password_request Then
				SetStatus(SMTP_STATUS.SMTPSTAT_Wait_for_Login_OK, "")
				SendCmd(Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(m_sSmtpPwd)))
				' the password is no command to name in a timeout message: the state names it
				m_sLastCmd = ""
			End If

		ElseIf lLineResponse = 354 Then
			' 354 invites the message data. Headers, a blank line, the limited and dot-stuffed
			' body, and a lone "." are sent as one command. The CRLF that SendCmd appends
			' completes the end-of-data marker.
			SetStatus(SMTP_STATUS.SMTPSTAT_Send_Data, "")
			Dim sTempEmailContent As String = m_sEmailContent
			If m_iMaxLineLength Then sTempEmailContent = AccVb_LineLengthLimiter(sTempEmailContent, m_iMaxLineLength)
			sTempEmailContent = DotStuffLines(sTempEmailContent)
			SendCmd("From: <" & m_sEmailFrom & ">" & vbCrLf &
			"To: <" & m_sEmailTo & ">" & vbCrLf &
			"Subject: " & m_sEmailSubject & vbCrLf & vbCrLf &
			sTempEmailContent & vbCrLf &
			".")

		ElseIf lLineResponse >= 400 AndAlso lLineResponse <= 599 Then
			' Any 4xx or 5xx reply, in any state, ends the session as an error.
			ErrorHandler("", sLine)

		End If

	End Sub

	''' <summary>
	''' Each failed check sets an Error status, which returns the mode to Idle. The port is split
	''' from the server string: for "srv:587", InStrRev gives 4, so the port is Substring(4) = "587"
	''' and the server is Substring(0, 3) = "srv". The stored server then lacks the port, and
	''' EHLO/HELO use that name.
	''' </summary>
	Private Sub SmtpConnect()

		Dim lPortPos As Integer

		If Len(m_sSmtpServer) = 0 Then
			SetStatus(SMTP_STATUS.SMTPSTAT_Error, "No SMTP server specified")
			Exit Sub
		End If

		If m_bTestServer = False Then
			If Len(m_sEmailFrom) = 0 Then
				SetStatus(SMTP_STATUS.SMTPSTAT_Error, "Missing 'mailfrom'")
				Exit Sub
			End If

			If Len(m_sEmailTo) = 0 Then
				SetStatus(SMTP_STATUS.SMTPSTAT_Error, "Missing 'mailto'")
				Exit Sub
			End If

			If Len(m_sEmailSubject) = 0 Then
				SetStatus(SMTP_STATUS.SMTPSTAT_Error, "Missing subject")
				Exit Sub
			End If

			If Len(m_sEmailContent) = 0 Then
				SetStatus(SMTP_STATUS.SMTPSTAT_Error, "Missing content")
				Exit Sub
			End If
		End If

		lPortPos = InStrRev(m_sSmtpServer, ":")
		m_sSmtpPort = "25"
		If lPortPos Then
			m_sSmtpPort = m_sSmtpServer.Substring(lPortPos)
			m_sSmtpServer = m_sSmtpServer.Substring(0, lPortPos - 1)
		End If

		SetStatus(SMTP_STATUS.SMTPSTAT_Waiting_for_SMTP_server, "")
		TcpConnect(m_sSmtpServer, m_sSmtpPort, Nothing, True)

	End Sub

	''' <summary>
	''' Error status text is "Error: " plus the message. For any other status, for example
	''' SMTPSTAT_Wait_for_Hello, InStr returns 1 and Substring(9) gives "Wait_for_Hello", shown as
	''' "Wait for Hello".
	''' </summary>
	Private Sub SetStatus(estat As SMTP_STATUS, sStatus As String)

		m_eStatus = estat

		If m_eStatus = SMTP_STATUS.SMTPSTAT_Error Then
			p_losStatus(m_iMyStatusIdx) = "Error: " & sStatus
		Else
			p_losStatus(m_iMyStatusIdx) = estat.ToString
			If Len(p_losStatus(m_iMyStatusIdx)) = 0 Then p_losStatus(m_iMyStatusIdx) = "No status specified"
			Const cTypeDescription As String = "SMTPSTAT_"
			Dim lstartidx As Integer = InStr(p_losStatus(m_iMyStatusIdx), cTypeDescription)
			If lstartidx Then
				p_losStatus(m_iMyStatusIdx) = p_losStatus(m_iMyStatusIdx).Substring(lstartidx + Len(cTypeDescription) - 1)
				p_losStatus(m_iMyStatusIdx) = Replace(p_losStatus(m_iMyStatusIdx), "_", " ")
			Else
				p_losStatus(m_iMyStatusIdx) = "Invalid status expression: " & p_losStatus(m_iMyStatusIdx)
			End If
		End If

		' Raised before the mode is reset, so listeners still see the mode of the session that is
		' ending.
		RaiseEvent evStatusChanged(estat, m_eMode, p_losStatus(m_iMyStatusIdx))

		Select Case estat
			Case SMTP_STATUS.SMTPSTAT_Connection_to_SMTP_server_is_OK,
				SMTP_STATUS.SMTPSTAT_Email_was_sent_successful,
				SMTP_STATUS.SMTPSTAT_Error
				m_eMode = SMTP_MODE.SMTPMODE_Idle
		End Select

	End Sub

	''' <summary>
	''' The deadline restarts with every command, giving each reply its own 60 seconds. m_sLastCmd
	''' changes only after a successful send.
	''' </summary>
	Private Function SendCmd(ByVal sCmd As String) As Boolean

		If IsTcpConnected() = False Then
			ErrorHandler("", LanguageText.GetRow(91, "Kommando konnte nicht gesendet werden, weil Verbindung nicht geöffnet ist: '%0'.", sCmd))
			Return False
		End If

		m_i64SecTimeout = DateAndTimeLib.DAT_GetCurrentSecond() + cnstRcpTimeout
		RaiseEvent evLineSent(sCmd)

		If TcpSend(sCmd & vbCrLf) = False Then
			ErrorHandler("", LanguageText.GetText(92, "Fehler beim Senden von '%0'.", sCmd))
			Return False
		End If

		m_sLastCmd = sCmd
		Return True

	End Function

	Private Shared Function RemoveLineBreaks(ByVal sText As String) As String

		' Nothing passes through unchanged.
		If sText Is Nothing Then Return sText
		Return sText.Replace(vbCr, "").Replace(vbLf, "")

	End Function

	Private Shared Function DotStuffLines(ByVal sText As String) As String

		If String.IsNullOrEmpty(sText) Then Return sText
		' Doubles a dot at the start of the text or after CR or LF, so a body line cannot be read
		' as the end-of-data marker. "$1" keeps the matched line break; for example, "a" & vbCrLf
		' & ".b" becomes "a" & vbCrLf & "..b".
		Return System.Text.RegularExpressions.Regex.Replace(sText, "(^|[\r\n])\.", "$1..")

	End Function

	Private Sub ErrorHandler(ByVal sModule As String, ByVal sMsg As String)

		' A non-empty module name is joined to the message with ": ".
		If Len(sModule) Then sModule = sModule & ": "
		' the session ends, so that its connection is free again, and with it its timeout
		m_i64SecTimeout = 0
		If IsTcpConnected() Then
			TcpSend("QUIT" & vbCrLf)
			TcpDisconnect()
		End If
		' The Error status returns the mode to Idle, so a new session can start.
		SetStatus(SMTP_STATUS.SMTPSTAT_Error, sModule & sMsg)

	End Sub

End Class
