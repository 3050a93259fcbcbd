' Runs one command taken from the command line against every host in HostTab and closes the
' program when the job ends. Load parses the command, makes one ctlVaLine per host and initialises
' the lines the job targets. The handlers for accepted, failed and succeeded tasks then move a
' shared state field from IDLE through DISPATCH and BUSY to READY. Timer1 counts the elapsed
' seconds, enforces the timeout and, a while after READY is reached, calls AccVb_Terminate. All
' handlers and the timer share the state, the selected line, the retry count and the aborted flag.
Imports System.Net.Sockets
Imports System.Math

Imports AccVbLib.AccVbLib
Imports AccVbLib

Imports TelveRen.TelveRen


Friend Class frmCmdCtrl
	
	''' <summary>
	''' Holds the parsed job as key=value items; the item separator is switched to ";" in Load once
	''' the command string is in place.
	''' </summary>
	Dim m_oCommands As New cStringList("", vbCrLf, "=")
	
	'------------------------------------------------------------------------------
	'- Zustandsautomat der Auftragsbearbeitung
	'------------------------------------------------------------------------------
	Private Enum CISTATE
		CISTATE_IDLE
		CISTATE_DISPATCH
		CISTATE_BUSY
		CISTATE_READY
	End Enum
	
	Private m_eStat As CISTATE = CISTATE.CISTATE_IDLE
	''' <summary>
	''' True means the first line to accept takes the whole job and the others are cancelled. Only
	''' "control" sets it to False, so every line then runs the job.
	''' </summary>
	Private m_bExecuteAtOnlyOneVA As Boolean = True
	
	''' <summary>
	''' Index into m_lstVaLine of the line that owns the job; -1 while no line has it.
	''' </summary>
	Private m_lSelectedInstance As Integer = -1
	''' <summary>
	''' -1 when no "retries" is given, so the first failure of the owning line aborts. With
	''' retries=2 there are two full restarts, and the third failure aborts.
	''' </summary>
	Private m_lRetries As Integer = -1
	Private m_dSeconds As Double = 0
	Private m_lTimeout As Double = 0
	Private m_bAborted As Boolean = False
	
	Private m_lstVaLine As List(Of ctlVaLine)
	
	Public Sub New()
		MyBase.New()
		
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		
		m_lstVaLine = New List(Of ctlVaLine)
		m_lstVaLine.Add(_VaLine_0)
		
		'-- set event handler for instance 0
		AddHandler m_lstVaLine(0).evTaskAccepted, AddressOf m_lstVaLine_TaskAccepted
		AddHandler m_lstVaLine(0).evTaskFailed, AddressOf m_lstVaLine_TaskFailed
		AddHandler m_lstVaLine(0).evTaskSuccess, AddressOf m_lstVaLine_TaskSuccess
		
		' From here on Resize may touch m_lstVaLine. Resize events raised during
		' InitializeComponent come before the list exists.
		m_bFormInitialized = True
		
	End Sub
	
	Public Sub DisplayInfo(ByVal s As String)
		
		' Adds a line break only when the box already has text, so the first entry starts at the
		' top.
		If Len(rtbInfo.Text) Then
			rtbInfo.Text = rtbInfo.Text & vbLf
		End If
		
		' Carriage returns become line feeds, so a multi-line message such as the job listing
		' shows as separate lines. Setting SelectionStart to the end then moves the caret past the
		' new text.
		rtbInfo.Text = rtbInfo.Text & TimeOfDay & ": " & Replace(s, vbCr, vbLf)
		rtbInfo.SelectionStart = Len(rtbInfo.Text)
		
		LogMgr.LogMsg(Me, s, 4)
		
	End Sub
	
	Private Sub LanguageHandler()
		
		AccVbLib.AccVbLib.MultiLang_Translate(Me.Controls, ToolTip1)
		
	End Sub
	
	Private Sub frmCmdCtrl_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		
		AddHandler evLanguage, AddressOf LanguageHandler
		LanguageHandler()
		
		'-- read commands from command line
		If AccVb_CmdLineArgs.ExistValue("alarm") Then
			m_oCommands.sList = "alarm" & "=" & AccVb_CmdLineArgs.GetValue("alarm")
		ElseIf AccVb_CmdLineArgs.ExistValue("acceptalarm") Then 
			m_oCommands.sList = "acceptalarm" & "=" & AccVb_CmdLineArgs.GetValue("acceptalarm")
		ElseIf AccVb_CmdLineArgs.ExistValue("closealarm") Then 
			m_oCommands.sList = "closealarm" & "=" & AccVb_CmdLineArgs.GetValue("closealarm")
		ElseIf AccVb_CmdLineArgs.ExistValue("control") Then 
			m_oCommands.sList = "control" & "=" & AccVb_CmdLineArgs.GetValue("control")
			m_bExecuteAtOnlyOneVA = False
		Else
			' The job is marked aborted and set READY at once, so the timer logs and ends the
			' program without contacting any host.
			DisplayInfo("Keine gültigen Parameter gefunden in '" & AccVb_CmdLineArgs.sList & "'")
			m_bAborted = True
			m_eStat = CISTATE.CISTATE_READY
			Exit Sub
		End If
		
		m_oCommands.ItemSeparator = ";"
		Dim i As Integer
		' Trims every item, so later lookups such as the ";mini;" test match even with spaces
		' around the separators.
		For i = 0 To m_oCommands.GetSeparatorCount() + 1
			m_oCommands.SetItem(Trim(m_oCommands.GetItem(i)), i)
		Next 
		
		If m_oCommands.ExistValue("retries") Then
			m_lRetries = AccVb_String2Int32(m_oCommands.GetValue("retries"))
		End If
		
		If m_oCommands.ExistValue("timeout") Then
			m_lTimeout = AccVb_String2Int32(m_oCommands.GetValue("timeout"))
		End If
		
		If m_oCommands.GetValue("time") = "now" Then
			m_oCommands.SetValue("time", DAT_GetCurrentTimeInUTC17())
		End If
		
		' Padding the list with ";" on both sides matches "mini" only as a whole item, including
		' the first or last one. An item such as "minimal" does not match.
		If InStr(1, ";" & m_oCommands.sList & ";", ";mini;") Then
			Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
		End If
		
		Dim sVa As String = m_oCommands.GetValue("va")
		Dim sAe As String = m_oCommands.GetValue("ae")
		Dim bServiceAvailable As Boolean = True
		
		' Naming a target host makes the job fail unless that host is found below with the right
		' service.
		If Len(sVa) Then bServiceAvailable = False
		If Len(sAe) Then bServiceAvailable = False
		
		' When both are given, va wins and ae is cleared.
		If Len(sVa) <> 0 And Len(sAe) <> 0 Then
			DisplayInfo(MultiLang_Row(14, "Warnung: Es darf nur entweder 'va' ODER 'ae' angegeben werden") & "!")
			sAe = ""
		End If
		
		Dim iInstance As Integer
		For iInstance = 0 To HostTab.GetHostCount - 1
			If (iInstance > 0) Then
				m_lstVaLine.Add(New ctlVaLine)
				m_lstVaLine(iInstance).Top = m_lstVaLine(0).Top + iInstance * m_lstVaLine(0).Height
				m_lstVaLine(iInstance).Left = m_lstVaLine(0).Left
				m_lstVaLine(iInstance).Width = m_lstVaLine(0).Width
				m_lstVaLine(iInstance).Height = m_lstVaLine(0).Height
				
				'-- set event handler for instance iInstance
				AddHandler m_lstVaLine(iInstance).evTaskAccepted, AddressOf m_lstVaLine_TaskAccepted
				AddHandler m_lstVaLine(iInstance).evTaskFailed, AddressOf m_lstVaLine_TaskFailed
				AddHandler m_lstVaLine(iInstance).evTaskSuccess, AddressOf m_lstVaLine_TaskSuccess
				
				Me.Controls.Add(m_lstVaLine(iInstance))
			End If
			
			' HostTab numbers hosts from 1 while the lines start at 0, hence the +1.
			Dim sHostname As String = HostTab.GetHostName(iInstance + 1)
			' With va or ae set, only the matching host's line is initialised. The other lines are
			' still shown but not initialised.
			If Len(sVa) Then
				If (sHostname = sVa) Then
					If HostTab.IsServiceAvailable(iInstance + 1, "VA") Then
						m_lstVaLine(iInstance).Init(iInstance, m_oCommands)
						bServiceAvailable = True
					End If
				End If
			ElseIf Len(sAe) Then 
				If (sHostname = sAe) Then
					If HostTab.IsServiceAvailable(iInstance + 1, "AE") Then
						m_lstVaLine(iInstance).Init(iInstance, m_oCommands)
						bServiceAvailable = True
					End If
				End If
			Else
				m_lstVaLine(iInstance).Init(iInstance, m_oCommands)
			End If
			
			m_lstVaLine(iInstance).Visible = True
		Next iInstance
		
		DisplayInfo(MultiLang_Row(15, "Auftrag") & ":" & vbCr & "    " & Replace(m_oCommands.sList, ";", vbCr & "    "))
		m_eStat = CISTATE.CISTATE_DISPATCH
		
		If Not bServiceAvailable Then
			' Called directly while the state is still DISPATCH. This resets the linger counter to
			' its full length before the state is set to READY below.
			Timer1_Tick(Timer1, New System.EventArgs())
			If Len(sVa) Then
				DisplayInfo(MultiLang_Row(16, "Auftragsbearbeitung gescheitert") & ": VA '" & sVa & "' " & MultiLang_Row(17, "nicht gefunden") & "!")
			End If
			If Len(sAe) Then
				DisplayInfo(MultiLang_Row(16, "Auftragsbearbeitung gescheitert") & ": AE '" & sAe & "' " & MultiLang_Row(17, "nicht gefunden") & "!")
			End If
			
			m_bAborted = True
			m_eStat = CISTATE.CISTATE_READY
		End If
		
	End Sub
	
	Private m_bFormInitialized As Boolean = False
	Private Sub frmCmdCtrl_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
		
		If Not m_bFormInitialized Then
			Exit Sub
		End If
		
		'-- resize ctlVaLine controls width
		Dim i As Integer
		For i = 0 To m_lstVaLine.Count - 1
			If m_lstVaLine(i) IsNot Nothing Then
				' Keeps equal margins on both sides and never a negative width.
				m_lstVaLine(i).Width = Math.Max(Me.ClientRectangle.Width - 2 * m_lstVaLine(i).Left, 0)
			End If
		Next
		
		'-- resize info box width
		rtbInfo.Width = Math.Max(Me.ClientRectangle.Width - 2 * rtbInfo.Left, 0)
		pbOemLogo.Left = Math.Max(Me.ClientRectangle.Width - pbOemLogo.Width, 0)
		
	End Sub
	
	Private Sub frmCmdCtrl_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
		
		' A user close is cancelled and turned into a normal application shutdown. Once the app is
		' stopping or stopped, the form may close.
		If (AccVb_AppStatus <> APPSTATUS.APPSTATUS_STOPPING) AndAlso (AccVb_AppStatus <> APPSTATUS.APPSTATUS_STOPPED) Then
			e.Cancel = True
			LogMgr.LogMsg(Me, "Auftragsbearbeitung wurde vom Anwender abgebrochen, Programm wird beendet!", cLogMgr.LT_INFO)
			AccVb_Terminate("Programmabbruch durch Anwender")
		End If
		
	End Sub
	
	Private Sub pbOemLogo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles pbOemLogo.Click
		
		ShowHelp("http://www.product.example/KommandoInterpreter.pdf")
		
	End Sub
	
	Private Sub m_lstVaLine_TaskAccepted(ByVal Sender As Object, ByVal e As ctlVaLine.TaskAcceptedEventArgs)
		
		Dim iInstance As Integer = m_lstVaLine.IndexOf(Sender)
		
		' In single-VA mode the first acceptance during DISPATCH wins, and every other line gets
		' CancelTask. Later acceptances are refused through e.bCancel.
		If m_bExecuteAtOnlyOneVA = True Then
			If (m_eStat = CISTATE.CISTATE_DISPATCH) Then
				m_lSelectedInstance = iInstance
				m_eStat = CISTATE.CISTATE_BUSY
				
				'-- Alle anderen Instanzen stoppen
				For i As Integer = 0 To m_lstVaLine.Count - 1
					If (i <> m_lSelectedInstance) Then m_lstVaLine(i).CancelTask()
				Next
				
				DisplayInfo(MultiLang_Row(18, "Auftragsbearbeitung wurde von %0 angenommen!", e.sName))
			Else
				e.bCancel = True
			End If
		Else
			m_eStat = CISTATE.CISTATE_BUSY
		End If
		
	End Sub
	
	Private Sub m_lstVaLine_TaskFailed(ByVal Sender As Object, ByVal e As ctlVaLine.TaskFailedEventArgs)
		
		Dim iInstance As Integer = m_lstVaLine.IndexOf(Sender)
		
		' Before any acceptance a failure counts as the job's once no line can accept any more
		' (rejected, hung up, no workstation, or left out by va/ae).
		If m_eStat = CISTATE.CISTATE_DISPATCH AndAlso m_bExecuteAtOnlyOneVA Then
			Dim bAllFailed As Boolean = True
			For i As Integer = 0 To m_lstVaLine.Count - 1
				If Len(m_lstVaLine(i).tbName.Text) AndAlso m_lstVaLine(i).pbStatus.BackColor <> System.Drawing.Color.Black AndAlso m_lstVaLine(i).pbStatus.BackColor <> System.Drawing.Color.Magenta AndAlso m_lstVaLine(i).pbStatus.BackColor <> System.Drawing.Color.White Then
					bAllFailed = False
					Exit For
				End If
			Next
			If bAllFailed Then
				m_eStat = CISTATE.CISTATE_BUSY
				m_lSelectedInstance = iInstance
			End If
		End If
		
		If m_eStat = CISTATE.CISTATE_BUSY Then
			' Failures of lines other than the owner are ignored once a line owns the job.
			If (iInstance = m_lSelectedInstance) Then
				If m_lRetries > 0 Then
					m_lRetries -= 1
					' Going back to DISPATCH and restarting every line lets any line accept again,
					' not just the one that failed.
					m_eStat = CISTATE.CISTATE_DISPATCH
					m_lSelectedInstance = -1
					
					'-- Starte alle Instanzen neu
					For i As Integer = 0 To m_lstVaLine.Count - 1
						m_lstVaLine(i).RestartTask()
					Next
					
					DisplayInfo(MultiLang_Row(19, "Auftragsbearbeitung an %0 gescheitert: %1", e.sName, e.sCmt))
				Else
					m_bAborted = True
					m_eStat = CISTATE.CISTATE_READY
					
					DisplayInfo(MultiLang_Row(22, "Auftragsbearbeitung wird abgebrochen"))
				End If
			End If
		End If
		
	End Sub
	
	Private Sub m_lstVaLine_TaskSuccess(ByVal Sender As Object, ByVal e As ctlVaLine.TaskSuccessEventArgs)
		
		Dim iInstance As Integer = m_lstVaLine.IndexOf(Sender)
		Dim sName As String = e.sName
		
		'-- jetzt haben wir Erfolg!!!
		DisplayInfo(MultiLang_Row(23, "Auftrag wurde vollständig ausgeführt von") & " " & sName & "!")
		' Lime marks this line as done, and the control-mode check below relies on that colour.
		m_lstVaLine.Item(iInstance).pbStatus.BackColor = System.Drawing.Color.Lime
		
		Dim bFinished As Boolean = True
		If m_bExecuteAtOnlyOneVA = True Then
			For i As Integer = 0 To m_lstVaLine.Count - 1
				If (i <> iInstance) Then
					' In single-VA mode one success finishes the job. The other lines are
					' re-initialised without a command, and bFinished stays True.
					m_lstVaLine(i).Init(i, Nothing)
				End If
			Next
		Else
			For i As Integer = 0 To m_lstVaLine.Count - 1
				' The Lime status colour is the per-line done flag, so "control" is finished only
				' when every line shows it; White lines (no workstation) and lines without a name
				' (left out by va/ae) have nothing to do.
				If Len(m_lstVaLine(i).tbName.Text) AndAlso m_lstVaLine(i).pbStatus.BackColor <> System.Drawing.Color.Lime AndAlso m_lstVaLine(i).pbStatus.BackColor <> System.Drawing.Color.White Then
					bFinished = False
					Exit For
				End If
			Next
		End If
		
		If bFinished Then
			m_eStat = CISTATE.CISTATE_READY
		End If
		
	End Sub
	
	Private Sub Timer1_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer1.Tick
		
		' Static, so the count survives between ticks. Each tick before READY resets it to about
		' 15 seconds' worth of ticks, e.g. 30 ticks at an interval of 500 ms. It is then counted
		' down after READY, so the result stays visible before the program ends.
		Static lTimeOutCnt As Integer = 10
		
		If m_eStat = CISTATE.CISTATE_READY Then
			If lTimeOutCnt > 0 Then
				lTimeOutCnt -= 1
			Else
				If m_bAborted Then
					LogMgr.LogMsg(Me, "Auftragsbearbeitung abgebrochen, Programm beendet sich!", cLogMgr.LT_INFO)
				Else
					LogMgr.LogMsg(Me, "Auftragsbearbeitung abgeschlossen, Programm beendet sich!", cLogMgr.LT_INFO)
				End If
				AccVb_Terminate("Auftragsbearbeitung abgeschlossen")
			End If
		Else
			lTimeOutCnt = 15000 / Timer1.Interval
		End If
		
		If m_lTimeout <> 0 Then
			' m_dSeconds grows only while the job is not READY. With timeout=60 and a 1000 ms
			' interval, the job is aborted on the first tick after the count has passed 60.
			If m_dSeconds > m_lTimeout Then
				If m_eStat <> CISTATE.CISTATE_READY Then
					m_bAborted = True
					m_eStat = CISTATE.CISTATE_READY
					
					DisplayInfo(MultiLang_Row(5, "Zeitüberschreitung bei Auftragsbearbeitung") & "!")
				End If
			End If
		End If
		
		' Only the form caption is visible when minimised, so the elapsed time and result go there
		' instead of into labTitle.
		If (Me.WindowState <> System.Windows.Forms.FormWindowState.Minimized) Then
			Me.Text = " " & AccVb_AppFamily & " " & AccVb_AppComponent & " " & My.Application.Info.Version.ToString()
			If m_eStat = CISTATE.CISTATE_READY Then
				If m_bAborted Then
					labTitle.Text = MultiLang_Row(27, "Auftragsbearbeitung nach %0 s abgebrochen!", Int(m_dSeconds))
				Else
					labTitle.Text = MultiLang_Row(28, "Auftragsbearbeitung nach %0 s erledigt!", Int(m_dSeconds))
				End If
			Else
				m_dSeconds = m_dSeconds + (Timer1.Interval / 1000)
				labTitle.Text = MultiLang_Row(29, "Auftrag steht seit %0 s an!", Int(m_dSeconds))
			End If
		Else
			If m_eStat = CISTATE.CISTATE_READY Then
				If m_bAborted Then
					Me.Text = MultiLang_Row(24, "Auftrag abgebrochen") & "!"
				Else
					Me.Text = MultiLang_Row(25, "Auftrag erledigt") & "!"
				End If
			Else
				m_dSeconds = m_dSeconds + (Timer1.Interval / 1000)
				Me.Text = MultiLang_Row(26, "Auftrag") & " " & Int(m_dSeconds) & "s"
			End If
		End If
		
	End Sub
End Class
