' One test per job of GarvoTia as a host program joins it (LAUM_* and the dialogs' buttons), under Mono in Xvfb.
Imports AccVbLib.AccVbLib
Imports GarvoTia

Public Class GarvoTiaTests

    <Fact>
    Public Sub RegistrationCheck_WithoutKey_ShowsRequestAndRefusesTextThatIsNoKey()
        UiThread.Run(Sub()
                         Start()
                         ' RegistrationCheck runs LAUM_CheckRegistration only at its first call in
                         ' the process and hands every later caller the same cRegCheck, so the
                         ' three registration tests assert on one shared run, whichever of them
                         ' comes first.
                         Dim o As cRegCheck = RegistrationCheck()
                         ' request data as found here: no dongle, a soft ID, no disk serial (the service refuses)
                         Assert.Contains("dongle=" & vbCrLf, o.sRequest)
                         ' The soft ID must begin like a GUID in lowercase hex, eight digits, a
                         ' dash, four digits and a dash; the rest of the value is left open.
                         Assert.Matches("sid=[0-9a-f]{8}-[0-9a-f]{4}-", o.sRequest)
                         Assert.Contains("hdsn=" & vbCrLf, o.sRequest)
                         ' The request is read from the dialog and the clipboard at the first
                         ' showing, before any refused text replaces the clipboard content, so
                         ' equal texts show that the dialog copied its request.
                         Assert.Equal(o.sRequest, o.sClipboard)
                         Assert.Contains(o.lsMsgs, Function(s) s.Contains("Kein gültiger Schlüssel!"))
                         ' A count above one means the dialog came back after a refused text
                         ' instead of closing or letting the check return.
                         Assert.True(o.iShown > 1)
                         ' evRegistrationOk was never raised during the check, as neither text is
                         ' a key.
                         Assert.False(o.bRegistrationOk)
                     End Sub)
    End Sub

    <Fact>
    Public Sub RegistrationCheck_TwoRefusedKeysInARow_DialogStaysUntilTheUserEndsIt()
        UiThread.Run(Sub()
                         Start()
                         Dim o As cRegCheck = RegistrationCheck()
                         ' One showing for each of the two refused texts, then a third on which
                         ' the timer stops the host with StopHostException; a lower count would
                         ' mean the dialog ended after a refusal.
                         Assert.Equal(3, o.iShown)
                         ' No close that carries a DialogResult happened while the check ran, so
                         ' nothing would have ended the program through FormClosed.
                         Assert.False(o.bClosedByItself)
                     End Sub)
    End Sub

    <Fact>
    Public Sub RegistrationCheck_TextThatIsNoHex_RefusedWithoutErrorWindow()
        UiThread.Run(Sub()
                         Start()
                         Dim o As cRegCheck = RegistrationCheck()
                         ' Exactly two refusals: one for the text with no hex and one for the hex
                         ' text that is still no key.
                         Assert.Equal(2, o.lsMsgs.Where(Function(s) s.Contains("Kein gültiger Schlüssel!")).Count())
                         ' The text with no hex is refused with the same message as the hex text,
                         ' not by an error window.
                         Assert.DoesNotContain(o.lsMsgs, Function(s) s.Contains("Unexpected error"))
                     End Sub)
    End Sub

    <Fact>
    Public Sub Login_FromAccountFile_WithTriesClassOptionsAutoLoginAndLogout()
        UiThread.Run(Sub()
                         Start()
                         ' The licence must hold the options before AddUser, as the class can only
                         ' check options the user manager lists from the licence.
                         SetLicence("#1#", "#2#", "#3#")
                         AddUser("anna", "geheim1", "Service", "#1#", "#2#")
                         ' auto-login from the command line (first LAUM_Login only); a failure would show the modal dialog
                         AccVb_CmdLineArgs.sList = "usr=anna,pwd=geheim1"
                         Dim frmLogin As Form = Garvo("f_oLogin")
                         ' A guard that hides the login form if it shows: a failed auto-login then
                         ' leaves the test running and the asserts below report it, instead of a
                         ' modal dialog waiting for input.
                         Dim oGuard As New Timer With {.Interval = 500}
                         AddHandler oGuard.Tick, Sub() If frmLogin.Visible Then frmLogin.Hide()
                         oGuard.Start()
                         LAUM_Login()
                         oGuard.Dispose()
                         AccVb_CmdLineArgs.sList = ""
                         Assert.True(LAUM_AutoLogin)
                         Assert.Equal("anna", LAUM_UsrName)
                         Assert.Equal("Service", LAUM_UsrClass)
                         ' Service has #2# but not #3#, although the licence holds both; user
                         ' options follow the class.
                         Assert.True(LAUM_IsUsrOptEnabledIdx(2))
                         Assert.False(LAUM_IsUsrOptEnabledIdx(3))

                         LAUM_Logout()
                         Assert.False(LAUM_IsUsrLoggedIn)
                         ' The last user name survives the logout while the login state is
                         ' cleared.
                         Assert.Equal("anna", LAUM_LastUsrName)

                         ' Resets the count of tries, so that one wrong password below gives a
                         ' known number of tries left, whatever earlier tests did on this form.
                         Member(frmLogin, "ResetAnmeldeversuche")
                         Member(frmLogin, "tbUsername").Text = "anna"
                         Member(frmLogin, "tbPassword").Text = "falsch"
                         ' The refusal's message box is answered with OK so that Login can return
                         ' false.
                         Dim lsMsgs As List(Of String) = Answering(DialogResult.OK, Sub() Assert.False(Member(frmLogin, "Login")))
                         Assert.Contains(lsMsgs, Function(s) s.Contains("Sie haben noch 2 Versuche frei."))
                         Member(frmLogin, "tbPassword").Text = "geheim1"
                         ' The same form accepts the right password right after a wrong one.
                         Assert.True(Member(frmLogin, "Login"))
                         Assert.True(LAUM_IsUsrLoggedIn)

                         ' the dialog twice in a row: after LAUM_Logout(True) and at LAUM_Login (here, as the command
                         ' line is read at the first LAUM_Login of the process only)
                         Dim iShown As Integer = 0
                         ' Whenever the login form is visible at a tick, it is filled in and
                         ' confirmed; iShown counts each such tick.
                         Dim oTimer As New Timer With {.Interval = 100}
                         AddHandler oTimer.Tick, Sub()
                                                     If Not frmLogin.Visible Then Exit Sub
                                                     iShown += 1
                                                     Member(frmLogin, "tbUsername").Text = "anna"
                                                     Member(frmLogin, "tbPassword").Text = "geheim1"
                                                     Member(frmLogin, "cbOK").PerformClick()
                                                 End Sub
                         oTimer.Start()
                         ' ClosesByItself cancels a close with a DialogResult and reports it; here
                         ' it must not happen, so the two showings end without FormClosed handlers
                         ' that would end the process.
                         Dim bClosed As Boolean = ClosesByItself(frmLogin, Sub()
                                                                               LAUM_Logout(True)
                                                                               LAUM_Login()
                                                                           End Sub)
                         oTimer.Dispose()
                         ' Mono enables the windows that a dialog disabled only when it raises FormClosed, which a dialog
                         ' that ends hidden does not: the next tests need them
                         For Each f As Form In Application.OpenForms
                             f.Enabled = True
                         Next
                         Assert.False(bClosed)
                         Assert.Equal(2, iShown)
                         Assert.Equal("anna", LAUM_UsrName)
                     End Sub)
    End Sub

    <Fact>
    Public Sub ChangePwd_ChecksOldPasswordLengthAndRepetition_ThenSaves()
        UiThread.Run(Sub()
                         Start()
                         SetLicence("#1#", "#2#", "#3#")
                         AddUser("bert", "geheim2", "Buero", "#1#")
                         Assert.True(Login("bert", "geheim2"))
                         ' The checks come in this order: wrong old password, new one too short,
                         ' repetition differs; only all three right leave no message at all, as
                         ' ChangePwd joins the texts shown with "|".
                         Assert.Contains("Passwortänderung verweigert", ChangePwd("falsch", "neues12", "neues12"))
                         Assert.Contains("zu kurz", ChangePwd("geheim2", "kurz", "kurz"))
                         Assert.Contains("stimmt nicht", ChangePwd("geheim2", "neues12", "anderes"))
                         Assert.Equal("", ChangePwd("geheim2", "neues12", "neues12"))
                         ' After the accepted change the dialog is hidden by hand, so the logins
                         ' below do not run with it still shown.
                         CType(Garvo("f_oChaPwd"), Form).Hide()
                         ' The old password no longer logs in and the new one does, so the change
                         ' reached the account file.
                         Assert.False(Login("bert", "geheim2"))
                         Assert.True(Login("bert", "neues12"))
                         ' an account file that another program holds open: the user is told that the change failed
                         Using fs As New IO.FileStream(m_sUsrData & "bert" & IO.Path.DirectorySeparatorChar & "bert.acc", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                             Assert.Contains("nicht geändert", ChangePwd("neues12", "neues34", "neues34"))
                         End Using
                     End Sub)
    End Sub

    <Fact>
    Public Sub UsrMgr_AddsAndDeletesAccountsAndClasses_AndChecksBeforeClosing()
        UiThread.Run(Sub()
                         Start()
                         SetLicence("#1#", "#2#", "#3#")
                         ' a class file that cannot be decoded (written with another key)
                         IO.File.WriteAllText(m_sUsrData & "Kaputt.ucl", "kaputt")
                         ' Dora's class Technik has only #2#, which the asserts below check before
                         ' the user manager is used.
                         AddUser("dora", "geheim4", "Technik", "#2#")
                         Assert.True(Login("dora", "geheim4"))
                         Assert.True(LAUM_IsUsrOptEnabledIdx(2))
                         Assert.False(LAUM_IsUsrOptEnabledIdx(1))

                         Dim frm As Form = Garvo("f_oUsrMgr")
                         LAUM_ShowUsrMgr()
                         ' selecting that class leaves the options of the account's class as they are
                         Member(frm, "lbUsrAccounts").SelectedItem = "dora"
                         Member(frm, "lbUsrClasses").SelectedItem = "Kaputt"
                         ' The undecodable class file is removed at once, because the user folder
                         ' is shared with all later tests of the process.
                         IO.File.Delete(m_sUsrData & "Kaputt.ucl")
                         Member(frm, "lbUsrClasses").SelectedItem = "Technik"
                         Assert.True(Login("dora", "geheim4"))
                         ' Dora still has #2#, so selecting Kaputt left her class Technik and its
                         ' options in place.
                         Assert.True(LAUM_IsUsrOptEnabledIdx(2))

                         Member(frm, "tbNewUsrAccount").Text = "emil"
                         Member(frm, "cbAddUsrAccount").PerformClick()
                         Assert.Contains("emil", LAUM_GetUsrList())
                         ' a password set while an account whose file cannot be decoded is selected goes to no other account
                         IO.File.WriteAllText(m_sUsrData & "emil" & IO.Path.DirectorySeparatorChar & "emil.acc", "kaputt")
                         ' Selecting dora first and then emil makes the dialog switch to emil and
                         ' load his undecodable file.
                         Member(frm, "lbUsrAccounts").SelectedItem = "dora"
                         Member(frm, "lbUsrAccounts").SelectedItem = "emil"
                         Member(frm, "tbNewPwd").Text = "andere9"
                         Member(frm, "cbNewPwd").PerformClick()
                         ' Dora's password is unchanged: the password meant for emil did not land
                         ' on the account selected before.
                         Assert.True(Login("dora", "geheim4"))
                         Member(frm, "lbUsrClasses").SelectedItem = "Technik"
                         ' The confirmation is answered with Yes; the class file must be gone
                         ' afterwards.
                         Answering(DialogResult.Yes, Sub() Member(frm, "cbDeleteUsrClass").PerformClick())
                         Assert.False(IO.File.Exists(m_sUsrData & "Technik.ucl"))
                         ' deleted in the user folder, whatever the current folder holds
                         IO.File.WriteAllText(m_sDir & "xyz", "")
                         ' The account is deleted while the current folder is the working folder,
                         ' where xyz was just written; it must survive while emil's folder in the
                         ' user folder goes.
                         InDir(Sub() Answering(DialogResult.Yes, Sub() Member(frm, "cbDeleteUsrAccount").PerformClick()))
                         Assert.True(IO.File.Exists(m_sDir & "xyz"))
                         Assert.DoesNotContain("emil", LAUM_GetUsrList())
                         Assert.False(IO.Directory.Exists(m_sUsrData & "emil"))

                         ' Quit checks the accounts first: dora's class was deleted, so a message
                         ' names her and the user manager stays open instead of closing.
                         Dim lsMsgs As List(Of String) = Answering(DialogResult.OK, Sub() Member(frm, "cbQuit").PerformClick())
                         Assert.Contains(lsMsgs, Function(s) s.Contains("Die Benutzerklasse 'Technik' für Benutzer 'dora' wurde gelöscht."))
                         Assert.True(frm.Visible)
                         frm.Hide()
                         ' Without her class, dora can no longer log in.
                         Assert.False(Login("dora", "geheim4"))
                     End Sub)
    End Sub

    <Fact>
    Public Sub OptionChecks_LicenceAndUserOptions_WithNames()
        UiThread.Run(Sub()
                         Start()
                         SetLicence("#1#", "#3#")
                         Assert.True(LAUM_IsLicOptEnabledIdx(3))
                         Assert.False(LAUM_IsLicOptEnabledIdx(2))
                         ' The name comes from the options language file written by Start
                         ' ("3=Löschen"); an index and its "#n#" text give the same name.
                         Assert.Equal("Löschen", LAUM_GetOptionNameByIdx(3))
                         Assert.Equal("Löschen", LAUM_GetOptionNameByIdx("#3#"))
                         ' An option without a name in that file comes back as its "#n#" text.
                         Assert.Equal("#7#", LAUM_GetOptionNameByIdx(7))
                         ' With the second argument True a refused option is also reported to the
                         ' user, by its name from the language file.
                         Dim lsMsgs As List(Of String) = Answering(DialogResult.OK, Sub() Assert.False(LAUM_IsLicOptEnabledIdx(2, True)))
                         Assert.Contains(lsMsgs, Function(s) s.Contains("Die Funktion 'Exportieren' ist auf diesem PC nicht freigeschaltet."))

                         ' a class option that the licence no longer has is dropped at login
                         SetLicence("#1#", "#2#", "#3#")
                         AddUser("carl", "geheim5", "Lager", "#1#", "#3#")
                         SetLicence("#3#")
                         Assert.True(Login("carl", "geheim5"))
                         Assert.True(LAUM_IsUsrOptEnabledIdx(3))
                         Assert.False(LAUM_IsUsrOptEnabledIdx(1))
                     End Sub)
    End Sub

    <Fact>
    Public Sub RegInfo_AndLicenceDataQueries()
        UiThread.Run(Sub()
                         Start()
                         ' Makes sure the licence check has run in this process, so the
                         ' registration holds this PC's request data, which RegInfoUpdate appends
                         ' after the key and the options.
                         RegistrationCheck()
                         SetLicence("#2#")
                         Dim sInfo As String = LAUM_RegInfo()
                         Assert.Contains("supportid=SID_test" & vbCrLf, sInfo)
                         ' RegInfoUpdate adds the option's name in brackets, as the language file
                         ' gives #2# a name other than its "#n#" text.
                         Assert.Contains("opt=#2# (Exportieren)" & vbCrLf, sInfo)
                         Assert.Contains("hdsn=" & vbCrLf, sInfo)
                         Assert.DoesNotContain("usrmgrkey", sInfo)
                         Dim frm As Form = Garvo("f_oRegInfo")
                         LAUM_ShowRegInfo()
                         Assert.True(frm.Visible)
                         ' The dialog shows the same text that LAUM_RegInfo returns.
                         Assert.Equal(sInfo, Member(frm, "tbRegInfo").Text)
                         Member(frm, "cbClose").PerformClick()
                         Assert.False(frm.Visible)

                         ' The parameter comes from the key that SetLicence put in place
                         ' ("expiration=NO").
                         Assert.Equal("NO", LAUM_GetParamValue("expiration"))
                         ' With one option there is no line break to join: the text is just that
                         ' one item.
                         Assert.Equal("opt=#2#", LAUM_LicOpts)
                         ' The application info starts with the application family and separates
                         ' its items with tabs.
                         Assert.Contains("application=" & AccVb_AppFamily & vbTab, LAUM_AppInfo)
                     End Sub)
    End Sub

    <Fact>
    Public Sub ShellWithUserAuthentication_PassesUserPasswordAndLanguage_NewPasswordAfterOwnChange()
        UiThread.Run(Sub()
                         Start()
                         SetLicence("#1#")
                         AddUser("fritz", "geheim7", "Leitung", "#1#")
                         Assert.True(Login("fritz", "geheim7"))
                         ' The child script prints each argument it gets on a line of its own, so
                         ' one line means one argument: user, password and language joined by
                         ' commas, with the given command line appended.
                         Assert.Equal("usr=fritz,pwd=geheim7,lang=" & AccVb_LanguageSpecifier & ",mode=view", ChildArgs("mode=view"))
                         ' after a change of the user's own password the new one is handed on
                         Assert.Equal("", ChangePwd("geheim7", "Fritz#neu22", "Fritz#neu22"))
                         CType(Garvo("f_oChaPwd"), Form).Hide()
                         ' With an empty command line nothing is appended, and the password handed
                         ' on is the new one.
                         Assert.Equal("usr=fritz,pwd=Fritz#neu22,lang=" & AccVb_LanguageSpecifier, ChildArgs(""))
                         ' a space in the password does not split the argument
                         Assert.Equal("", ChangePwd("Fritz#neu22", "Fritz neu 33", "Fritz neu 33"))
                         CType(Garvo("f_oChaPwd"), Form).Hide()
                         Assert.Equal("usr=fritz,pwd=Fritz neu 33,lang=" & AccVb_LanguageSpecifier & ",mode=view", ChildArgs("mode=view"))
                     End Sub)
    End Sub

End Class
