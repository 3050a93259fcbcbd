' Example host of GarvoTia (002): the part of a program that uses it - the library's start, the licence check,
' the login - and the host's calls for the password and user-manager dialogs. Without a licence key for this PC
' it stays at the registration dialog: the request is shown and copied to the clipboard, Register refuses text
' that is no key, Cancel ends the program.
Imports AccVbLib.AccVbLib
Imports GarvoTia

Module GarvoTiaExample

    Private Const APP_KEY As String = "<GARVOTIA_EXAMPLE_APP_KEY>" 'decodes the licence keys of this application

    <STAThread()> Public Sub Main()
        Dim frmMain As Form
        Dim cbChaPwd As Button
        Dim cbUsrMgr As Button

        ' lc1.dll, registration.log and the request file are looked up in the current folder
        IO.Directory.SetCurrentDirectory(Application.StartupPath)
        AddHandler evTerminate, AddressOf TerminateHandler
        AccVb_Init("GarvoTiaExample", "1.0.0.0", "de-DE", True, ",", Nothing)

        LAUM_CheckInterfaceVersion("GarvoTiaExample", 10)
        IO.Directory.CreateDirectory(Application.StartupPath & "\UsrData")
        LAUM_Init(Application.StartupPath & "\UsrData", APP_KEY)
        AddHandler evRegistrationOk, AddressOf RegistrationOkHandler
        AddHandler evRegistrationChanged, AddressOf RegistrationChangedHandler

        ' returns only with an accepted key; Cancel ends the program through evTerminate
        LAUM_CheckRegistration()
        AccVb_AppIsRunning()
        LAUM_Login()

        frmMain = New Form With {.Text = "GarvoTiaExample - " & LAUM_UsrInfo, .Width = 420, .Height = 120}
        cbChaPwd = New Button With {.Text = "Passwort ändern", .Left = 10, .Top = 20, .Width = 180}
        cbUsrMgr = New Button With {.Text = "Benutzerverwaltung", .Left = 210, .Top = 20, .Width = 180}
        AddHandler cbChaPwd.Click, Sub() LAUM_ChangePwd()
        AddHandler cbUsrMgr.Click, Sub() LAUM_ShowUsrMgr()
        frmMain.Controls.Add(cbChaPwd)
        frmMain.Controls.Add(cbUsrMgr)
        Application.Run(frmMain)
    End Sub

    Private Sub RegistrationOkHandler()
        Console.WriteLine("Registration ok, licence options: " & Replace(LAUM_LicOpts, vbCrLf, " "))
    End Sub

    Private Sub RegistrationChangedHandler()
        Console.WriteLine("New licence key stored")
    End Sub

    Private Sub TerminateHandler(ByVal sCause As String)
        Console.WriteLine("Terminate: " & sCause)
        End
    End Sub

End Module
