Imports AccVbLib

Friend Class frmLogin
    Inherits AccVbForm

    ''' <summary>
    ''' Number of wrong passwords allowed before the 60-second lockout; ResetAnmeldeversuche and the
    ''' end of a lockout both restore the counter to this value.
    ''' </summary>
    Const RETRIES_FOR_LOGIN As Short = 3
    ''' <summary>
    ''' Remaining password attempts. It starts at 0, so the first wrong password goes straight to
    ''' the lockout unless ResetAnmeldeversuche has run before Login.
    ''' </summary>
    Dim m_iTryCounter As Short = 0
    ''' <summary>
    ''' After a successful Login this holds the user class entries, with unknown "opt=" entries
    ''' already removed; IsOptEnabled(String) looks names up here.
    ''' </summary>
    Dim m_oUsrClass As cStringList
    ''' <summary>
    ''' Option flags filled by f_AddOpt2IdxArray and read by IsOptEnabled(Integer).
    ''' </summary>
    Dim m_abUsrOpts() As Boolean
    ''' <summary>
    ''' The password of the logged-in user, kept after the text box is cleared so that
    ''' ShellWithUserAuthentication can pass it to child processes.
    ''' </summary>
    Dim m_sCurPwd As String = ""


    Friend Sub Init()

        pbOemLogo.Image = AccVb_OemLogo

    End Sub

    Friend Sub SetAppSpecificTexts(sWelcomeSlogan As String, sProductName As String)
        Me.Text = " " & sProductName & " - " & f_ml.GetRow(101, "Benutzer anmelden")
        labWelcome.Text = sWelcomeSlogan
    End Sub

    ''' <summary>
    ''' Returns True only after every check has passed; each failure logs, shows a message box
    ''' unless in silent mode, disposes what it created and returns False, so the dialog stays open
    ''' for another try.
    ''' </summary>
    Friend Function Login() As Boolean
        Dim sFileName As String
        Dim sFileData As String
        Dim sUsrMgrKey As String
        Dim oSec As cSEC
        Dim oLoadedUserAccount As cStringList
        Dim sUserClassFileName As String

        Login = False

        On Error GoTo L0

        If AccVb_AppStatus = APPSTATUS.APPSTATUS_TERMINATING Then
            Exit Function
        End If

        If Len(tbUsername.Text) = 0 Then
            tbPassword.Text = ""
            If Not AccVb_SilentMode Then
                MsgBox(f_ml.GetRow(108, "Sie müssen einen Benutzernamen eingeben!"), , Me.Text)
            End If
            LogMgr.LogMsg(Me, "Login: No user name entered -> show login dialog again!", LOG_WELL_NOTED)
            tbUsername.Focus()
            Exit Function
        End If

        sFileName = f_sBasePath & tbUsername.Text & "\" & tbUsername.Text & ".acc"

        If Not System.IO.File.Exists(sFileName) Then
            tbPassword.Text = ""
            If Not AccVb_SilentMode Then
                MsgBox(f_ml.GetText(110, "Der Benutzername '%0' ist nicht konfiguriert.\rBitte lassen Sie Ihren Benutzernamen von einem System-Betreuer einrichten!", tbUsername.Text), , Me.Text)
            End If
            LogMgr.LogMsg(Me, "Login: Unknown user name '" & tbUsername.Text & "' -> show login dialog again!", LOG_WELL_NOTED)
            tbUsername.Focus()
            Exit Function
        End If

        sUsrMgrKey = f_oRegistration.GetParamValue("usrmgrkey")

        sFileData = AccVb_LoadStringFromFile(sFileName, True, False, False, Nothing, "")

        oSec = New cSEC(sUsrMgrKey)

        ' A failed Decode is treated as a tampered account, and the same message is shown as for a
        ' name mismatch below.
        If Not oSec.Decode(sFileData, False) Then
            If Not AccVb_SilentMode Then
                MsgBox(f_ml.GetText(114, "Die Benutzerdaten in Ihrem Account wurden manipuliert.\rBitte informieren Sie Ihren System-Betreuer!"), , Me.Text)
            End If
            LogMgr.LogMsg(Me, "Login: Checksum error in user account file '" & sFileName & "'", LOG_ERROR)
            cObjectMgr.DisposeObj(oSec)
            Exit Function
        End If

        cObjectMgr.DisposeObj(oSec)

        ' After decoding, the account text is split into CRLF-separated key=value entries; "usr",
        ' "pwd" and "ucl" are read from it.
        oLoadedUserAccount = New cStringList(sFileData, vbCrLf, "=")

        ' The comparison ignores case, so "USER1" typed matches a stored "user1".
        If UCase(oLoadedUserAccount.GetValue("usr", "")) <> UCase(tbUsername.Text) Then
            If Not AccVb_SilentMode Then
                MsgBox(f_ml.GetText(114, "Die Benutzerdaten in Ihrem Account wurden manipuliert.\rBitte informieren Sie Ihren System-Betreuer!"), , Me.Text)
            End If
            LogMgr.LogMsg(Me, "Login: Wrong user name '" & oLoadedUserAccount.GetValue("usr", "") & "' in user account file '" & sFileName & "'", LOG_ERROR)
            cObjectMgr.DisposeObj(oLoadedUserAccount)
            Exit Function
        End If

        ' The text box takes the stored spelling of the name, so the log and f_LoginOk get the
        ' account's own casing.
        tbUsername.Text = oLoadedUserAccount.GetValue("usr", "")

        If oLoadedUserAccount.GetValue("pwd", "") <> tbPassword.Text Then
            'try again
            tbPassword.Text = ""
            LogMgr.LogMsg(Me, "Login failed: User tried to login as '" & tbUsername.Text & "', but password was wrong", LOG_WELL_NOTED)
            ' Starting from 3, wrong passwords leave 2, then 1; the third, with the counter at 1,
            ' starts the lockout.
            If m_iTryCounter > 1 Then
                m_iTryCounter = m_iTryCounter - 1
                If Not AccVb_SilentMode Then
                    MsgBox(f_ml.GetText(120, "Falsches Passwort. Bitte Anmeldung wiederholen!\nSie haben noch %0 Versuche frei.", CStr(m_iTryCounter)), , Me.Text)
                End If
                LogMgr.LogMsg(Me, "Login: Wrong password, " & CStr(m_iTryCounter) & " retries remaining -> show login dialog again!", LOG_WELL_NOTED)
            Else
                LogMgr.LogMsg(Me, "Login: " & CStr(RETRIES_FOR_LOGIN) & " invalid login attepts -> Blocking time has started!", LOG_WELL_NOTED)
                ' The lockout lasts 60 seconds measured with DAT_GetCurrentSecond. Each message
                ' box blocks until it is dismissed, and the remaining time is recomputed for the
                ' next one. In silent mode the loop only pumps messages until the time is up.
                Dim lUntilWhen As Long = DAT_GetCurrentSecond() + 60
                While lUntilWhen > DAT_GetCurrentSecond()
                    If Not AccVb_SilentMode Then
                        MsgBox(f_ml.GetText(125, "Anmeldung: Mehr als 3 Fehlversuche -> SPERRZEIT!\n\nNeuanmeldung erst in %0 Sekunden möglich.", CStr(Int(lUntilWhen - DAT_GetCurrentSecond()))), , Me.Text)
                    End If
                    Application.DoEvents()
                End While
                If Not AccVb_SilentMode Then
                    MsgBox(f_ml.GetText(127, "Die Sperrzeit ist abgelaufen,\nSie können sich nun erneut anmelden!"), , Me.Text)
                End If
                LogMgr.LogMsg(Me, "Login: Blocking time is over", LOG_WELL_NOTED)
                m_iTryCounter = RETRIES_FOR_LOGIN
            End If
            cObjectMgr.DisposeObj(oLoadedUserAccount)
            Exit Function
        End If

        'Password correct -> load userclass:
        m_sCurPwd = tbPassword.Text
        ' Clears the password box so the password is not left on screen once the dialog is hidden.
        tbPassword.Text = ""

        sUserClassFileName = oLoadedUserAccount.GetValue("ucl", "")

        ' An account without an assigned user class cannot log in, even with the right password.
        If Len(sUserClassFileName) = 0 Then
            cObjectMgr.DisposeObj(m_oUsrClass)
            LogMgr.LogMsg(Me, "Login failed: No user class specified for this user!", LOG_ERROR)
            If Not AccVb_SilentMode Then
                MsgBox(f_ml.GetText(135, "Diesem Benutzernamen wurde noch keine Benutzerklasse zugewiesen.\nDaher ist keine Anmeldung möglich.\n\nBitten Sie Ihren System-Betreuer, Ihnen eine Benutzerklasse zuzuweisen!"), , Me.Text)
            End If
            cObjectMgr.DisposeObj(oLoadedUserAccount)
            Exit Function
        End If

        sFileName = f_sBasePath & sUserClassFileName & ".ucl"

        If Not System.IO.File.Exists(sFileName) Then
            cObjectMgr.DisposeObj(m_oUsrClass)
            ' A one-element array, so later index lookups on it have an element to read.
            m_abUsrOpts = New Boolean(0) {}
            LogMgr.LogMsg(Me, "Login failed: Associated user class file '" & sFileName & "' not found!", LOG_ERROR)
            If Not AccVb_SilentMode Then
                MsgBox(f_ml.GetText(133, "Die Benutzerklassendatei") & vbCr & vbCr & _
                       "  " & sFileName & vbCr & vbCr & _
                       f_ml.GetText(134, "wurde manipuliert.\n\nBitte informieren Sie Ihren System-Betreuer!"), , Me.Text)
            End If
            cObjectMgr.DisposeObj(oLoadedUserAccount)
            Exit Function
        End If

        cObjectMgr.DisposeObj(m_oUsrClass)
        m_oUsrClass = New cStringList("", vbCrLf, "=")
        ' The class file is read with the same key that decoded the account file.
        m_oUsrClass.SetKey(sUsrMgrKey)
        m_oUsrClass.Load(sFileName, True, False, Nothing)

        ReDim m_abUsrOpts(0)

        ' The class file must carry its own name under "ucl"; a different value is treated as
        ' tampering.
        If m_oUsrClass.GetValue("ucl", "") <> sUserClassFileName Then
            LogMgr.LogMsg(Me, "Login: User class file '" & sFileName & "' was manipulated: it contains user class name '" & m_oUsrClass.GetValue("ucl", "") & "'", LOG_ERROR)
            If Not AccVb_SilentMode Then
                MsgBox(f_ml.GetText(133, "Die Benutzerklassendatei") & vbCr & vbCr & _
                       "  " & sFileName & vbCr & vbCr & _
                       f_ml.GetText(134, "wurde manipuliert.\n\nBitte informieren Sie Ihren System-Betreuer!"), , Me.Text)
            End If
            cObjectMgr.DisposeObj(m_oUsrClass)
            cObjectMgr.DisposeObj(oLoadedUserAccount)
            Exit Function
        End If

        ' Zero separators means at most one entry, which is treated as an empty class.
        If m_oUsrClass.GetSeparatorCount() <= 0 Then
            cObjectMgr.DisposeObj(m_oUsrClass)
            ReDim m_abUsrOpts(0)
            LogMgr.LogMsg(Me, "Login failed: User class file '" & sFileName & "' was manipulated: it contains no params!", LOG_ERROR)
            If Not AccVb_SilentMode Then
                MsgBox(f_ml.GetText(133, "Die Benutzerklassendatei") & vbCr & vbCr & _
                       "  " & sFileName & vbCr & vbCr & _
                       f_ml.GetText(134, "wurde manipuliert.\n\nBitte informieren Sie Ihren System-Betreuer!"), , Me.Text)
            End If
            cObjectMgr.DisposeObj(oLoadedUserAccount)
            Exit Function
        End If

        'Attention: bottom up!:
        For i32Par As Integer = m_oUsrClass.GetSeparatorCount() + 1 To 1 Step -1
            Dim sItem As String = m_oUsrClass.GetItem(i32Par)
            ' Requiring more than four characters ensures there is a name after "opt=". Mid(sItem,
            ' 5) is 1-based, so "opt=Export" gives "Export".
            If Len(sItem) > 4 Then
                If sItem.Substring(0, 4) = "opt=" Then
                    ' A negative BinarySearch result means the option name is not in
                    ' f_oUsrMgr.Options, so the entry is removed and IsOptEnabled(String) will not
                    ' report it.
                    If f_oUsrMgr.Options.BinarySearch(Mid(sItem, 5)) < 0 Then
                        m_oUsrClass.RemoveItem(i32Par)
                    End If
                End If
            End If
        Next i32Par

        ' A second, forward pass over the surviving entries registers each remaining option in
        ' m_abUsrOpts.
        For i32Par As Integer = 1 To m_oUsrClass.GetSeparatorCount() + 1
            Dim sItem As String = m_oUsrClass.GetItem(i32Par)
            If Len(sItem) > 4 Then
                If sItem.Substring(0, 4) = "opt=" Then
                    f_AddOpt2IdxArray(Mid(sItem, 5), m_abUsrOpts)
                End If
            End If
        Next i32Par

        'Successfully logged in:
        Login = True

        ' The dialog is hidden before f_LoginOk is called.
        Me.Hide()

        LogMgr.LogMsg(Me, "User '" & tbUsername.Text & "' has authenticated successful at this application.", LOG_NOTICE)

        Call f_LoginOk(tbUsername.Text, sUserClassFileName)

        cObjectMgr.DisposeObj(oLoadedUserAccount)

        Exit Function

L0:
        ' If the error happens after Login has already been set to True, Resume Next continues
        ' after the failing statement so the login still completes. Earlier errors return False.
        LogMgr.LogMsg(Me, CStr(Err.Number) & "in frmLogin.Login: " & (Err.Description), LOG_FATAL_ERROR)
        If Login Then
            Resume Next
        End If
        Login = False
        Exit Function

    End Function

    ''' <summary>
    ''' Checks for the exact entry "opt=&lt;name&gt;" in the filtered class list; False before any
    ''' successful login.
    ''' </summary>
    Friend Function IsOptEnabled(ByRef sOptName As String) As Boolean
        If m_oUsrClass Is Nothing Then
            IsOptEnabled = False
        Else
            IsOptEnabled = m_oUsrClass.ExistItem("opt=" & sOptName)
        End If
    End Function

    Friend Function IsOptEnabled(ByVal i32OptIdx As Integer) As Boolean
        IsOptEnabled = f_IsOptEnabled(i32OptIdx, m_abUsrOpts)
    End Function

    ''' <summary>
    ''' Starts another program and passes the current user, password and language as one quoted
    ''' argument, followed by any extra command line.
    ''' </summary>
    Friend Sub ShellWithUserAuthentication(ByVal sApp As String, Optional ByVal sCmdLine As String = "", Optional ByVal aws As Microsoft.VisualBasic.AppWinStyle = AppWinStyle.NormalFocus)

        ' The leading comma joins the extra text directly to the closing quote with no space, so
        ' Windows argument parsing keeps it in the same argument.
        If Len(sCmdLine) Then sCmdLine = "," & sCmdLine

        ' user and password quoted (a quote in them escaped), so that they stay in the one argument the child reads
        Shell(sApp & " """ & System.Text.RegularExpressions.Regex.Replace("usr=" & tbUsername.Text & ",pwd=" & m_sCurPwd, "(\\*)""", "$1$1\""") & ",lang=" & AccVb_LanguageSpecifier.ToString & """" & sCmdLine, aws)

    End Sub

    ''' <summary>
    ''' Keeps m_sCurPwd in step with a password change, so programs started later receive the new
    ''' password.
    ''' </summary>
    Friend Sub PwdChanged(ByVal sNewPwd As String)
        m_sCurPwd = sNewPwd
    End Sub

    ''' <summary>
    ''' Logs the session out of this form and restores the full number of password attempts; calling
    ''' it before Login makes the retry count work.
    ''' </summary>
    Friend Sub ResetAnmeldeversuche()
        cObjectMgr.DisposeObj(m_oUsrClass)
        ReDim m_abUsrOpts(0)
        m_sCurPwd = ""
        tbUsername.Text = ""
        tbPassword.Text = ""
        m_iTryCounter = RETRIES_FOR_LOGIN
    End Sub

    ''' <summary>
    ''' Rebuilds the title and welcome text from the current language. This overwrites what
    ''' SetAppSpecificTexts set, so whichever runs last decides the text.
    ''' </summary>
    Private Sub frmLogin_evLanguage() Handles MyBase.evLanguage
        f_ml.Translate(Controls, ToolTip1)
        Me.Text = " " & AccVb_AppFamily & " " & AccVb_AppComponent & " - " & f_ml.GetRow(101, "Benutzer anmelden")
        labWelcome.Text = f_ml.GetText(3, "Herzlich willkommen bei") & vbCrLf & AccVb_AppFamily & _
            If(AccVb_AppComponent <> "", " - " & AccVb_AppComponent, "")
    End Sub

    Private Sub frmLogin_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        tbUsername.Focus()
    End Sub

    Private Sub frmLogin_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Dim hDC As IntPtr = Win32.GetDC(Me.Handle)
        Win32.ReleaseDC(Me.Handle, hDC)
    End Sub

    Private Sub frmLogin_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed

        LogMgr.LogMsg(Me, "Login.frmLogin_FormClosed", LOG_DEBUG)

        ' Closing the window ends the application, except when termination is already under way.
        If Not AccVb_AppStatus = APPSTATUS.APPSTATUS_TERMINATING Then
            AccVb_Terminate("Close Button in Login Dialog")
        End If

    End Sub

    Private Sub frmLogin_evDispose(bDisposing As Boolean) Handles MyBase.evDispose
        cObjectMgr.DisposeObj(m_oUsrClass)
    End Sub

    ''' <summary>
    ''' Both text boxes share MyKeyDown, so F1 help works from either field.
    ''' </summary>
    Private Sub tbPassword_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tbPassword.KeyDown
        MyKeyDown(e.KeyCode)
    End Sub

    Private Sub tbUsername_KeyDown(ByVal eventSender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tbUsername.KeyDown
        MyKeyDown(e.KeyCode)
    End Sub

    Private Sub ctlLanguageSelector1_evMouseUp() Handles ctlLanguageSelector1.evMouseUp
        Try

            tbUsername.Focus()

        Catch ex As Exception

            LogMgr.LogMsg(Me, "frmLogin.CtlLanguageSelector1_evMouseUp: " + ex.Message, LogMsgType.LOG_DEV_ERROR)

        End Try
    End Sub

    Private Sub cbCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbCancel.Click
        AccVb_AnnounceUserAction()
        LogMgr.LogMsg(Me, "Login cancelled", LOG_NOTICE)
        ' As with closing the window, the terminate call is skipped when the application is
        ' already terminating.
        If Not AccVb_AppStatus = APPSTATUS.APPSTATUS_TERMINATING Then
            AccVb_Terminate("Cancel Button in Login Dialog")
        End If
    End Sub

    Private Sub cbOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbOK.Click
        AccVb_AnnounceUserAction()
        LogMgr.LogMsg(Me, "User tries to login as '" & tbUsername.Text & "'.", LOG_NOTICE)
        Call Login()
    End Sub

    Private Sub MyKeyDown(ByVal KeyCode As System.Windows.Forms.Keys)

        ' Only F1 is handled here; any other key falls through to the control's default handling.
        If KeyCode = Keys.F1 Then
            If Not AccVb_SilentMode Then
                MsgBox(f_ml.GetText(106, "Um sich anzumelden, geben Sie bitte Ihren Benutzernamen und das zugehörige Passwort ein.\rKlicken Sie anschließend auf die Schaltfläche 'Anmelden' oder drücken Sie einfach die Taste 'Enter'.\r\rFalls Sie keinen Benutzernamen haben oder ihr Passwort vergessen haben, wenden Sie sich bitte an den System-Betreuer.\rMit der Schaltfläche 'Beenden' oder mit der Taste 'Esc' können Sie das Programm beenden."), , MyBase.Text & " - " & f_ml.GetRow(107, "Hilfe"))
            End If
        End If

    End Sub


End Class 'frmLogin
