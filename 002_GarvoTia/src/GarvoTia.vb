' Acts as the single entry point for licence registration, login and user management by holding
' the session state and delegating to the registration, login, user-manager, change-password and
' registration-info forms. LAUM_Init must run first: it checks library and file versions, stores
' the base path and licence settings, loads the language files and initialises the forms. The
' forms report back through the Friend callbacks f_RegistrationOK, f_RegistrationChanged and
' f_LoginOk, which update the shared module state and raise the public or library events. Logout
' and login are coordinated through pending flags so that a login requested during a logout runs
' only after the logout finishes.
Imports AccVbLib
Imports AccVbLib.AccVbLib

Public Module GarvoTia

 ''' <summary>
 ''' Interface version that callers pass to LAUM_CheckInterfaceVersion; any other value only
 ''' triggers a warning.
 ''' </summary>
 Private Const ACCLAUM_VERSION As Integer = 10

 ''' <summary>
 ''' Minimum versions for the GarvoTia language file and the helper DLLs, checked in LanguageHandler
 ''' and LAUM_Init.
 ''' </summary>
 Private Const MINVER_LANGUAGEFILE = "2.0.2.6"
 Private Const MINVER_ACCVBLIB_DLL = "20160311"
 Private Const MINVER_DATEANDTIME_DLL = "20111214"
 Private Const MINVER_LC1_DLL = "20100512"

 ''' <summary>
 ''' Set once by LAUM_Init and read through the Friend f_ properties; f_sBasePath raises an
 ''' application error while this is still empty.
 ''' </summary>
 Private m_sBasePath As String = ""
 Private m_sAppKey As String = ""
 Private m_sLicKeyVersion As String = ""
 Private m_sMinVerLicKey As String = ""
 Private m_sDistributor As String = ""
 Private m_bAutoLogin As Boolean = False
 ''' <summary>
 ''' Guards LAUM_Logout against re-entry; while set, LAUM_Login only records a request in
 ''' m_bLoginAfterLogout instead of logging in.
 ''' </summary>
 Private m_bLogoutPending As Boolean = False
 Private m_bLoginAfterLogout As Boolean = False
 ''' <summary>
 ''' An empty m_sUsrName means nobody is logged in. m_sLastUsrName survives logout so the logout
 ''' message and event can still name the user.
 ''' </summary>
 Private m_sUsrName As String = ""
 Private m_sLastUsrName As String = ""
 Private m_sUsrClass As String = ""
 Private m_dtLogin As DateTime = DateTime.MinValue

 Friend f_oRegistration As New frmRegistration
 Friend f_oRegInfo As New frmRegInfo
 Friend f_oUsrMgr As New frmUsrMgr
 Friend f_oLogin As New frmLogin
 Friend f_oChaPwd As New frmChaPwd

 ''' <summary>
 ''' Placeholders without a file; LanguageHandler replaces both with file-backed instances as soon
 ''' as LAUM_Init runs and on every language change.
 ''' </summary>
 Friend f_ml As New cMultiLang(Nothing, Nothing, True) 'language file for GarvoTia
 Friend f_mlOptions As New cMultiLang(Nothing, Nothing, True) 'language file for options

 'version check ------------------------------------------------------------------------------------

 Public Sub LAUM_CheckInterfaceVersion(ByVal sSender As String, ByVal lVersion As Integer)

  ' A mismatch only shows a message, and only outside silent mode; execution continues either way.
  If (Not lVersion = ACCLAUM_VERSION) Then
   If Not AccVb_SilentMode Then
    MsgBox(sSender + " has a version conflict with GarvoTia.dll" + vbCr + vbCr + _
           "  Version needed: " + CStr(lVersion) + vbCr + _
           "  Version available: " + CStr(ACCLAUM_VERSION) + vbCr + vbCr + _
           "Please update your software to avoid problems!", _
           MsgBoxStyle.Critical, _
           AccVb_AppFamily + " - " + AccVb_AppComponent)
   End If
  End If

 End Sub 'LAUM_CheckInterfaceVersion

 'registration -------------------------------------------------------------------------------------

 Public Sub LAUM_Init(ByVal sBasePathUsrData As String, ByVal sAppKey As String, _
                      Optional ByVal sAdditionalAppInfo As String = "", _
                      Optional ByVal sNecessaryOption As String = "", _
                      Optional ByVal sLicKeyVersion As String = "001", _
                      Optional ByVal sMinVerLicKey As String = "", _
                      Optional ByVal sDistributor As String = "Melnorel Technologies GmbH", _
                      Optional ByVal sBinBasePath As String = "", _
                      Optional ByVal asValidAppNames() As String = Nothing)

  'check if the version of ACC Visual Basic Library is correct
  AccVb_CheckInterfaceVersion("GarvoTia", 9)

  'check versions of used DLLs
  AccVb_CheckFileVersion(sBinBasePath + "AccVbLib.dll", MINVER_ACCVBLIB_DLL, False, False, True, False)
  ' Each DLL is looked up under sBinBasePath, so a non-empty value needs a trailing separator.
  AccVb_CheckFileVersion(sBinBasePath + "AccDateAndTime.dll", MINVER_DATEANDTIME_DLL, False, False, True, False)
  AccVb_CheckFileVersion(sBinBasePath + "lc1.dll", MINVER_LC1_DLL, False, False, True, False)

  'save settings in registration form
  AccVb_AddBackslash(sBasePathUsrData)
  ' These values must be stored before LanguageHandler runs, because the options language file
  ' name is built from f_sLicKeyVersion.
  m_sBasePath = sBasePathUsrData
  m_sAppKey = sAppKey
  m_sLicKeyVersion = sLicKeyVersion
  m_sMinVerLicKey = sMinVerLicKey
  m_sDistributor = sDistributor

  'init multi-language text in case it changed
  AddHandler evLanguage, AddressOf LanguageHandler
  ' The handler is also called directly so the language files are loaded now rather than on the
  ' next language event.
  LanguageHandler() 'force immediate update

  'init all forms
  f_oRegistration.Init(sAdditionalAppInfo, sNecessaryOption, asValidAppNames)
  f_oUsrMgr.Init()
  f_oLogin.Init()

 End Sub 'LAUM_Init

 Public Sub LAUM_SetAppSpecificTexts(ByVal sWelcomeSlogan As String, _
                                     ByVal sAccountRequestHints As String, _
                                     Optional ByVal sProductName As String = "")

  ' Without a product name, the login form shows the application family and component, e.g.
  ' "Family Component".
  If Len(sProductName) = 0 Then
   sProductName = AccVb_AppFamily + " " + AccVb_AppComponent
  End If

  f_oRegistration.SetAppSpecificTexts(sWelcomeSlogan, sAccountRequestHints)
  f_oLogin.SetAppSpecificTexts(sWelcomeSlogan, sProductName)

 End Sub 'LAUM_SetAppSpecificTexts

 Public Sub LAUM_CheckRegistration()

  f_oRegistration.Check()

 End Sub 'LAUM_CheckRegistration

 Public Event evRegistrationOk()
 ''' <summary>
 ''' Called back by the registration form; the option list in the user manager is refreshed before
 ''' subscribers hear about the result.
 ''' </summary>
 Friend Sub f_RegistrationOK()

  f_oUsrMgr.UpdateOptionList()
  RaiseEvent evRegistrationOk()

 End Sub 'f_RegistrationOK

 Public Event evRegistrationChanged()
 Friend Sub f_RegistrationChanged()

  f_oUsrMgr.UpdateOptionList()
  RaiseEvent evRegistrationChanged()

 End Sub 'f_RegistrationChanged

 Public Event evAppSpecificOptions(ByRef los As List(Of String))
 ''' <summary>
 ''' The list is passed ByRef so event handlers can add their application-specific option names
 ''' before the caller uses it.
 ''' </summary>
 Friend Sub f_AppSpecificOptions(ByRef los As List(Of String))

  RaiseEvent evAppSpecificOptions(los)

 End Sub 'f_AppSpecificOptions

 'login and user management ------------------------------------------------------------------------

 <Obsolete("Use AccVbLib.evLogin instead!")> _
 Public Event evLogin()

 <Obsolete("Use AccVbLib.evLogout instead!")> _
 Public Event evLogout()

 Public Sub LAUM_Login()

  ' A login requested during a running logout is deferred; LAUM_Logout then calls LAUM_Login again
  ' once it has finished.
  If m_bLogoutPending Then
   m_bLoginAfterLogout = True
  Else
   ' The counter of failed attempts in the login form is reset for each new login round.
   f_oLogin.ResetAnmeldeversuche()

   'analyze commandline parameters and auto-login with given credentials
   Dim sUsername As String = ""
   Dim sPassword As String = ""
   ' Static, so the command line is parsed only on the first call; every later login is
   ' interactive.
   Static bCmdLineAlreadyAnalyzed As Boolean = False

   If Not bCmdLineAlreadyAnalyzed Then
    bCmdLineAlreadyAnalyzed = True

    If AccVb_CmdLineArgs.GetSeparatorCount() > 0 Then
     ' Two leading arguments without "=" are taken as username and password by position; otherwise
     ' the named forms usr=... and pwd=... are used, and both must be present.
     If InStr(AccVb_CmdLineArgs.GetItem(1), "=") = 0 AndAlso _
        InStr(AccVb_CmdLineArgs.GetItem(2), "=") = 0 Then
      sUsername = Trim(AccVb_CmdLineArgs.GetItem(1))
      sPassword = Trim(AccVb_CmdLineArgs.GetItem(2))
     ElseIf (AccVb_CmdLineArgs.ExistValue("usr") AndAlso _
             AccVb_CmdLineArgs.ExistValue("pwd")) Then
      sUsername = Trim(AccVb_CmdLineArgs.GetValue("usr", ""))
      sPassword = Trim(AccVb_CmdLineArgs.GetValue("pwd", ""))
     End If
    End If

   End If

   ' Len returns a nonzero number for a non-empty name, which VB converts to True.
   If Len(sUsername) Then
    f_oLogin.tbUsername.Text = sUsername
    f_oLogin.tbPassword.Text = sPassword
    LogMgr.LogMsg(Nothing, "Trying autologin as '" + sUsername + "'.", MsgBox_MsgLevel.Important)
    ' A failed automatic login clears the name so that the interactive dialog below is shown
    ' instead.
    If Not f_oLogin.Login() Then
     'login was not successful
     sUsername = ""
    End If
   End If

   If Len(sUsername) = 0 Then
    'no auto-login using commandline, interactive login
    m_bAutoLogin = False
    ' The result is reset because the same form instance is shown again on every login.
    f_oLogin.DialogResult = DialogResult.None
    f_oLogin.ShowDialog()
   Else
    'autologin!
    m_bAutoLogin = True
   End If

  End If

 End Sub 'LAUM_Login

 Public Sub LAUM_Logout(Optional ByVal bLoginAfterLogout As Boolean = False)

  If Not m_bLogoutPending Then
   ' The flag is set first so that nested logout calls made by event handlers do nothing, and
   ' logins go into deferral.
   m_bLogoutPending = True
   m_bLoginAfterLogout = bLoginAfterLogout

   LogMgr.LogMsg("GarvoTia", "Logout for user '" + m_sLastUsrName + "' starts...", MsgBox_MsgLevel.Important)

   'clear login info
   m_sUsrName = ""
   m_sUsrClass = ""
   ' Assigning Nothing to a DateTime sets it to its default value, DateTime.MinValue.
   m_dtLogin = Nothing

   'clear input fields for username and password
   f_oLogin.tbUsername.Text = ""
   f_oLogin.tbPassword.Text = ""

   'logout events (ClearObsoleteStatusVars(), clearing text settings, ..., init / update gui)
   AccVb_RaiseEventLogout(m_sLastUsrName)

   ' The flag is cleared before the optional re-login; otherwise LAUM_Login would only defer the
   ' request again.
   m_bLogoutPending = False

   'after logout, login again?
   If m_bLoginAfterLogout Then
    LAUM_Login()
   End If

  End If

 End Sub 'LAUM_Logout

 Public Sub LAUM_ChangePwd()

  ' All three dialogs share the same display arguments to AccVb_Display and differ only in the
  ' form shown.
  AccVb_Display(f_oChaPwd, True, -30, -80, False)

 End Sub 'LAUM_ChangePwd

 Public Sub LAUM_ShowUsrMgr()

  AccVb_Display(f_oUsrMgr, True, -30, -80, False)

 End Sub 'LAUM_ShowUsrMgr

 Public Sub LAUM_ShowRegInfo()

  AccVb_Display(f_oRegInfo, True, -30, -80, False)

 End Sub 'LAUM_ShowRegInfo

 'get access functions -----------------------------------------------------------------------------

 Public Function LAUM_GetParamList() As cStringList

  Return f_oRegistration.GetParamList()

 End Function 'LAUM_GetParamList

 Public Function LAUM_GetParamValue(ByRef sParamName As String) As String

  Return f_oRegistration.GetParamValue(sParamName)

 End Function 'LAUM_GetParamValue

 Public Function LAUM_ExistParamValue(ByRef sParamName As String) As [Boolean]

  Return f_oRegistration.ExistParamValue(sParamName)

 End Function 'LAUM_ExistParamValue

 Public Function LAUM_IsLicOptEnabledIdx(ByVal i32OptIdx As Integer, _
                                         Optional ByVal bWithMsg As Boolean = False) As Boolean

  ' Checks the licence options held by the registration form; bWithMsg adds a log warning and,
  ' outside silent mode, a message box.
  If f_oRegistration.IsOptEnabled(i32OptIdx) Then
   Return True
  Else
   If bWithMsg Then
    LogMgr.LogMsg(Nothing, "User wants to use function '" + LAUM_GetOptionNameByIdx(i32OptIdx) + "', but it was not licensed.", MsgBox_MsgLevel.Warning)
    If Not AccVb_SilentMode Then
     ' The option is named in the text through LAUM_GetOptionNameByIdx, which falls back to "#n#"
     ' when no options language file was found.
     AccVb_Msg(Nothing, _
               MSGLEVEL.error, _
               "Check License Options", _
               f_ml.GetText(5, "Die Funktion '%0' ist auf diesem PC nicht freigeschaltet.", New String() {LAUM_GetOptionNameByIdx(i32OptIdx)}), _
               f_ml.GetText(6, "Bestellen Sie bitte die entsprechende Lizenz bei Ihrem Software-Lieferanten"), _
               Nothing, _
               "", _
               "LicOptNotEnabled", _
               MSG_ACCEPTSTAT.Exit, _
               True, _
               False)
    End If
   End If
   Return False
  End If

 End Function 'LAUM_IsLicOptEnabledIdx

 Public Function LAUM_IsUsrOptEnabledIdx(ByVal i32OptIdx As Integer, _
                                         Optional ByVal bWithMsg As Boolean = False) As Boolean

  ' Same as the licence check, but against the options granted to the current user by the login
  ' form.
  If f_oLogin.IsOptEnabled(i32OptIdx) Then
   Return True
  Else
   If bWithMsg Then
    LogMgr.LogMsg(Nothing, "User wants to use function '" + LAUM_GetOptionNameByIdx(i32OptIdx) + "', but it was not enabled by user management.", MsgBox_MsgLevel.Warning)
    If Not AccVb_SilentMode Then
     AccVb_Msg(Nothing, _
               MSGLEVEL.error, _
               "Check User Options", _
               f_ml.GetText(7, "Die Funktion '%0' ist für den aktuell angemeldeten Benutzer nicht freigegeben.", New String() {LAUM_GetOptionNameByIdx(i32OptIdx)}), _
               f_ml.GetText(8, "Bitte lassen Sie sich diese Funktion von Ihrem Systembetreuer in der Benutzerverwaltung freigeben.\n\nFalls die Funktion dort nicht gelistet ist, bestellen Sie bitte die entsprechende Lizenz bei Ihrem Software-Lieferanten"), _
               Nothing, _
               "", _
               "UsrOptNotEnabled", _
               MSG_ACCEPTSTAT.Exit, _
               True, _
               False)
    End If
   End If
   Return False
  End If

 End Function 'LAUM_IsUsrOptEnabledIdx

 Public ReadOnly Property LAUM_IsUsrLoggedIn() As Boolean
  Get
   ' Any non-empty user name converts to True.
   Return Len(m_sUsrName) 'user logged in?
  End Get
 End Property 'LAUM_IsUsrLoggedIn

 Public ReadOnly Property LAUM_LoginTime() As DateTime
  Get
   Return m_dtLogin
  End Get
 End Property 'LAUM_LoginTime

 Public ReadOnly Property LAUM_UsrName() As String
  Get
   Return m_sUsrName
  End Get
 End Property 'LAUM_UsrName

 Public ReadOnly Property LAUM_LastUsrName() As String
  Get
   Return m_sLastUsrName
  End Get
 End Property 'LAUM_LastUsrName

 Public ReadOnly Property LAUM_UsrInfo() As String
  Get
   If LAUM_IsUsrLoggedIn Then
    ' Formats as label, name, then date as dd.MM.yyyy and time as HH:mm; returns an empty string
    ' when nobody is logged in.
    Return f_ml.GetRow(136, "Benutzer") + ": " + m_sUsrName + ", " + _
           f_ml.GetRow(137, "angemeldet am") + " " + m_dtLogin.ToString("dd.MM.yyyy") + " " + f_ml.GetRow(138, "um") + " " + m_dtLogin.ToString("HH:mm")
   Else
    Return ""
   End If
  End Get
 End Property 'LAUM_UsrInfo

 Public ReadOnly Property LAUM_UsrClass() As String
  Get
   Return m_sUsrClass
  End Get
 End Property 'LAUM_UsrClass

 Public ReadOnly Property LAUM_AutoLogin() As Boolean
  Get
   Return m_bAutoLogin
  End Get
 End Property 'LAUM_AutoLogin

 Public WriteOnly Property LAUM_LoginCancelButtonVisible() As Boolean
  Set(ByVal bVis As Boolean)
   f_oLogin.cbCancel.Visible = bVis
  End Set
 End Property 'LAUM_LoginCancelButtonVisible

 Public Sub LAUM_ShellWithUserAuthentication(ByVal sApp As String, _
                                             Optional ByVal sCmdLine As String = "", _
                                             Optional ByVal aws As AppWinStyle = AppWinStyle.NormalFocus)

  ' Delegated to the login form, which handles the credentials for the started application.
  f_oLogin.ShellWithUserAuthentication(sApp, sCmdLine, aws)

 End Sub 'LAUM_ShellWithUserAuthentication

 Public ReadOnly Property LAUM_AppInfo() As String
  Get
   Return f_oRegistration.AppInfo
  End Get
 End Property 'LAUM_AppInfo

 Public ReadOnly Property LAUM_LicencedFor() As String
  Get
   Return f_oRegistration.LicencedFor
  End Get
 End Property 'LAUM_LicencedFor

 Public Function LAUM_RegInfo() As String

  Return f_oRegInfo.RegInfo

 End Function 'LAUM_RegInfo

 Public ReadOnly Property LAUM_LicOpts() As String
  Get
   ' Returns the raw option list string of the registration form.
   Return f_oRegistration.Options.sList
  End Get
 End Property 'LAUM_LicOpts

 Public Function LAUM_GetOptionNameByIdx(ByVal i32Idx As Integer) As String

  Dim sDefault As String

  ' For index 12 the default is "#12#", which is also the format that f_AddOpt2IdxArray parses.
  sDefault = "#" + CStr(i32Idx) + "#"
  If f_mlOptions.LangFileFound Then
   Return f_mlOptions.GetRow(i32Idx, sDefault)
  Else
   Return sDefault
  End If

 End Function 'LAUM_GetOptionNameByIdx

 Public Function LAUM_GetOptionNameByIdx(ByVal sValue As String) As String

  ' Strips every "#" and converts the rest, so "#12#" resolves to the name of option 12.
  Return LAUM_GetOptionNameByIdx(AccVb_String2Int32(Replace(sValue, "#", "")))

 End Function 'LAUM_GetOptionNameByIdx

 Public ReadOnly Property LAUM_UsrMgrInfoButton() As Button
  Get
   ' The null-conditional operator yields Nothing instead of throwing when the user manager form
   ' is not set.
   Return f_oUsrMgr?.cbInfo
  End Get
 End Property 'LAUM_UsrMgrInfoButton

 Public Function LAUM_GetUsrList() As List(Of String)

  Dim l As New List(Of String)
  ' Copies the account names shown in the user manager list box into a new list, so callers cannot
  ' change the list box through it.
  For Each s As String In f_oUsrMgr.lbUsrAccounts.Items
   l.Add(s)
  Next s

  Return l

 End Function 'LAUM_GetUsrList

 Friend ReadOnly Property f_sBasePath() As String
  Get
   If Len(m_sBasePath) = 0 Then
    AccVb_AppError("GarvoTia", "BasePath is not defined yet.")
   End If

   Return m_sBasePath
  End Get
 End Property 'f_sBasePath

 Friend ReadOnly Property f_sAppKey() As String
  Get
   Return m_sAppKey
  End Get
 End Property 'f_sAppKey

 Friend ReadOnly Property f_sLicKeyVersion() As String
  Get
   Return m_sLicKeyVersion
  End Get
 End Property 'f_sLicKeyVersion

 Friend ReadOnly Property f_sMinVerLicKey() As String
  Get
   Return m_sMinVerLicKey
  End Get
 End Property 'f_sMinVerLicKey

 Friend ReadOnly Property f_sDistributor() As String
  Get
   Return m_sDistributor
  End Get
 End Property 'f_sDistributor

 ''' <summary>
 ''' Called by the login form after successful authentication; the session state is stored before
 ''' the login event, so handlers already see the new user.
 ''' </summary>
 Friend Sub f_LoginOk(ByVal sUsrName As String, _
                      ByVal sUsrClass As String)

  m_sUsrName = sUsrName
  m_sLastUsrName = sUsrName
  m_sUsrClass = sUsrClass
  m_dtLogin = Now

  AccVb_RaiseEventLogin(sUsrName)

 End Sub 'f_LoginOk

 Friend Sub f_AddOpt2IdxArray(ByVal sOpt As String, _
                              ByRef abOpts() As [Boolean])

  If Len(sOpt) Then
   ' Strings that do not start with "#" are ignored, so only the numeric option format sets flags.
   If sOpt.Substring(0, 1) = "#" Then
    'new format for option - a number between two #
    Dim i32Pos As Integer = InStr(2, sOpt, "#")
    If i32Pos > 0 AndAlso i32Pos < 8 Then
     Dim s As String = sOpt.Substring(1, i32Pos - 2)
     If IsNumeric(s) Then
      Dim i32Opt As Integer = AccVb_String2Int32(s)
      If i32Opt > 0 AndAlso i32Opt <= 65535 Then
       ' The array grows to UBound i32Opt + 1, e.g. 13 for option 12, so the index passes the
       ' check in f_IsOptEnabled.
       If i32Opt >= UBound(abOpts) Then
        'an array is fixed in size and IndexOutOfRangeException (5) will be thrown when
        'accessing a field outside of it, so we automatically extend the array
        ReDim Preserve abOpts(i32Opt + 1)
       End If
       abOpts(i32Opt) = True
      End If
     End If
    End If
   End If
  End If

 End Sub 'f_AddOpt2IdxArray

 Friend Function f_IsOptEnabled(ByVal i32OptIdx As Integer, ByRef abOpts() As [Boolean]) As [Boolean]

  If abOpts Is Nothing Then
   Return False
  Else
   ' Indices at or above UBound count as disabled, as do all indices when no array exists.
   If i32OptIdx >= UBound(abOpts) Then
    Return False
   Else
    Return abOpts(i32OptIdx)
   End If
  End If

 End Function 'f_IsOptEnabled

 Private Sub LanguageHandler()
  ' Rebuilt on every language change; the options file name is built from the application family,
  ' licence key version and language, with no minimum version required.
  f_ml = New cMultiLang(AccVb_BasePathLanguageFiles + _
                        "GarvoTia." + AccVb_Language + ".lang", _
                        MINVER_LANGUAGEFILE, False)
  f_mlOptions = New cMultiLang(AccVb_BasePathLanguageFiles + _
                               AccVb_AppFamily + "." + f_sLicKeyVersion + "." + AccVb_Language + ".opt.lang", "", False)
 End Sub 'LanguageHandler

End Module 'GarvoTia
