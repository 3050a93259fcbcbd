Imports AccVbLib

Imports System
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.ComponentModel
Imports AccVbLib.DateAndTimeLib
Imports AccVbLib.AccVbLib

Public Class SmtpConfigForm
    Inherits AccVbForm


    ''' <summary>
    ''' Port 25 (no TLS) and 587 (STARTTLS) are the values chbSmtpTLS_MouseUp writes into the port
    ''' field when the TLS box is clicked.
    ''' </summary>
    Private Const cnstNoTlsPort As Integer = 25
    Private Const cnstTlsPort As Integer = 465
    Private Const cnstStartTlsPort As Integer = 587
    ''' <summary>
    ''' Upper bound on the status log text, passed to AppendLineLimitScroll each time
    ''' DisplayNewStatus appends a line.
    ''' </summary>
    Private Const cnstMaxLenRtb As Integer = 10000

    ''' <summary>
    ''' Declared WithEvents so SendCompleted reaches m_oSmtp_evSendCompleted; the timer handler
    ''' swaps in the client of each dequeued task, so the handler always follows the client of the
    ''' send currently in flight.
    ''' </summary>
    Private WithEvents m_oSmtp As SmtpClient
    ''' <summary>
    ''' Used both as the kind of each queued task and as the form-wide state; Idle means no send is
    ''' in flight.
    ''' </summary>
    Private Enum eSMTPMODE
        SMTPMODE_CheckServer
        SMTPMODE_SendEmail
        SMTPMODE_Idle
    End Enum

    ''' <summary>
    ''' Gates the whole pipeline: the timer dequeues only while Idle, SendEmail refuses new mail
    ''' unless Idle, and completion, EmailError with bJobEnds and StopEmail put it back to Idle.
    ''' </summary>
    Private m_smtpmode As eSMTPMODE = eSMTPMODE.SMTPMODE_Idle

    ''' <summary>
    ''' Bundles a message with an SmtpClient built from the form fields at the moment of queuing,
    ''' plus its mode, so editing server, port or credentials later does not change mails already
    ''' waiting.
    ''' </summary>
    Private Class cEmailTask
        Private ReadOnly m_oMailMessage As MailMessage
        Private ReadOnly m_oSmtpClient As SmtpClient
        Private ReadOnly m_SmtpMode As eSMTPMODE

        Public Sub New(oMailMessage As MailMessage, oSmtpClient As SmtpClient, ByRef SmtpMode As eSMTPMODE)
            m_oMailMessage = oMailMessage
            m_oSmtpClient = oSmtpClient
            m_SmtpMode = SmtpMode
        End Sub

        Public ReadOnly Property oMailMessage As MailMessage
            Get
                Return m_oMailMessage
            End Get
        End Property

        Public ReadOnly Property oSmtpClient As SmtpClient
            Get
                Return m_oSmtpClient
            End Get
        End Property

        Public ReadOnly Property SmtpMode As eSMTPMODE
            Get
                Return m_SmtpMode
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Tasks waiting for the timer; each task is removed only by the timer handler or by StopEmail,
    ''' which clears them all.
    ''' </summary>
    Private ReadOnly m_qEmailTasks As New Queue(Of cEmailTask)
    ''' <summary>
    ''' Largest queue length seen in the current batch, the total for the progress bar; with 3
    ''' queued and 1 dequeued, progress shows 3 - 2 = 1 of 3. Reset to 0 when the batch ends or is
    ''' stopped.
    ''' </summary>
    Private m_iMaxQueueLen As Integer = 0

    Private m_sStatus As String = ""
    Private m_sRemoteCertificateInfo As String = Nothing
    ''' <summary>
    ''' Start of the send in flight; Date.MinValue means none, and the timer watchdog ignores it
    ''' then.
    ''' </summary>
    Private m_dtLastJobStartTime As Date = Date.MinValue

    Public Event evEmailSent()
    Public Event evAllEmailsSent()
    Public Event evEmailCanceled(sErrMessage As String)
    Public Event evError(sErrMessage As String)

    ''' <summary>
    ''' The 500 ms timer subscription drives SmtpConfigForm_evTimer, which is where queued mails are
    ''' actually started.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AccVbLib.TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TIMER_500MS, frmTimerMgr.eTimerEventsDependingOnAppStatus.Always)
    End Sub

    ''' <summary>
    ''' Fills an empty sender or receiver from the form fields and builds the MailMessage; a
    ''' malformed address throws in the constructor or in CC/Bcc Add and is reported with bJobEnds
    ''' False, so a send already running keeps its state.
    ''' </summary>
    Public Function SendEmail(sEmailSubject As String, sEmailContent As String, Optional sEmailFrom As String = "", Optional sEmailTo As String = "", Optional sEmailCc As String = "", Optional sEmailBcc As String = "", Optional bCheckServerViaTestmail As Boolean = False) As Boolean
        If Len(sEmailFrom) = 0 Then
            sEmailFrom = tbEmailFrom.Text
        End If
        If Len(sEmailTo) = 0 Then
            sEmailTo = tbEmailTo.Text
        End If

        If bCheckServerViaTestmail Then
            cbCheckServer.BackColor = Color.Yellow
            cbSendEmail.BackColor = SystemColors.ButtonFace
        Else
            cbCheckServer.BackColor = SystemColors.ButtonFace
            cbSendEmail.BackColor = Color.Yellow
        End If

        Dim oMailMessage As MailMessage
        Try
            oMailMessage = New MailMessage(sEmailFrom, sEmailTo, sEmailSubject, sEmailContent)
            If Len(sEmailCc) <> 0 Then
                oMailMessage.CC.Add(sEmailCc)
            End If
            If Len(sEmailBcc) <> 0 Then
                oMailMessage.Bcc.Add(sEmailBcc)
            End If
        Catch ex As Exception
            EmailError(ex.Message, bCheckServerViaTestmail, False)
            Return False
        End Try

        Return SendEmail(oMailMessage, bCheckServerViaTestmail)
    End Function

    ''' <summary>
    ''' Only validates and queues; True means the mail was queued, not sent. Delivery is reported
    ''' later through evEmailSent, evError or evEmailCanceled.
    ''' </summary>
    Public Function SendEmail(MailMessage As MailMessage, Optional bCheckServerViaTestmail As Boolean = False) As Boolean
        DisplayNewStatus("Send email with subject '" & MailMessage.Subject & "' to " & MailMessage.To.ToString & " is pending...")

        If chbEnable.Checked = False Then
            EmailError("Couldn't send email '" & MailMessage.Subject & "' to " & MailMessage.To.ToString & " because it is not enabled", bCheckServerViaTestmail, False)
            Return False
        End If

        If m_smtpmode <> eSMTPMODE.SMTPMODE_Idle Then
            EmailError("Couldn't send email '" & MailMessage.Subject & "' to " & MailMessage.To.ToString & " because SMTP connection is busy", bCheckServerViaTestmail, False)
            Return False
        End If

        Dim iSmtpMode As eSMTPMODE = eSMTPMODE.SMTPMODE_SendEmail
        ' A server check may be queued with an empty subject or body; defaults are filled in so
        ' the test mail always has content.
        If bCheckServerViaTestmail Then
            iSmtpMode = eSMTPMODE.SMTPMODE_CheckServer

            If Len(MailMessage.Subject) = 0 Then
                MailMessage.Subject = "Check SMTP server from " & Application.ProductName
            End If
            If Len(MailMessage.Body) = 0 Then
                MailMessage.Body = "Acc Test Mail"
            End If
        End If

        If MailMessage.To.Count = 0 Then
            EmailError("Couldn't send email '" & MailMessage.Subject & "' to " & MailMessage.To.ToString & " because address of email receiver was not specified", bCheckServerViaTestmail)
            Return False
        End If

        If MailMessage.From.Address.Length = 0 Then
            EmailError("Couldn't send email '" & MailMessage.Subject & "' to " & MailMessage.To.ToString & " because address of email sender was not specified", bCheckServerViaTestmail)
            Return False
        End If

        Try
            ' The client gets the server, port, credentials and TLS flag as they are now; a
            ' non-numeric or unreachable server only fails later, in SendAsync or its completion.
            Dim oSmtpClient As New SmtpClient(tbSmtpServer.Text, Convert.ToInt32(NudSmtpPort.Value)) With {
                .UseDefaultCredentials = False,
                .Credentials = New NetworkCredential(tbSmtpUsr.Text, tbSmtpPwd.Text),
                .EnableSsl = chbSmtpTLS.Checked,
                .Port = Convert.ToInt32(NudSmtpPort.Value)
            }

            Dim oEmailTask As New cEmailTask(MailMessage, oSmtpClient, iSmtpMode)
            m_qEmailTasks.Enqueue(oEmailTask)

            ' Updates the batch total before drawing progress, so a newly queued mail enlarges the
            ' bar's range instead of exceeding it.
            m_iMaxQueueLen = Math.Max(m_iMaxQueueLen, m_qEmailTasks.Count)
            labOpenTasks.Text = LanguageText.GetText(172, "Bitte warten Sie, bis %0 Mails gesendet wurden", m_qEmailTasks.Count)
            progress.Progress(m_iMaxQueueLen - m_qEmailTasks.Count, m_iMaxQueueLen)

        Catch ex As Exception
            EmailError("Couldn't send email '" & MailMessage.Subject & "' to " & MailMessage.To.ToString & " because " & AccVb_ToString(ex, False), bCheckServerViaTestmail)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' True while mails wait in the queue or one is in flight, i.e. until the batch fully drains.
    ''' </summary>
    Public ReadOnly Property IsBusy() As Boolean
        Get
            Return Not m_qEmailTasks.Count = 0 OrElse Not (m_smtpmode = eSMTPMODE.SMTPMODE_Idle)
        End Get
    End Property

    Public ReadOnly Property Status() As String
        Get
            Return m_sStatus
        End Get
    End Property

    ''' <summary>
    ''' Central failure path: shows and logs the text, colors the button of the affected mode red,
    ''' and raises evError only for real mails, never for server checks.
    ''' </summary>
    Public Sub EmailError(ByRef sErr As String, Optional bCheckServerViaTestmail As Boolean = False, Optional bJobEnds As Boolean = True)
        DisplayNewStatus(sErr)
        AccVbLib.LogMgr.LogMsg(Me, "ClntSmtp.EmailError: " & sErr, frmLogMgr.ucrLogMgr.eLogMsgType.Errors)

        If bCheckServerViaTestmail = True Then
            cbCheckServer.BackColor = Color.Red
        Else
            cbSendEmail.BackColor = Color.Red
            RaiseEvent evError(sErr)
        End If

        ' a mail refused before it was queued leaves the one being sent
        If bJobEnds Then
            m_dtLastJobStartTime = Date.MinValue
            m_smtpmode = eSMTPMODE.SMTPMODE_Idle
        End If
    End Sub

    ''' <summary>
    ''' Drops all waiting tasks and resets the progress display; only when a client exists does it
    ''' report the stop, cancel the pending send, dispose the client and return to Idle.
    ''' </summary>
    Public Sub StopEmail()
        m_qEmailTasks.Clear()
        m_iMaxQueueLen = 0
        labOpenTasks.Text = ""
        progress.Progress(-1, 1)

        If Not m_oSmtp Is Nothing Then
            DisplayNewStatus("Sending of email was stopped")
            AccVbLib.LogMgr.LogMsg(Me, "ClntSmtp.StopEmail: Sending of email was stopped", frmLogMgr.ucrLogMgr.eLogMsgType.Errors)

            If m_smtpmode = eSMTPMODE.SMTPMODE_CheckServer Then
                cbCheckServer.BackColor = Color.White
            Else
                cbSendEmail.BackColor = Color.White
                RaiseEvent evEmailCanceled("Sending of email was stopped")
            End If

            m_oSmtp.SendAsyncCancel()
            cObjectMgr.DisposeObj(m_oSmtp)
            m_dtLastJobStartTime = Date.MinValue
            m_smtpmode = eSMTPMODE.SMTPMODE_Idle
        End If
    End Sub

    ''' <summary>
    ''' Each tick first runs a watchdog: a send running longer than 180000 ms (3 minutes) is
    ''' abandoned via StopEmail. Otherwise, while Idle, exactly one task is dequeued and started per
    ''' tick.
    ''' </summary>
    Private Sub SmtpConfigForm_evTimer(eTimerType As frmTimerMgr.TIMER_TYPE, dblTimerValue As Double) Handles Me.evTimer
        If Not m_dtLastJobStartTime = Date.MinValue Then
            Dim lDiffMs As Long = DAT_DiffMsDateTime(Now, m_dtLastJobStartTime)
            If lDiffMs > 180000 Then
                AccVbLib.LogMgr.LogMsg(Me, Me.GetType().Name & " Reset cause timeout after " & lDiffMs & " seconds in status " & m_smtpmode.ToString & ", " & m_qEmailTasks.Count + 1 & " EmailTasks were cancelled" & If(m_oSmtp Is Nothing, "", ", SMTP Host " & m_oSmtp.Host.ToString), frmLogMgr.ucrLogMgr.eLogMsgType.Warnings)
                StopEmail()
                Exit Sub
            End If
        End If

        ' Count is used as a Boolean here, so any non-zero queue length starts a task.
        If m_smtpmode = eSMTPMODE.SMTPMODE_Idle AndAlso m_qEmailTasks.Count Then
            ' The start time is set before the send begins, so the watchdog also covers a
            ' SendAsync that never completes.
            m_dtLastJobStartTime = Now()
            Dim oEmailTask As cEmailTask = m_qEmailTasks.Dequeue()

            If oEmailTask.SmtpMode = eSMTPMODE.SMTPMODE_CheckServer Then
                cbCheckServer.BackColor = Color.Yellow
                cbSendEmail.BackColor = SystemColors.ButtonFace
            End If
            If oEmailTask.SmtpMode = eSMTPMODE.SMTPMODE_SendEmail Then
                cbCheckServer.BackColor = SystemColors.ButtonFace
                cbSendEmail.BackColor = Color.Yellow
            End If

            ' Assigning the task's client to the WithEvents field is what connects its
            ' SendCompleted to the completion handler below.
            m_oSmtp = oEmailTask.oSmtpClient
            m_smtpmode = oEmailTask.SmtpMode

            DisplayNewStatus("Send email with subject '" & oEmailTask.oMailMessage.Subject & "' to " & oEmailTask.oMailMessage.To.ToString & " in progress...")

            ' ServicePointManager settings are process-wide; the protocol selection is applied
            ' only before TLS sends.
            If oEmailTask.oSmtpClient.EnableSsl = True Then
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolTypeSelector.GetSelectedSecurityProtcolType()
            End If

            ' The certificate callback is also process-wide and is set anew for every task, so the
            ' checkbox state at dequeue time decides it.
            If chbAcceptAllServerCertificates.Checked Then
                System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf RemoteCertificateValidationCallback
            Else
                System.Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
            End If

            Try
                ' The mode is passed as UserState so the completion handler can tell a server
                ' check from a real mail.
                m_oSmtp.SendAsync(oEmailTask.oMailMessage, oEmailTask.SmtpMode)
                labOpenTasks.Text = LanguageText.GetText(172, "Bitte warten Sie, bis %0 Mails gesendet wurden", m_qEmailTasks.Count)
                progress.Progress(m_iMaxQueueLen - m_qEmailTasks.Count, m_iMaxQueueLen)
            Catch ex As Exception
                ' A synchronous throw from SendAsync ends the job through EmailError, returning to
                ' Idle so the next tick can start the following task.
                EmailError(AccVb_ToString(ex, False), m_smtpmode = eSMTPMODE.SMTPMODE_CheckServer)
            End Try
        End If
    End Sub

    Private Function RemoteCertificateValidationCallback(sender As Object, certificate As Security.Cryptography.X509Certificates.X509Certificate, chain As Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
        ' Keeps the text of the last presented server certificate.
        m_sRemoteCertificateInfo = certificate.ToString
        ' the callback is process-wide: other connections keep the check, only a mail of this form being sent is accepted
        Return sslPolicyErrors = Net.Security.SslPolicyErrors.None OrElse m_smtpmode <> eSMTPMODE.SMTPMODE_Idle
    End Function

    ''' <summary>
    ''' Runs once per finished, failed or cancelled send: disposes the client, reports an error if
    ''' there is one, otherwise colors the button green and raises evEmailSent for real mails only.
    ''' </summary>
    Private Sub m_oSmtp_evSendCompleted(sender As Object, e As AsyncCompletedEventArgs) Handles m_oSmtp.SendCompleted
        Dim SmtpMode As eSMTPMODE = CType(e.UserState, eSMTPMODE)
        cObjectMgr.DisposeObj(m_oSmtp)
        If Not e.Error Is Nothing Then
            Dim sErrMsg As String = AccVbLib.AccVbLib.AccVb_ToString(e.Error, False)
            EmailError("Couldn't send email because " & sErrMsg, m_smtpmode = eSMTPMODE.SMTPMODE_CheckServer)
            Exit Sub
        End If

        If SmtpMode = eSMTPMODE.SMTPMODE_CheckServer Then
            cbCheckServer.BackColor = Color.Lime
            DisplayNewStatus("Test E-Mail sent OK!")
        Else
            cbSendEmail.BackColor = Color.Lime
            DisplayNewStatus("E-Mail sent OK!")
            RaiseEvent evEmailSent()
        End If

        ' Back to Idle clears the watchdog and lets the next timer tick dequeue the following
        ' task.
        m_dtLastJobStartTime = Date.MinValue
        m_smtpmode = eSMTPMODE.SMTPMODE_Idle

        ' As above, a non-zero count counts as True; the batch continues and only the progress is
        ' refreshed.
        If m_qEmailTasks.Count Then
            labOpenTasks.Text = LanguageText.GetText(172, "Bitte warten Sie, bis %0 Mails gesendet wurden", m_qEmailTasks.Count)
            progress.Progress(m_iMaxQueueLen - m_qEmailTasks.Count, m_iMaxQueueLen)
        Else
            ' m_iMaxQueueLen is non-zero only while a batch is active, so evAllEmailsSent is
            ' raised once per batch, and is skipped after StopEmail has already reset it.
            If Not m_iMaxQueueLen = 0 Then
                labOpenTasks.Text = ""
                m_iMaxQueueLen = 0
                progress.Progress(-1, 1)
                RaiseEvent evAllEmailsSent()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds all captions from the language table; each call pairs a text id with a German
    ''' default text.
    ''' </summary>
    Private Sub Me_evLanguage() Handles Me.evLanguage
        Text = " " & AccVbLib.AccVb_AppFamily & " " & AccVbLib.AccVb_AppComponent & " - " & LanguageText.GetRow(161, "Konfiguration SMTP-Client")
        labSmtpServer.Text = LanguageText.GetRow(164, "Adresse des SMTP-Servers:")
        labSmtpPort.Text = LanguageText.GetRow(166, "Port:")
        labSmtpUsr.Text = LanguageText.GetRow(167, "SMTP Benutzername:")
        labSmtpPwd.Text = LanguageText.GetRow(168, "SMTP Passwort:")
        labEmailTo.Text = LanguageText.GetRow(162, "E-Mail-Adresse des Empfängers:")
        labEmailFrom.Text = LanguageText.GetRow(163, "E-Mail-Adresse des Absenders:")
        chbSmtpTLS.Text = LanguageText.GetRow(165, "SSL/TLS")
        chbAcceptAllServerCertificates.Text = LanguageText.GetRow(173, "Akzeptiere alle Server-Zertifikate")
        chbEnable.Text = LanguageText.GetRow(171, "Senden freigeben")
        cbCheckServer.Text = LanguageText.GetRow(169, "Verbindung zum Server prüfen")
        cbSendEmail.Text = LanguageText.GetRow(170, "E-Mail senden")
    End Sub

    ''' <summary>
    ''' Queues a server check: a test mail to the form's own receiver and sender, reported by button
    ''' color rather than by evEmailSent or evError.
    ''' </summary>
    Private Sub cbCheckServer_Click(eventSender As Object, eventArgs As EventArgs) Handles cbCheckServer.Click
        cbCheckServer.BackColor = Color.Yellow
        SendEmail("Acc Test Mail", "Acc Test Mail", , , , , True)
    End Sub

    ''' <summary>
    ''' Handled on MouseUp, after the click has toggled Checked, so the port follows the new state:
    ''' checked gives 587, unchecked gives 25.
    ''' </summary>
    Private Sub chbSmtpTLS_MouseUp(sender As Object, e As MouseEventArgs) Handles chbSmtpTLS.MouseUp
        If chbSmtpTLS.Checked Then
            NudSmtpPort.Value = cnstStartTlsPort
        Else
            NudSmtpPort.Value = cnstNoTlsPort
        End If
    End Sub

    ''' <summary>
    ''' Shared by both address boxes; the sender argument selects which box is marked.
    ''' </summary>
    Private Sub tbEmailAddress_TextChanged(sender As Object, e As EventArgs) Handles tbEmailFrom.TextChanged, tbEmailTo.TextChanged
        AccVb_HighlightTextBoxDependingOnSyntaxErrorsInMailAddress(sender)
    End Sub

    ''' <summary>
    ''' Keeps the latest message for the Status property and appends it with a time stamp to the
    ''' capped log; milliseconds are appended unpadded, so 5 ms shows as ".5".
    ''' </summary>
    Private Sub DisplayNewStatus(sMsg As String)
        m_sStatus = sMsg

        Dim dtNow As Date = Now
        rtb.AppendLineLimitScroll(dtNow.ToLongTimeString & "." & dtNow.Millisecond & " " & sMsg, vbCrLf, cnstMaxLenRtb)
    End Sub
End Class
