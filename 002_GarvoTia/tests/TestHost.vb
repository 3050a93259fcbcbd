' The host's part for the tests: starts AccVbLib and GarvoTia once per process as a program does, sets up
' accounts in the user manager, answers message windows. No licence key is made: the jobs behind the
' licence check get the parameters of an accepted key put in place by SetLicence. GarvoTia's own members, which
' a host does not see (Friend), are reached by reflection (Garvo, Member).
Imports System.Reflection
Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports GarvoTia

Friend Module TestHost

    Friend Const USRMGRKEY As String = "usrmgr-test-key"

    Friend m_sDir As String = ""        ' working folder of the host: lc1.dll, registration.log, request file
    Friend m_sUsrData As String = ""    ' user folder given to LAUM_Init

    Friend Class cRegCheck
        Friend sRequest As String = ""
        Friend sClipboard As String = ""
        Friend lsMsgs As List(Of String)
        Friend iShown As Integer = 0                ' showings of the dialog
        Friend bClosedByItself As Boolean = False   ' see ClosesByItself
        Friend bRegistrationOk As Boolean = False
    End Class
    Private m_oRegCheck As cRegCheck
    Private m_bRegistrationOk As Boolean = False

    Private Class StopHostException
        Inherits Exception
    End Class

    Private Const ANY_MEMBER As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static Or
                                                BindingFlags.InvokeMethod Or BindingFlags.GetField Or BindingFlags.GetProperty

    ''' <summary>
    ''' Field, property or method sName of o (a Type: its shared one), called with aoArgs; ByRef arguments come back in aoArgs.
    ''' </summary>
    Friend Function Member(ByVal o As Object, ByVal sName As String, ByVal ParamArray aoArgs() As Object) As Object
        Dim t As Type = If(TypeOf o Is Type, DirectCast(o, Type), o.GetType())
        Return t.InvokeMember(sName, ANY_MEMBER, Nothing, If(TypeOf o Is Type, Nothing, o), aoArgs)
    End Function

    ''' <summary>
    ''' Member sName of the module GarvoTia (f_oLogin, f_RegistrationOK, ...).
    ''' </summary>
    Friend Function Garvo(ByVal sName As String, ByVal ParamArray aoArgs() As Object) As Object
        Return Member(GetType(Global.GarvoTia.GarvoTia), sName, aoArgs)
    End Function

    ''' <summary>
    ''' Starts library and GarvoTia (on the UI thread) as a host does; an options language file names the options
    ''' #1# to #3#. The runner's arguments are no host command line: it starts empty.
    ''' </summary>
    Friend Sub Start()
        If Len(m_sUsrData) Then Exit Sub
        m_sDir = IO.Path.Combine(IO.Path.GetTempPath(), "GarvoTia.Tests." & Process.GetCurrentProcess().Id) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(m_sDir & "UsrData")
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "lc1.dll"), m_sDir & "lc1.dll", True)
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() IO.Directory.Delete(m_sDir, True)
        AccVb_Init("GarvoTia.Tests", "", "de-DE", False, ",", Nothing)
        AccVb_SilentMode = True
        AccVb_CmdLineArgs.sList = ""
        AccVb_BasePathLanguageFiles = m_sDir
        IO.File.WriteAllText(m_sDir & AccVb_AppFamily & ".001." & AccVb_Language & ".opt.lang", "1=Drucken" & vbLf & "2=Exportieren" & vbLf & "3=Löschen" & vbLf)
        AccVb_AppIsRunning()
        InDir(Sub()
                  LAUM_CheckInterfaceVersion("GarvoTia.Tests", 10)
                  LAUM_Init(m_sDir & "UsrData", "<TEST_APP_KEY>")
              End Sub)
        m_sUsrData = m_sDir & "UsrData" & IO.Path.DirectorySeparatorChar
    End Sub

    ''' <summary>
    ''' Runs a in the host's working folder (cDongle, the registration log and the request file use the current one).
    ''' </summary>
    Friend Sub InDir(ByVal a As Action)
        Dim sOld As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = m_sDir
        Try
            a()
        Finally
            Environment.CurrentDirectory = sOld
        End Try
    End Sub

    ''' <summary>
    ''' Puts in place what CheckLicKey leaves after accepting a key with the licence options asOpts ("#n#"), then
    ''' goes on as an accepted key does: f_RegistrationOK (option list of the user manager, evRegistrationOk) and
    ''' the registration info.
    ''' </summary>
    Friend Sub SetLicence(ByVal ParamArray asOpts() As String)
        Dim sOpts As String = String.Join(vbCrLf, asOpts.Select(Function(s) "opt=" & s))
        Dim aoArgs() As Object = {"", New Boolean(0) {}}
        Dim frm As Form = Garvo("f_oRegistration")
        Member(frm, "LicenceKey").sList = "application=" & AccVb_AppFamily & vbCrLf & "keyversion=001" & vbCrLf & "supportid=SID_test" & vbCrLf &
                                          "usrmgrkey=" & USRMGRKEY & vbCrLf & "expiration=NO" & vbCrLf & sOpts & vbCrLf
        Member(frm, "Options").sList = sOpts
        For Each s As String In asOpts
            aoArgs(0) = s
            Garvo("f_AddOpt2IdxArray", aoArgs)
        Next
        frm.GetType().GetField("m_abLicOpts", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(frm, aoArgs(1))
        Garvo("f_RegistrationOK")
        Member(Garvo("f_oRegInfo"), "RegInfoUpdate")
    End Sub

    ''' <summary>
    ''' Sets up an account as an administrator does in the user manager: new account, new class with the options
    ''' asOpts checked, password; then closes the user manager.
    ''' </summary>
    Friend Sub AddUser(ByVal sUsr As String, ByVal sPwd As String, ByVal sClass As String, ByVal ParamArray asOpts() As String)
        Dim frm As Form = Garvo("f_oUsrMgr")
        Dim clbOptions As CheckedListBox = Member(frm, "clbOptions")
        LAUM_ShowUsrMgr()
        Member(frm, "tbNewUsrAccount").Text = sUsr
        Member(frm, "cbAddUsrAccount").PerformClick()
        For i As Integer = 0 To clbOptions.Items.Count - 1
            clbOptions.SetItemChecked(i, asOpts.Contains(DirectCast(clbOptions.Items(i), cTextWithIdx).sIdx))
        Next
        Member(frm, "tbNewUsrClass").Text = sClass
        Member(frm, "cbAddUsrClass").PerformClick()
        Member(frm, "tbNewPwd").Text = sPwd
        Member(frm, "cbNewPwd").PerformClick()
        Member(frm, "cbQuit").PerformClick()
        frm.Hide()
    End Sub

    ''' <summary>
    ''' Logs in through the login form's own check (frmLogin.Login), as its Login button does.
    ''' </summary>
    Friend Function Login(ByVal sUsr As String, ByVal sPwd As String) As Boolean
        Dim frm As Form = Garvo("f_oLogin")
        Member(frm, "ResetAnmeldeversuche")
        Member(frm, "tbUsername").Text = sUsr
        Member(frm, "tbPassword").Text = sPwd
        Return Member(frm, "Login")
    End Function

    ''' <summary>
    ''' The logged-in user changes their password in the password dialog (LAUM_ChangePwd, Apply); returns the texts
    ''' of the messages shown.
    ''' </summary>
    Friend Function ChangePwd(ByVal sOld As String, ByVal sNew As String, ByVal sRpt As String) As String
        Dim frm As Form = Garvo("f_oChaPwd")
        LAUM_ChangePwd()
        ' activation comes from the window manager; none runs in Xvfb
        GetType(Form).GetMethod("OnActivated", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {EventArgs.Empty})
        Member(frm, "tbPwdOld").Text = sOld
        Member(frm, "tbPwdNew").Text = sNew
        Member(frm, "tbPwdRpt").Text = sRpt
        Return String.Join("|", Answering(DialogResult.OK, Sub() Member(frm, "cbApply").PerformClick()))
    End Function

    ''' <summary>
    ''' Starts a child program logged in (LAUM_ShellWithUserAuthentication with sCmdLine); returns the arguments it
    ''' got, one a line.
    ''' </summary>
    Friend Function ChildArgs(ByVal sCmdLine As String) As String
        Dim sScript As String = m_sDir & "child.sh"
        IO.File.WriteAllText(sScript, "#!/bin/sh" & vbLf & "printf '%s\n' ""$@"" > """ & m_sDir & "child.args""" & vbLf)
        IO.File.Delete(m_sDir & "child.args")
        Process.Start("chmod", "+x " & sScript).WaitForExit()
        LAUM_ShellWithUserAuthentication(sScript, sCmdLine)
        Assert.True(UiThread.WaitFor(Function() IO.File.Exists(m_sDir & "child.args") AndAlso IO.File.ReadAllText(m_sDir & "child.args").Length > 0))
        Return IO.File.ReadAllText(m_sDir & "child.args").Trim()
    End Function

    ''' <summary>
    ''' Runs a with message windows on (silent mode off): each message box is answered with eAnswer, each message
    ''' window of the library is read and hidden. Returns their texts.
    ''' </summary>
    Friend Function Answering(ByVal eAnswer As DialogResult, ByVal a As Action) As List(Of String)
        Dim lsTexts As New List(Of String)
        Dim hsDone As New HashSet(Of Form)
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                        If Not f.Visible Then Continue For
                                        If f.GetType().Name = "MessageBoxForm" AndAlso hsDone.Add(f) Then
                                            lsTexts.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                                            f.DialogResult = eAnswer
                                        ElseIf TypeOf f Is frmTextDisplay Then
                                            lsTexts.Add(DirectCast(f, frmTextDisplay).rtb.Text)
                                            f.Hide()
                                        End If
                                    Next
                                End Sub
        AccVb_SilentMode = False
        oTimer.Start()
        Try
            a()
            UiThread.WaitFor(Function() False, 200)
        Finally
            oTimer.Dispose()
            AccVb_SilentMode = True
        End Try
        Return lsTexts
    End Function

    ''' <summary>
    ''' The host's licence check (LAUM_CheckRegistration), run once: the registration dialog is read, Register is
    ''' given two texts in a row that are no key (no hex, then hex), and when the dialog comes back once more the
    ''' host is stopped the way End stops it (an exception out of the dialog; Cancel would end the test process).
    ''' A close that nobody asked for is noted.
    ''' </summary>
    Friend Function RegistrationCheck() As cRegCheck
        If m_oRegCheck IsNot Nothing Then Return m_oRegCheck
        Dim o As New cRegCheck
        Dim frm As Form = Garvo("f_oRegistration")
        Dim asTexts() As String = {"kein Lizenzschlüssel", "4B65696E"}
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    If Not frm.Visible Then Exit Sub
                                    o.iShown += 1
                                    If o.iShown = 1 Then
                                        o.sRequest = Member(frm, "tbAccountRequest").Text
                                        o.sClipboard = AccVb_GetClipboardText()
                                    ElseIf o.iShown > asTexts.Length Then
                                        oTimer.Stop()
                                        Throw New StopHostException
                                    End If
                                    Clipboard.SetText(asTexts(o.iShown - 1))
                                    Member(frm, "cbRegister").PerformClick()
                                End Sub
        m_bRegistrationOk = False
        AddHandler evRegistrationOk, AddressOf RegistrationOkHandler
        oTimer.Start()
        Try
            o.bClosedByItself = ClosesByItself(frm, Sub() InDir(Sub() o.lsMsgs = Answering(DialogResult.OK, Sub() LAUM_CheckRegistration())))
        Finally
            oTimer.Dispose()
            RemoveHandler evRegistrationOk, AddressOf RegistrationOkHandler
            frm.Hide()
        End Try
        o.bRegistrationOk = m_bRegistrationOk
        m_oRegCheck = o
        Return o
    End Function

    ''' <summary>
    ''' Runs a and tells whether the dialog frm closed in a way that Mono follows with FormClosed, whose handlers
    ''' end the program: such a close is cancelled instead.
    ''' </summary>
    Friend Function ClosesByItself(ByVal frm As Form, ByVal a As Action) As Boolean
        Dim bClosed As Boolean = False
        Dim oClosing As FormClosingEventHandler = Sub(sender, e)
                                                      ' Mono raises FormClosed after a dialog's closing with a result
                                                      If frm.DialogResult = DialogResult.None Then Exit Sub
                                                      bClosed = True
                                                      e.Cancel = True
                                                  End Sub
        AddHandler frm.FormClosing, oClosing
        Try
            a()
        Finally
            RemoveHandler frm.FormClosing, oClosing
        End Try
        Return bClosed
    End Function

    Private Sub RegistrationOkHandler()
        m_bRegistrationOk = True
    End Sub

End Module
