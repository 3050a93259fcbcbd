Option Explicit On
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.ApplicationServices

Imports AccVbLib
Imports AccVbLib.Win32
Imports AccFileMgr

Public Class cApp
    Public Enum PROLOG_STATES
        PS_START
        PS_CFGLOADED
        PS_HOSTTABREADY
    End Enum
    Private m_sHostName As String
    Private m_sHostIp As String
    Private m_sMpfReturn As String
    Private m_bParamsGiven As Boolean = False
    Private WithEvents m_spfCfg As cSharedParamFile
    Private m_qMsg As New Queue(Of AccVbLib.AccVbLib.MsgEventArgs)

    ReadOnly Property HostName() As String
        Get
            Return m_sHostName
        End Get
    End Property
    ReadOnly Property HostIp() As String
        Get
            Return m_sHostIp
        End Get
    End Property
    ''' <summary>
    ''' Start-up runs in three stages, each entered from the event raised by the previous one:
    ''' PS_START creates the config, evParamsLoaded enters PS_CFGLOADED, and evHostTabReady enters
    ''' PS_HOSTTABREADY.
    ''' </summary>
    Public Sub Prolog(Optional ByVal prologstate As PROLOG_STATES = PROLOG_STATES.PS_START)
        Select Case prologstate
            Case PROLOG_STATES.PS_START
                ' set the PWD explicitly
                Win32.SetCurrentDirectory(Application.StartupPath)

                LogMgr.TempLogging("01", "Prolog")
                ' check the DLL version
                AccVb_CheckInterfaceVersion(My.Application.Info.AssemblyName, 9)
                ' register event handler
                AddHandler evMsg, AddressOf MsgHandler
                AddHandler evTerminate, AddressOf TerminateHandler
                AddHandler evAppSpecificNames, AddressOf AppNameHandler
                LogMgr.TempLogging("02", "Prolog")
                ' init multipoint file access
                m_sMpfReturn = AccFileMgr.cMultipointFileX.MPF_Init("", True, 20UI)
                ' init AccVbLib before calling any functions, access to mpf no longer possible
                AccVb_Init("CommandShell", MINVER_LANGUAGEFILE, "de-DE", True, ",", Nothing)
                LogMgr.TempLogging("03", "Prolog")

                ' read in the configs in the given order via "::" seperated list
                DynDirInit()

                ' set oem logo 
                frmMain.pbOemLogo.Image = AccVb_OemLogo

                ' Assigning the WithEvents field hooks evParamsLoaded, which drives the next
                ' start-up stage.
                m_spfCfg = New cSharedParamFile(AccFileMgr.DynDir.GetMulPath(MPF.MPF_LOCAL_CFG, AccVb_AppFamily & "_VA.cfg"), "<config-encryption-key>", Nothing, Nothing)

            Case PROLOG_STATES.PS_CFGLOADED
                Dim sHostTabName As String

                ' first load the hosttab
                TelveRen.TcpMgr.Init(System.Text.Encoding.GetEncoding(1252), 25)
                ' Registered before HostTab.Check so the host table can ask for the local port and
                ' password and report when it is ready.
                AddHandler TelveRen.HostTab.evGetLocalPort, AddressOf HosttabNeedsLocalPortHandler
                AddHandler TelveRen.HostTab.evGetLocalPwd, AddressOf HosttabNeedsLocalPwdHandler
                AddHandler TelveRen.HostTab.evHostTabReady, AddressOf HosttabReadyHandler
                sHostTabName = AccFileMgr.DynDir.GetDirPath(PATHTYPES.PT_NET) & fnameHostTab
                ' The port falls back to "23" when amsrcpport is missing from the config.
                TelveRen.HostTab.Check(sHostTabName, AccFileMgr.DynDir.GetDirPath(PATHTYPES.PT_LANGUAGE) & fnameHostServices, "KI", m_spfCfg.GetValue("amsrcpport", "23"), m_spfCfg.GetValue("amsrcppwd", "<default-rcp-password>"))

            Case PROLOG_STATES.PS_HOSTTABREADY
                'Load the other config parameters
                frmStart.Msg(MultiLang_Row(68, "Konfigurationsdaten laden") & " ...")
                m_spfCfg.Refresh()

                ' Set before the backlog below is drained, because MsgHandler uses this flag to
                ' choose between the command window and the login window.
                m_bParamsGiven = AccVb_CmdLineArgs.ExistValue("alarm") OrElse AccVb_CmdLineArgs.ExistValue("control") OrElse AccVb_CmdLineArgs.ExistValue("acceptalarm") OrElse AccVb_CmdLineArgs.ExistValue("closealarm")
                AccVb_AppIsRunning()

                ' if we have a backlog of messages, copy all messages from the queue to the catch mode log,
                ' not to the real application log because they might be already logged in the catch mode log
                ' before the user had chosen the catch mode log as final log.
                While m_qMsg.Count
                    MsgHandler(Me, m_qMsg.Dequeue)
                End While

                If m_bParamsGiven Then
                    ' go and start the application
                    ' set oem logo (if not done already)
                    frmCmdCtrl.pbOemLogo.Image = AccVb_OemLogo
                    frmCmdCtrl.Show()
                Else
                    ' show login form and wait 
                    frmStart.Msg(MultiLang_Row(69, "Benutzer anmelden") & " ...")
                    frmMain.Show()
                End If
        End Select
        frmStart.Msg(MultiLang_Row(7, "Startphase abgeschlossen") & " ...")
        frmStart.Hide()
        frmStart.ShowInTaskbar = False
    End Sub

    Private Sub AppNameHandler(ByRef s As String)
        ' Case-insensitive match; the name is replaced in place through ByRef.
        Select Case LCase$(s)
            Case "velvarex"
                s = "EBÜS_CommandShell"
        End Select
    End Sub
    Private Sub MsgHandler(ByVal sender As Object, ByRef e As AccVbLib.AccVbLib.MsgEventArgs)
        On Error GoTo ErrHandler
        If AccVb_AppStatus = APPSTATUS.APP_STATUS_STARTED Then
            ' Chr(0) marks a field to be filled in by this handler; here the text is built from
            ' the current Err object.
            If e.sMsg = Chr(0) And Not Err Is Nothing Then e.sMsg = MultiLang_Row(8, "Unerwarteter Fehler Nr.") & " " & Err.Number & ": " & Err.Description & " in " & Err.Source
            If e.sAction = Chr(0) Then e.sAction = MultiLang_Row(9, "Bitte melden Sie den Fehler an support@vendor.example")
            ' The exclamation mark is added only when there is an action text.
            If Len(e.sAction) Then e.sAction += "!"
            If Len(e.sAddInfo) Then e.sMsg += vbLf & e.sAddInfo

            Select Case e.eMsgLevel
                Case MSGLEVEL.MSG_LEVEL_DEBUG
                    LogMgr.LogMsg(Me, e.sModule & ": " & e.sMsg & vbLf & e.sAction, cLogMgr.LT_DEBUGGING)
                Case MSGLEVEL.MSG_LEVEL_INFOS
                    ' the first diplay of a message cleans up the message window
                    LogMgr.LogMsg(Me, e.sModule & ": " & e.sMsg & vbLf & e.sAction, cLogMgr.LT_WARNING)
                    If m_bParamsGiven Then
                        frmCmdCtrl.DisplayInfo(AccVb_AppComponent & " - " & MultiLang_Row(10, "warning from module") & " " & e.sModule & vbLf & e.sMsg & vbLf & vbLf & e.sAction)
                    Else
                        frmMain.Msg(AccVb_AppComponent & " - " & MultiLang_Row(10, "warning from module") & " " & e.sModule & vbLf & e.sMsg & vbLf & vbLf & e.sAction)
                    End If
                Case MSGLEVEL.MSG_LEVEL_ERRORS
                    LogMgr.LogMsg(Me, e.sModule & ": " & e.sMsg & vbLf & e.sAction, cLogMgr.LT_ERROR)
                    If m_bParamsGiven Then
                        frmCmdCtrl.DisplayInfo(AccVb_AppComponent & " - " & MultiLang_Row(11, "error message from module") & " " & e.sModule & vbLf & e.sMsg & vbLf & vbLf & e.sAction)
                    Else
                        frmMain.Msg(AccVb_AppComponent & " - " & MultiLang_Row(11, "error message from module") & " " & e.sModule & vbLf & e.sMsg & vbLf & vbLf & e.sAction)
                    End If
                Case MSGLEVEL.MSG_LEVEL_FATAL
                    LogMgr.LogMsg(Me, e.sModule & ": " & e.sMsg & vbLf & e.sAction, cLogMgr.LT_ERROR)
                    MsgBox(AccVb_AppComponent & " - " & MultiLang_Row(11, "error message from module") & " " & e.sModule & vbLf & e.sMsg & vbLf & vbLf & e.sAction)
                    ' Avoids starting a second termination while the application is already
                    ' ending.
                    If AccVb_AppStatus <> APPSTATUS.APP_STATUS_ENDING Then
                        TerminateHandler("Fatal Error")
                    End If
            End Select
        Else
            ' add message to the message queue, will be later processed
            ' when global initialization has been completed
            m_qMsg.Enqueue(e)
        End If
        ' Queued messages are also marked processed, so the sender does not handle them itself.
        e.bProcessed = True
        Exit Sub

ErrHandler:
        MsgBox(MultiLang_Row(12, "Fehler in") & " cApp.Msg:" & vbLf & Err.Number & ": " & Err.Description)
        ' Resume Next continues after the failing statement, so the message is still marked
        ' processed.
        Resume Next
    End Sub
    ''' <summary>
    ''' Releases the config and shuts down multipoint file access before the forms close; End then
    ''' stops the process at once.
    ''' </summary>
    Private Sub TerminateHandler(ByVal sCause As String)
        m_spfCfg = Nothing
        cMultipointFileX.MPF_Shutdown()
        ' close all forms, including the invisible main form
        If (frmMain.Created) Then
            frmMain.Close()
        End If
        If (frmCmdCtrl.Created) Then
            frmCmdCtrl.Close()
        End If

        frmStart.Close()
        End
    End Sub

    Private Sub HosttabNeedsLocalPortHandler(ByRef sPort As String)
        sPort = frmConfig.tbRcpListenPort.Text
    End Sub
    Private Sub HosttabNeedsLocalPwdHandler(ByRef sPwd As String)
        sPwd = frmConfig.tbRcpPwd.Text
    End Sub
    ''' <summary>
    ''' Stores the local host reported by the host table, then continues start-up.
    ''' </summary>
    Private Sub HosttabReadyHandler(ByVal sHostName As String, ByVal sHostIp As String)
        ' name the host according to its role in the application
        m_sHostName = sHostName
        m_sHostIp = sHostIp

        ' go processing the start sequence
        Prolog(PROLOG_STATES.PS_HOSTTABREADY)

    End Sub

    ' Call this function like this to change the value of a parameter
    ' that is automatically saved:
    '     Call CommandApp.ChangeParam("MyParamName", MyParamValue)
    Public Sub ChangeParam(ByVal sName As String, ByVal sValue As String)
        ' Changes are ignored before the config exists or after termination has released it.
        If m_spfCfg Is Nothing Then Exit Sub
        m_spfCfg.ChangeParam(sName, sValue, False)
    End Sub

    Private Sub m_spfCfg_ParamsLoaded() Handles m_spfCfg.evParamsLoaded
        Prolog(PROLOG_STATES.PS_CFGLOADED)
    End Sub
    Private Sub m_spfCfg_ParamChanged(ByVal sName As String, ByVal sValue As String) Handles m_spfCfg.evParamChanged
        ' The RCP password is never written to the log in clear text.
        AccVbLib.LogMgr.LogMsg(Me, "Config Param Changed: " & sName & "=" & If(sName = "amsrcppwd", "***", sValue), cLogMgr.LT_DEBUGGING_DETAILS)

        ' Config fields are updated only once start-up has completed.
        If AccVb_AppStatus <> APPSTATUS.APP_STATUS_STARTED Then Exit Sub

        Select Case sName
            Case "amsrcpport"
                If AccVb_String2Int32(frmConfig.tbRcpListenPort.Text) <> AccVb_String2Int32(sValue) Then frmConfig.tbRcpListenPort.Text = AccVb_String2Int32(sValue)
            Case "amsrcppwd"
                frmConfig.tbRcpPwd.Text = sValue
        End Select
    End Sub

End Class
