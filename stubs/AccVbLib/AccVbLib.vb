' Stand-in for the maker's shared library (AccVbLib), which cannot be had: the non-UI module members
' (application life, messages, command line, strings, files, versions) that the parts call.
' The members for windows, display, clipboard and languages are in AccVbLib.Ui.vb.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Module AccVbLib

#Region "enums and constants"

    ''' <summary>
    ''' State of the application. The parts use several names for one state; they share its value.
    ''' The order matters: a state up to APPSTATUS_Closing still serves requests.
    ''' </summary>
    Public Enum APPSTATUS
        APP_STATUS_STARTING = 0             ' before AccVb_AppIsRunning
        APP_STATUS_STARTED = 1              ' running
        AS_RUNNING = APP_STATUS_STARTED
        APPSTAT_RUNNING = APP_STATUS_STARTED
        APP_STATUS_ENDING = 2               ' AccVb_Terminate has begun
        APPSTATUS_STOPPING = APP_STATUS_ENDING
        APPSTATUS_CLOSING = APP_STATUS_ENDING
        APPSTATUS_TERMINATING = APP_STATUS_ENDING
        APP_EMERGENCY_CLOSING = APP_STATUS_ENDING
        VB_APP_CLOSING = APP_STATUS_ENDING
        PROG_TERMINATE = APP_STATUS_ENDING
        APP_STATUS_ENDED = 3                ' evTerminate handlers have run
        APPSTATUS_STOPPED = APP_STATUS_ENDED
        APPSTAT_FINISHED = APP_STATUS_ENDED
    End Enum
    Public Const APPSTATUS_Closing As Integer = APPSTATUS.APP_STATUS_ENDING

    ''' <summary>
    ''' Level of a message given to AccVb_Msg. Debug messages are only logged, the others shown.
    ''' </summary>
    Public Enum MSGLEVEL
        MSG_LEVEL_DEBUG = cLogMgr.LT_DEBUGGING      ' also passed as a log entry type
        LOG_VERBOSE = MSG_LEVEL_DEBUG
        MSG_LEVEL_INFOS = 4                 ' informations and warnings
        LOG_MSG = MSG_LEVEL_INFOS
        MSG_WARNING = MSG_LEVEL_INFOS
        ML_WARNING = MSG_LEVEL_INFOS
        MSG_LEVEL_ERRORS = 5
        ML__Error = MSG_LEVEL_ERRORS
        MSG_ERROR = MSG_LEVEL_ERRORS
        MSGERROR = MSG_LEVEL_ERRORS
        [ERROR] = MSG_LEVEL_ERRORS
        ERR = MSG_LEVEL_ERRORS
        MSG_LEVEL_FATAL = 6                 ' exceptions
        MSGFATAL = MSG_LEVEL_FATAL
        EXCEPTION = MSG_LEVEL_FATAL
    End Enum
    Public Const MSGLEVEL_Warning As Integer = MSGLEVEL.MSG_LEVEL_INFOS
    Public Const MSGLEVEL_Error As Integer = MSGLEVEL.MSG_LEVEL_ERRORS

    ''' <summary>
    ''' How a message is to be accepted by the user.
    ''' </summary>
    Public Enum MSG_ACCEPTSTAT
        MSGACCEPT_NONE = 0                  ' no acceptance asked for
        MSG_ACCEPTSTAT_DEFAULT = 1          ' the user closes the message
        DEBUG_LASTINFO = MSG_ACCEPTSTAT_DEFAULT
        G5 = MSG_ACCEPTSTAT_DEFAULT
        MSGACCEPT_SRCHERR = 2               ' the user closes the message and looks for the cause
        MSG_ACCEPTSTAT_OK = 3               ' the user confirms with OK
        [EXIT] = 4                          ' the user confirms, the current action ends
        MSG_AUTOACCEPT = 5                  ' the message closes itself after a while
    End Enum
    Public Const MSG_ACCEPTSTAT_Ok As Integer = MSG_ACCEPTSTAT.MSG_ACCEPTSTAT_OK

    ' Log entry types under the names the parts use (values: cLogMgr).
    Public Enum LOG_LEVELS
        LOGLEVEL_ERROR = cLogMgr.LT_ERROR
    End Enum
    Public Enum MsgBox_MsgLevel
        Important = cLogMgr.LT_WELL_NOTED
        Warning = cLogMgr.LT_WARNING
    End Enum
    Public Enum LogMsgType
        LOG_DEV_ERROR = cLogMgr.LT_ERROR
    End Enum
    Public Enum cLOGMGR_MSGCLASS
        LOGMGR_MSGCLASS_INFO_2 = cLogMgr.LT_NOTICE
        LOGMGR_MSGCLASS_ERROR_0 = cLogMgr.LT_FATAL
        LOGMGR_MSGCLASS_ERROR_1 = cLogMgr.LT_ERROR
        LOGMGR_MSGCLASS_ERROR_2 = cLogMgr.LT_WARNING
    End Enum
    Public Const LOG_WELL_NOTED As Integer = cLogMgr.LT_WELL_NOTED
    Public Const LOG_ERROR As Integer = cLogMgr.LT_ERROR
    Public Const LOG_NOTICE As Integer = cLogMgr.LT_NOTICE
    Public Const LOG_FATAL_ERROR As Integer = cLogMgr.LT_FATAL
    Public Const LOG_DEBUG As Integer = cLogMgr.LT_DEBUGGING

    ''' <summary>
    ''' Version of the library's interface; AccVb_CheckInterfaceVersion compares the callers' version with it.
    ''' </summary>
    Public Const ACCVB_INTERFACE_VERSION As Integer = 9

#End Region

#Region "events"

    ''' <summary>
    ''' Raised by AccVb_Msg; a handler that shows or stores the message sets e.bProcessed, else the library shows it.
    ''' </summary>
    Public Event evMsg(ByVal sender As Object, ByRef e As MsgEventArgs)
    ''' <summary>
    ''' Raised by AccVb_Terminate after the status has become APP_STATUS_ENDING.
    ''' </summary>
    Public Event evTerminate(ByVal sCause As String)
    ''' <summary>
    ''' Asks the application for its own spelling of a name of the library (e.g. the application family).
    ''' </summary>
    Public Event evAppSpecificNames(ByRef sName As String)
    Public Event evLogin(ByVal sUsrName As String)
    Public Event evLogout(ByVal sUsrName As String)

    ''' <summary>
    ''' The message given to evMsg. Chr(0) in sMsg or sAction means "fill in the default".
    ''' </summary>
    Public Class MsgEventArgs
        Inherits EventArgs
        Public sModule As String
        Public sMsg As String
        Public sAction As String
        Public sAddInfo As String
        Public sMsgKey As String
        Public eMsgLevel As MSGLEVEL
        Public eAcceptStat As MSG_ACCEPTSTAT
        Public oOwner As Object
        Public bProcessed As Boolean = False
    End Class

#End Region

#Region "application"

    Private m_eAppStatus As APPSTATUS = APPSTATUS.APP_STATUS_STARTING
    Private m_sAppFamily As String = "velvarex"
    Private m_sAppComponent As String = ""
    Private m_sMinVerLanguageFile As String = ""      ' minimum version of the language files (AccVb_Init)
    Private m_bSilentMode As Boolean = False
    Private m_sCmdLineSeparator As String = ";"
    Private m_oCmdLineArgs As cStringList = Nothing
    Private m_sOemLogoFile As String = ""
    Private m_imgOemLogo As Image = Nothing
    Private m_oMsgTarget As Control = Nothing            ' the UI thread's control that messages are shown through
    Private m_dtLastUserAction As Date = Date.MinValue
    Private m_i64LastUniqueId As Long = 0
    Private ReadOnly m_oUniqueLock As New Object

    ''' <summary>
    ''' The one log of the application.
    ''' </summary>
    Public LogMgr As New cLogMgr
    ''' <summary>
    ''' The one timer manager of the application.
    ''' </summary>
    Public TimerMgr As New frmTimerMgr

    ''' <summary>
    ''' Initialises the library: component name, minimum version of the language files, language,
    ''' log file on/off, separator of the command line items and (optional) a control of the UI thread
    ''' through which messages from other threads are shown. "lang=" and "loglevel=" on the command
    ''' line override the language and the log level.
    ''' </summary>
    Public Sub AccVb_Init(ByVal sAppComponent As String, ByVal sMinVerLanguageFile As String, ByVal sLanguage As String,
                          Optional ByVal bLogFile As Boolean = True, Optional ByVal sCmdLineSeparator As String = ";",
                          Optional ByVal oUiControl As Object = Nothing)
        If Len(sAppComponent) Then m_sAppComponent = sAppComponent
        m_sMinVerLanguageFile = sMinVerLanguageFile
        If Len(sCmdLineSeparator) Then m_sCmdLineSeparator = sCmdLineSeparator
        m_oCmdLineArgs = Nothing
        If TypeOf oUiControl Is Control Then m_oMsgTarget = DirectCast(oUiControl, Control)
        LogMgr.LogFileEnabled = bLogFile

        ' the application may give the family its own name
        Dim sFamily As String = m_sAppFamily
        RaiseEvent evAppSpecificNames(sFamily)
        If Len(sFamily) Then m_sAppFamily = sFamily

        If AccVb_CmdLineArgs.ExistValue("loglevel") Then LogMgr.MaxLogEntryType = AccVb_String2Int32(AccVb_CmdLineArgs.GetValue("loglevel"))
        If AccVb_CmdLineArgs.ExistValue("lang") Then sLanguage = AccVb_CmdLineArgs.GetValue("lang")
        If Len(sLanguage) Then AccVb_Language = sLanguage

        LogMgr.LogMsg("AccVbLib", "AccVb_Init: " & m_sAppFamily & " " & m_sAppComponent & " (" & AccVb_ExeName & ", " & AccVb_GetAppBits() & " bit), language " &
                      AccVb_Language & ", command line '" & AccVb_CmdLineArgs.sList & "'", cLogMgr.LT_WELL_NOTED)
    End Sub

    ''' <summary>
    ''' Reports (log and message) when a caller was built for another interface version of the library.
    ''' </summary>
    Public Function AccVb_CheckInterfaceVersion(ByVal sCaller As String, ByVal iVersion As Integer) As Boolean
        If iVersion = ACCVB_INTERFACE_VERSION Then Return True
        AccVb_Msg("AccVbLib", MSGLEVEL.MSG_LEVEL_ERRORS, "AccVbLib", "'" & sCaller & "' was built for interface version " & iVersion &
                  " of AccVbLib, this is version " & ACCVB_INTERFACE_VERSION & ".", "")
        Return False
    End Function

    ''' <summary>
    ''' Checks that a file exists and is not older than sMinVersion (a version "a.b.c.d" compared with the file version,
    ''' or a date "yyyyMMdd" compared with the file's date). Returns False when it is missing or too old.
    ''' </summary>
    Public Function AccVb_CheckFileVersion(ByVal sFilePath As String, ByVal sMinVersion As String,
                                           Optional ByVal bMsg As Boolean = False, Optional ByVal bTerminate As Boolean = False,
                                           Optional ByVal bLog As Boolean = True, Optional ByVal bMissingIsOk As Boolean = False) As Boolean
        Dim sProblem As String = ""
        Try
            If Not File.Exists(sFilePath) Then
                If bMissingIsOk Then Return True
                sProblem = "File '" & sFilePath & "' not found"
            ElseIf InStr(sMinVersion, ".") Then
                Dim sVer As String = FileVersionInfo.GetVersionInfo(sFilePath).FileVersion
                If Not AccVb_CheckVersion(sVer, sMinVersion, 4) Then sProblem = "File '" & sFilePath & "' has version " & sVer & ", at least " & sMinVersion & " is needed"
            ElseIf Len(sMinVersion) Then
                Dim sDate As String = File.GetLastWriteTime(sFilePath).ToString("yyyyMMdd")
                If String.CompareOrdinal(sDate, sMinVersion) < 0 Then sProblem = "File '" & sFilePath & "' is of " & sDate & ", at least " & sMinVersion & " is needed"
            End If
        Catch ex As Exception
            sProblem = "Version of '" & sFilePath & "' not readable: " & ex.Message
        End Try
        If sProblem.Length = 0 Then Return True
        If bLog Then LogMgr.LogMsg("AccVbLib", "AccVb_CheckFileVersion: " & sProblem, cLogMgr.LT_WARNING)
        If bMsg Then AccVb_Msg("AccVbLib", MSGLEVEL.MSG_LEVEL_ERRORS, "AccVbLib", sProblem, "")
        If bTerminate Then AccVb_Terminate(sProblem)
        Return False
    End Function

    ''' <summary>
    ''' The start-up is complete: the status becomes APP_STATUS_STARTED at once.
    ''' </summary>
    Public Sub AccVb_AppIsRunning()
        If m_eAppStatus <> APPSTATUS.APP_STATUS_STARTING Then Exit Sub
        m_eAppStatus = APPSTATUS.APP_STATUS_STARTED
        LogMgr.LogMsg("AccVbLib", "Application is running", cLogMgr.LT_WELL_NOTED)
    End Sub

    ''' <summary>
    ''' Ends the application: the status becomes APP_STATUS_ENDING, evTerminate is raised, then the process ends.
    ''' A call while the application is already ending returns at once.
    ''' </summary>
    Public Sub AccVb_Terminate(ByVal sCause As String)
        If m_eAppStatus >= APPSTATUS.APP_STATUS_ENDING Then Exit Sub
        m_eAppStatus = APPSTATUS.APP_STATUS_ENDING
        LogMgr.LogMsg("AccVbLib", "AccVb_Terminate: " & sCause, cLogMgr.LT_WELL_NOTED)
        Try
            RaiseEvent evTerminate(sCause)
        Catch ex As Exception
            LogMgr.LogMsg("AccVbLib", "AccVb_Terminate: evTerminate handler failed: " & ex.ToString, cLogMgr.LT_ERROR)
        End Try
        m_eAppStatus = APPSTATUS.APP_STATUS_ENDED
        LogMgr.LogMsg("AccVbLib", "Application ends", cLogMgr.LT_WELL_NOTED)
        Environment.Exit(0)
    End Sub

    Public ReadOnly Property AccVb_AppStatus() As APPSTATUS
        Get
            Return m_eAppStatus
        End Get
    End Property

    ''' <summary>
    ''' Family (product line) of the application; the application may rename it through evAppSpecificNames.
    ''' </summary>
    Public ReadOnly Property AccVb_AppFamily() As String
        Get
            Return m_sAppFamily
        End Get
    End Property

    ''' <summary>
    ''' Component name given to AccVb_Init, else the name of the executable.
    ''' </summary>
    Public ReadOnly Property AccVb_AppComponent() As String
        Get
            If Len(m_sAppComponent) Then Return m_sAppComponent
            Return Path.GetFileNameWithoutExtension(AccVb_ExeName)
        End Get
    End Property

    ''' <summary>
    ''' File name of the running executable.
    ''' </summary>
    Public ReadOnly Property AccVb_ExeName() As String
        Get
            Dim oAsm As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
            If oAsm IsNot Nothing Then Return Path.GetFileName(oAsm.Location)
            Return Path.GetFileName(Environment.GetCommandLineArgs()(0))
        End Get
    End Property

    ''' <summary>
    ''' Name of the application as shown to users: family and component.
    ''' </summary>
    Public Function AccVb_GetAppName() As String
        Return AccVb_AppFamily & "_" & AccVb_AppComponent
    End Function

    ''' <summary>
    ''' True: no message windows (messages only go to the log).
    ''' </summary>
    Public Property AccVb_SilentMode() As Boolean
        Get
            Return m_bSilentMode
        End Get
        Set(ByVal value As Boolean)
            m_bSilentMode = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the language folder and the OEM logo file (the parts play no sounds, so the sounds folder is not kept).
    ''' </summary>
    Public Sub AccVb_SetBasePathes(ByVal sBasePathLanguageFiles As String, Optional ByVal sBasePathSounds As String = "", Optional ByVal sOemLogoFile As String = "")
        AccVb_BasePathLanguageFiles = sBasePathLanguageFiles
        If Not String.Equals(m_sOemLogoFile, sOemLogoFile) Then
            m_sOemLogoFile = sOemLogoFile
            m_imgOemLogo = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The OEM logo from the file given to AccVb_SetBasePathes; Nothing when there is none.
    ''' </summary>
    Public ReadOnly Property AccVb_OemLogo() As Image
        Get
            If m_imgOemLogo Is Nothing AndAlso Len(m_sOemLogoFile) AndAlso File.Exists(m_sOemLogoFile) Then
                Try
                    ' a copy, so the file stays free
                    Using img As Image = Image.FromFile(m_sOemLogoFile)
                        m_imgOemLogo = New Bitmap(img)
                    End Using
                Catch ex As Exception
                    LogMgr.LogMsg("AccVbLib", "OEM logo '" & m_sOemLogoFile & "' not readable: " & ex.Message, cLogMgr.LT_WARNING)
                End Try
            End If
            Return m_imgOemLogo
        End Get
    End Property

    ''' <summary>
    ''' The process arguments, an item each; within an argument the separator given to AccVb_Init starts another item
    ''' only before "key=", so that a value keeps its separators. The value of an item is the text after its first "=".
    ''' </summary>
    Public ReadOnly Property AccVb_CmdLineArgs() As cStringList
        Get
            If m_oCmdLineArgs Is Nothing Then
                Dim asArgs() As String = Environment.GetCommandLineArgs()
                m_oCmdLineArgs = New cStringList("", m_sCmdLineSeparator, "=")
                For i As Integer = 1 To asArgs.Length - 1
                    For Each sItem As String In Regex.Split(asArgs(i), Regex.Escape(m_sCmdLineSeparator) & "(?=\w+=)")
                        m_oCmdLineArgs.AddItem(sItem)
                    Next
                Next
            End If
            Return m_oCmdLineArgs
        End Get
    End Property

    ''' <summary>
    ''' Notes the time of the user's last action (logged with the next message).
    ''' </summary>
    Public Sub AccVb_AnnounceUserAction()
        m_dtLastUserAction = Now
    End Sub

    Public Sub AccVb_RaiseEventLogin(ByVal sUsrName As String)
        LogMgr.LogMsg("AccVbLib", "User '" & sUsrName & "' logged in", cLogMgr.LT_NOTICE)
        RaiseEvent evLogin(sUsrName)
    End Sub

    Public Sub AccVb_RaiseEventLogout(ByVal sUsrName As String)
        LogMgr.LogMsg("AccVbLib", "User '" & sUsrName & "' logged out", cLogMgr.LT_NOTICE)
        RaiseEvent evLogout(sUsrName)
    End Sub

    ''' <summary>
    ''' Bits of the running process (32/64).
    ''' </summary>
    Public Function AccVb_GetAppBits() As Integer
        Return If(Environment.Is64BitProcess, 64, 32)
    End Function

    ''' <summary>
    ''' Bits of the operating system (32/64).
    ''' </summary>
    Public Function AccVb_GetOsBits() As Integer
        Return If(Environment.Is64BitOperatingSystem, 64, 32)
    End Function

    ''' <summary>
    ''' Number of monitors.
    ''' </summary>
    Public ReadOnly Property AccVb_RealMonitors() As Integer
        Get
            Return Screen.AllScreens.Length
        End Get
    End Property

    ''' <summary>
    ''' Text encoding of the protocols and files (Windows-1252).
    ''' </summary>
    Public ReadOnly Property AccVb_Encoding() As Encoding
        Get
            Return Encoding.GetEncoding(1252)
        End Get
    End Property

#End Region

#Region "messages"

    ' open message windows by message key: a repeated message updates its window instead of opening another one
    Private ReadOnly m_dicMsgForms As New Dictionary(Of String, Form)

    ''' <summary>
    ''' Gives a message to the application (evMsg). When no handler marks it processed, it is logged and,
    ''' except for debug messages and in silent mode, shown in a window that does not wait for the user.
    ''' Chr(0) in sMsg or sAction asks for the default text. sMsgKey names the message: a repeated message
    ''' with the same key updates its open window. bLog/bShow are taken for the callers' sake; the stand-in
    ''' decides by the level.
    ''' </summary>
    Public Sub AccVb_Msg(ByVal oSender As Object, ByVal eMsgLevel As Integer, ByVal sModule As String, ByVal sMsg As String,
                         Optional ByVal sAction As String = vbNullChar, Optional ByVal oOwner As Object = Nothing,
                         Optional ByVal sAddInfo As String = "", Optional ByVal sMsgKey As String = "",
                         Optional ByVal eAcceptStat As Integer = MSG_ACCEPTSTAT.MSG_ACCEPTSTAT_DEFAULT,
                         Optional ByVal bLog As Boolean = True, Optional ByVal bShow As Boolean = True)
        Dim e As New MsgEventArgs
        e.sModule = If(sModule, "")
        e.sMsg = If(sMsg, "")
        e.sAction = If(sAction, "")
        e.sAddInfo = If(sAddInfo, "")
        e.sMsgKey = If(sMsgKey, "")
        e.eMsgLevel = CType(eMsgLevel, MSGLEVEL)
        e.eAcceptStat = CType(eAcceptStat, MSG_ACCEPTSTAT)
        e.oOwner = oOwner
        Try
            RaiseEvent evMsg(oSender, e)
        Catch ex As Exception
            LogMgr.LogMsg("AccVbLib", "AccVb_Msg: evMsg handler failed: " & ex.ToString, cLogMgr.LT_ERROR)
        End Try
        If e.bProcessed Then Exit Sub

        If e.sMsg = vbNullChar Then e.sMsg = "Unexpected error"
        If e.sAction = vbNullChar Then e.sAction = "Please report this error to your system administrator"
        Dim sText As String = e.sMsg
        If Len(e.sAction) Then sText &= vbCrLf & vbCrLf & e.sAction
        If Len(e.sAddInfo) Then sText &= vbCrLf & vbCrLf & e.sAddInfo

        Dim iLogType As Integer
        Select Case e.eMsgLevel
            Case MSGLEVEL.MSG_LEVEL_DEBUG : iLogType = cLogMgr.LT_DEBUGGING
            Case MSGLEVEL.MSG_LEVEL_ERRORS : iLogType = cLogMgr.LT_ERROR
            Case MSGLEVEL.MSG_LEVEL_FATAL : iLogType = cLogMgr.LT_FATAL
            Case Else : iLogType = cLogMgr.LT_WARNING
        End Select
        LogMgr.LogMsg(oSender, "Message from " & e.sModule & If(Len(e.sMsgKey), " [" & e.sMsgKey & "]", "") & ": " & sText, iLogType)
        If m_dtLastUserAction <> Date.MinValue Then LogMgr.LogMsg(oSender, "Last user action at " & DateAndTimeLib.DAT_DateTimeToDisplayFormat(m_dtLastUserAction), cLogMgr.LT_DEBUGGING)

        If m_bSilentMode OrElse e.eMsgLevel = MSGLEVEL.MSG_LEVEL_DEBUG OrElse m_eAppStatus >= APPSTATUS.APP_STATUS_ENDED Then Exit Sub
        Dim sTitle As String = AccVb_AppComponent & " - " & e.eMsgLevel.ToString() & " - " & e.sModule
        Dim oTarget As Control = m_oMsgTarget
        If oTarget Is Nothing AndAlso Application.OpenForms.Count > 0 Then oTarget = Application.OpenForms(0)
        Try
            If oTarget IsNot Nothing AndAlso Not oTarget.IsDisposed AndAlso oTarget.IsHandleCreated AndAlso oTarget.InvokeRequired Then
                oTarget.BeginInvoke(New Action(Of String, String, String)(AddressOf ShowMsgWindow), sText, sTitle, e.sMsgKey)
            Else
                ShowMsgWindow(sText, sTitle, e.sMsgKey)
            End If
        Catch ex As Exception
            LogMgr.LogMsg("AccVbLib", "AccVb_Msg: message window failed: " & ex.ToString, cLogMgr.LT_ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the message in a text window that does not wait for the user; a message with the key of an open window replaces its text.
    ''' </summary>
    Private Sub ShowMsgWindow(ByVal sText As String, ByVal sTitle As String, ByVal sMsgKey As String)
        Dim frm As Form = Nothing
        SyncLock m_dicMsgForms
            If Len(sMsgKey) AndAlso m_dicMsgForms.TryGetValue(sMsgKey, frm) AndAlso Not frm.IsDisposed Then
                Dim frmText As frmTextDisplay = DirectCast(frm, frmTextDisplay)
                frmText.rtb.Text = sText
                frmText.Text = sTitle
                AccVb_Display(frmText, True, 0, 0, False)
                Exit Sub
            End If
        End SyncLock
        frm = AccVb_TextDisplay(sText, sTitle, -30, -80, 0, 0, True, 0D)
        If Len(sMsgKey) Then
            SyncLock m_dicMsgForms
                m_dicMsgForms(sMsgKey) = frm
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Reports a programming error (log and error message) and returns.
    ''' </summary>
    Public Sub AccVb_AppError(ByVal sModule As String, ByVal sMsg As String)
        AccVb_Msg("AccVbLib", MSGLEVEL.MSG_LEVEL_ERRORS, sModule, "Internal error: " & sMsg, vbNullChar, Nothing, AccVb_GetCurrentStacktrace())
    End Sub

    ''' <summary>
    ''' Stack of the caller, one frame a line.
    ''' </summary>
    Public Function AccVb_GetCurrentStacktrace() As String
        Return New StackTrace(1, True).ToString()
    End Function

    ''' <summary>
    ''' Text of an exception: its message and those of its inner exceptions, with the stack when bWithStack.
    ''' </summary>
    Public Function AccVb_ToString(ByVal ex As Exception, Optional ByVal bWithStack As Boolean = True) As String
        If ex Is Nothing Then Return ""
        If bWithStack Then Return ex.ToString()
        Dim sb As New StringBuilder(ex.GetType().Name & ": " & ex.Message)
        Dim exInner As Exception = ex.InnerException
        While exInner IsNot Nothing
            sb.Append(" -> " & exInner.GetType().Name & ": " & exInner.Message)
            exInner = exInner.InnerException
        End While
        Return sb.ToString()
    End Function

#End Region

#Region "strings"

    ''' <summary>
    ''' Integer value of s; 0 when s is no number.
    ''' </summary>
    Public Function AccVb_String2Int32(ByVal s As String) As Integer
        Dim i As Integer
        If s Is Nothing Then Return 0
        If Integer.TryParse(s.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, i) Then Return i
        Return 0
    End Function

    ''' <summary>
    ''' Long value of s; 0 when s is no number.
    ''' </summary>
    Public Function AccVb_String2Int64(ByVal s As String) As Long
        Dim i64 As Long
        If s Is Nothing Then Return 0
        If Long.TryParse(s.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, i64) Then Return i64
        Return 0
    End Function

    ''' <summary>
    ''' Part of s from the 0-based iStart, iLen characters (-1 = the rest). Never throws: a start outside s gives "".
    ''' </summary>
    Public Function AccVb_Substring(ByVal s As String, ByVal iStart As Integer, ByVal iLen As Integer) As String
        If s Is Nothing OrElse iStart < 0 OrElse iStart >= s.Length Then Return ""
        If iLen < 0 OrElse iStart + iLen > s.Length Then iLen = s.Length - iStart
        Return s.Substring(iStart, iLen)
    End Function

    ''' <summary>
    ''' s from the 0-based iStart to its end; a negative iStart drops that many characters at the end ("x.ucl", -4 gives "x").
    ''' </summary>
    Public Function AccVb_Substring(ByVal s As String, ByVal iStart As Integer) As String
        If s Is Nothing Then Return ""
        If iStart < 0 Then Return s.Substring(0, Math.Max(0, s.Length + iStart))
        Return AccVb_Substring(s, iStart, -1)
    End Function

    ''' <summary>
    ''' 1-based position of the first occurrence of any of asFind in s from the 1-based iStart; 0 when none occurs.
    ''' </summary>
    Public Function AccVb_InstrMultiple(ByVal iStart As Integer, ByVal s As String, ByVal asFind() As String) As Integer
        Dim iBest As Integer = 0
        If s Is Nothing OrElse asFind Is Nothing Then Return 0
        If iStart < 1 Then iStart = 1
        If iStart > s.Length Then Return 0
        For Each sFind As String In asFind
            If Len(sFind) = 0 Then Continue For
            Dim iPos As Integer = s.IndexOf(sFind, iStart - 1, StringComparison.Ordinal) + 1
            If iPos > 0 AndAlso (iBest = 0 OrElse iPos < iBest) Then iBest = iPos
        Next
        Return iBest
    End Function

    ''' <summary>
    ''' Makes s safe for one line of a log or a protocol: backslash, TAB, CR, LF and other control characters
    ''' become escapes (\\, \t, \r, \n, \xHH). AccVb_DeEscaping reverses it.
    ''' </summary>
    Public Function AccVb_Escaping(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Dim sb As New StringBuilder(s.Length + 8)
        For Each c As Char In s
            Select Case c
                Case "\"c : sb.Append("\\")
                Case ControlChars.Tab : sb.Append("\t")
                Case ControlChars.Cr : sb.Append("\r")
                Case ControlChars.Lf : sb.Append("\n")
                Case Else
                    If AscW(c) < 32 OrElse AscW(c) = 127 Then
                        sb.Append("\x" & AscW(c).ToString("X2"))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Reverses AccVb_Escaping; an unknown escape is kept as it is.
    ''' </summary>
    Public Function AccVb_DeEscaping(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Dim sb As New StringBuilder(s.Length)
        Dim i As Integer = 0
        While i < s.Length
            Dim c As Char = s(i)
            If c = "\"c AndAlso i + 1 < s.Length Then
                Select Case s(i + 1)
                    Case "\"c : sb.Append("\"c) : i += 2 : Continue While
                    Case "t"c : sb.Append(ControlChars.Tab) : i += 2 : Continue While
                    Case "r"c : sb.Append(ControlChars.Cr) : i += 2 : Continue While
                    Case "n"c : sb.Append(ControlChars.Lf) : i += 2 : Continue While
                    Case "x"c
                        Dim iCode As Integer
                        If i + 3 < s.Length AndAlso Integer.TryParse(s.Substring(i + 2, 2), Globalization.NumberStyles.HexNumber, Nothing, iCode) Then
                            sb.Append(ChrW(iCode)) : i += 4 : Continue While
                        End If
                End Select
            End If
            sb.Append(c)
            i += 1
        End While
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Two hex digits for each character of s (Windows-1252 byte).
    ''' </summary>
    Public Function AccVb_String2Hex(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Dim sb As New StringBuilder(s.Length * 2)
        For Each by As Byte In AccVb_Encoding.GetBytes(s)
            sb.Append(by.ToString("X2"))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Bytes of a hex text. Blanks, line ends and trailing NULs are skipped; no bytes when the text holds anything else
    ''' or an odd number of digits (bLogErrors: such a text is logged).
    ''' </summary>
    Public Function AccVb_Hex2aByte(ByVal sHex As String, Optional ByVal bLogErrors As Boolean = False) As Byte()
        If sHex Is Nothing Then Return Nothing
        Dim s As String = sHex.TrimEnd(ControlChars.NullChar).Replace(" ", "").Replace(vbCr, "").Replace(vbLf, "").Replace(vbTab, "")
        If s.Length Mod 2 <> 0 Then
            If bLogErrors Then LogMgr.LogMsg("AccVbLib", "AccVb_Hex2aByte: odd number of hex digits in '" & AccVb_Substring(s, 0, 80) & "'", cLogMgr.LT_WARNING)
            Return New Byte() {}
        End If
        Dim aby(s.Length \ 2 - 1) As Byte
        For i As Integer = 0 To aby.Length - 1
            If Not Byte.TryParse(s.Substring(i * 2, 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, aby(i)) Then
                If bLogErrors Then LogMgr.LogMsg("AccVbLib", "AccVb_Hex2aByte: no hex text: '" & AccVb_Substring(s, 0, 80) & "'", cLogMgr.LT_WARNING)
                Return New Byte() {}
            End If
        Next
        Return aby
    End Function

    ''' <summary>
    ''' Lowercase hex MD5 of the Windows-1252 bytes of s.
    ''' </summary>
    Public Function AccVb_MD5string(ByVal s As String) As String
        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
            Dim sb As New StringBuilder(32)
            For Each by As Byte In md5.ComputeHash(AccVb_Encoding.GetBytes(If(s, "")))
                sb.Append(by.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Version text in the form "a.b.c.d" (missing parts 0, non-digits dropped).
    ''' </summary>
    Public Function AccVb_UniformVersion(ByVal sVersion As String) As String
        Dim ai() As Integer = VersionParts(sVersion)
        Return ai(0) & "." & ai(1) & "." & ai(2) & "." & ai(3)
    End Function

    ''' <summary>
    ''' True when sVersion is at least sMinVersion in its first iParts parts (1: major only, 4: all).
    ''' </summary>
    Public Function AccVb_CheckVersion(ByVal sVersion As String, ByVal sMinVersion As String, Optional ByVal iParts As Integer = 4) As Boolean
        Dim aiVer() As Integer = VersionParts(sVersion)
        Dim aiMin() As Integer = VersionParts(sMinVersion)
        If iParts < 1 Then iParts = 1
        If iParts > 4 Then iParts = 4
        For i As Integer = 0 To iParts - 1
            If aiVer(i) > aiMin(i) Then Return True
            If aiVer(i) < aiMin(i) Then Return False
        Next
        Return True
    End Function

    Private Function VersionParts(ByVal sVersion As String) As Integer()
        Dim ai(3) As Integer
        Dim asParts() As String = If(sVersion, "").Split("."c, ","c)
        For i As Integer = 0 To Math.Min(3, asParts.Length - 1)
            Dim sDigits As New StringBuilder
            For Each c As Char In asParts(i)
                If Char.IsDigit(c) Then sDigits.Append(c)
            Next
            ai(i) = AccVb_String2Int32(sDigits.ToString())
        Next
        Return ai
    End Function

    ''' <summary>
    ''' CRLF and CR become LF.
    ''' </summary>
    Public Function AccVb_NormalizeLineEndingsToLf(ByVal s As String, Optional ByVal bTrimEnd As Boolean = False) As String
        If s Is Nothing Then Return ""
        s = s.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        If bTrimEnd Then s = s.TrimEnd(ControlChars.Lf)
        Return s
    End Function

    ''' <summary>
    ''' Every line break (CRLF, CR, LF) becomes sLineBreak.
    ''' </summary>
    Public Function AccVb_NormalizeLineBreaks(ByVal s As String, Optional ByVal sLineBreak As String = vbCrLf) As String
        Return AccVb_NormalizeLineEndingsToLf(s).Replace(vbLf, sLineBreak)
    End Function

    ''' <summary>
    ''' Breaks lines longer than iMaxLength (at the last blank before the limit, else hard) with CRLF.
    ''' </summary>
    Public Function AccVb_LineLengthLimiter(ByVal s As String, ByVal iMaxLength As Integer) As String
        If s Is Nothing OrElse iMaxLength <= 0 Then Return If(s, "")
        Dim sb As New StringBuilder(s.Length + 16)
        Dim asLines() As String = s.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
        For iLine As Integer = 0 To asLines.Length - 1
            Dim sLine As String = asLines(iLine)
            While sLine.Length > iMaxLength
                Dim iCut As Integer = sLine.LastIndexOf(" "c, iMaxLength - 1)
                If iCut <= 0 Then iCut = iMaxLength
                sb.Append(sLine.Substring(0, iCut)).Append(vbCrLf)
                sLine = sLine.Substring(iCut).TrimStart(" "c)
            End While
            sb.Append(sLine)
            If iLine < asLines.Length - 1 Then sb.Append(vbCrLf)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Adds a path separator to a non-empty path that has none at its end.
    ''' </summary>
    Public Function AccVb_AddBackslash(ByRef sPath As String) As String
        If Len(sPath) AndAlso Not sPath.EndsWith("\") AndAlso Not sPath.EndsWith("/") Then sPath &= "\"
        Return sPath
    End Function

    ''' <summary>
    ''' Removes repeated entries (the first one stays).
    ''' </summary>
    Public Sub AccVb_RemoveDoubletten(ByVal los As List(Of String))
        If los Is Nothing Then Exit Sub
        Dim hs As New HashSet(Of String)
        los.RemoveAll(Function(s) Not hs.Add(s))
    End Sub

    ''' <summary>
    ''' Value of sKey in the dictionary, "" when it is not there.
    ''' </summary>
    Public Function AccVB_Get(ByVal dic As Dictionary(Of String, String), ByVal sKey As String) As String
        Dim sValue As String = Nothing
        If dic IsNot Nothing AndAlso sKey IsNot Nothing AndAlso dic.TryGetValue(sKey, sValue) Then Return If(sValue, "")
        Return ""
    End Function

    ''' <summary>
    ''' A number never returned before in this process (based on the time in ticks).
    ''' </summary>
    Public Function AccVb_GetUniqueInt64() As Long
        SyncLock m_oUniqueLock
            Dim i64 As Long = Date.UtcNow.Ticks
            If i64 <= m_i64LastUniqueId Then i64 = m_i64LastUniqueId + 1
            m_i64LastUniqueId = i64
            Return i64
        End SyncLock
    End Function

    ''' <summary>
    ''' Recognises the RCP connect line "connect &lt;remote endpoint&gt; to &lt;sRcpName&gt;[ k=v ...]" at the start of sData.
    ''' When the line is complete and meant for sRcpName: returns True, gives the remote endpoint and the line
    ''' (sFullCmd) and removes the line with its line end from sData. Otherwise sData stays as it is.
    ''' </summary>
    Public Function AccVb_IsThisForMe(ByRef sData As String, ByRef sRemoteEndpoint As String, ByVal sLocalEndpoint As String,
                                      ByVal sRcpName As String, ByRef sFullCmd As String) As Boolean
        Const cnstConnect As String = "connect "
        If Len(sData) = 0 OrElse Len(sRcpName) = 0 Then Return False
        Dim iEnd As Integer = AccVb_InstrMultiple(1, sData, {vbCr, vbLf})
        If iEnd = 0 Then Return False
        Dim sLine As String = sData.Substring(0, iEnd - 1)
        If Not sLine.StartsWith(cnstConnect, StringComparison.OrdinalIgnoreCase) Then Return False
        Dim sTo As String = " to " & sRcpName
        Dim iTo As Integer = sLine.IndexOf(sTo, cnstConnect.Length, StringComparison.OrdinalIgnoreCase)
        While iTo >= 0
            Dim iAfter As Integer = iTo + sTo.Length
            If iAfter = sLine.Length OrElse sLine(iAfter) = " "c Then Exit While
            iTo = sLine.IndexOf(sTo, iTo + 1, StringComparison.OrdinalIgnoreCase)
        End While
        If iTo < 0 Then Return False
        sRemoteEndpoint = sLine.Substring(cnstConnect.Length, iTo - cnstConnect.Length).Trim()
        sFullCmd = sLine
        ' the line end: CRLF, CR or LF
        Dim iRest As Integer = iEnd
        If sData(iEnd - 1) = ControlChars.Cr AndAlso iEnd < sData.Length AndAlso sData(iEnd) = ControlChars.Lf Then iRest += 1
        sData = sData.Substring(iRest)
        Return True
    End Function

#End Region

#Region "files and registry"

    ''' <summary>
    ''' Content of a text file; "" when it is missing or not readable. The encoding is taken from a BOM, else oEncoding,
    ''' else UTF-16 (bUnicode) or Windows-1252. bExists tells whether the file was there, sFoundEncoding its encoding.
    ''' bJustRead: the file is only read (no log entry when it is missing).
    ''' </summary>
    Public Function AccVb_LoadStringFromFile(ByVal sFilePath As String, Optional ByVal bJustRead As Boolean = False,
                                             Optional ByVal bUnicode As Boolean = False, Optional ByRef bExists As Boolean = False,
                                             Optional ByVal oEncoding As Encoding = Nothing, Optional ByRef sFoundEncoding As String = "") As String
        bExists = False
        sFoundEncoding = ""
        Try
            If Len(sFilePath) = 0 OrElse Not File.Exists(sFilePath) Then
                If Not bJustRead Then LogMgr.LogMsg("AccVbLib", "AccVb_LoadStringFromFile: '" & sFilePath & "' not found", cLogMgr.LT_DEBUGGING)
                Return ""
            End If
            bExists = True
            Dim encDefault As Encoding = If(oEncoding, If(bUnicode, Encoding.Unicode, AccVb_Encoding))
            Using sr As New StreamReader(sFilePath, encDefault, True)
                Dim s As String = sr.ReadToEnd()
                sFoundEncoding = sr.CurrentEncoding.WebName
                Return s
            End Using
        Catch ex As Exception
            LogMgr.LogMsg("AccVbLib", "AccVb_LoadStringFromFile: '" & sFilePath & "' not readable: " & ex.Message, cLogMgr.LT_ERROR)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes sData into a file (replacing it; the folder is created). Encoding oEncoding, else Windows-1252;
    ''' bWriteBom writes the encoding's BOM, bUsePrePostCrLf puts a CRLF before and after the data.
    ''' sUsingEncoding gives the encoding used. Returns False when the file cannot be written.
    ''' </summary>
    Public Function AccVb_StoreStringIntoFile(ByVal sData As String, ByVal sFilePath As String, Optional ByVal oEncoding As Encoding = Nothing,
                                              Optional ByVal bWriteBom As Boolean = False, Optional ByVal bUsePrePostCrLf As Boolean = False,
                                              Optional ByRef sUsingEncoding As String = "") As Boolean
        Try
            Dim enc As Encoding = If(oEncoding, AccVb_Encoding)
            If enc Is Encoding.UTF8 AndAlso Not bWriteBom Then enc = New UTF8Encoding(False)
            sUsingEncoding = enc.WebName
            Dim sDir As String = Path.GetDirectoryName(Path.GetFullPath(sFilePath))
            If Len(sDir) AndAlso Not Directory.Exists(sDir) Then Directory.CreateDirectory(sDir)
            If bUsePrePostCrLf Then sData = vbCrLf & sData & vbCrLf
            Using fs As New FileStream(sFilePath, FileMode.Create, FileAccess.Write)
                If bWriteBom Then
                    Dim abyBom() As Byte = enc.GetPreamble()
                    fs.Write(abyBom, 0, abyBom.Length)
                End If
                Dim aby() As Byte = enc.GetBytes(If(sData, ""))
                fs.Write(aby, 0, aby.Length)
            End Using
            Return True
        Catch ex As Exception
            LogMgr.LogMsg("AccVbLib", "AccVb_StoreStringIntoFile: '" & sFilePath & "' not writable: " & ex.Message, cLogMgr.LT_ERROR)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' As above; the third argument True writes a BOM (Windows-1252 has none, so the data are written as they are).
    ''' </summary>
    Public Function AccVb_StoreStringIntoFile(ByVal sData As String, ByVal sFilePath As String, ByVal bWriteBom As Boolean) As Boolean
        Return AccVb_StoreStringIntoFile(sData, sFilePath, Nothing, bWriteBom, False, "")
    End Function

    ''' <summary>
    ''' Bytes of a file; an empty array when it is missing or not readable (bShowErrors: also as a message,
    ''' bLogErrors: in the log; sError gets the reason). bShared reads a file that others hold open.
    ''' </summary>
    Public Function AccVb_FileRead(ByVal sFilePath As String, Optional ByVal bShowErrors As Boolean = False, Optional ByVal bShared As Boolean = True,
                                   Optional ByVal bLogErrors As Boolean = True, Optional ByRef sError As String = "") As Byte()
        sError = ""
        Try
            Using fs As New FileStream(sFilePath, FileMode.Open, FileAccess.Read, If(bShared, FileShare.ReadWrite, FileShare.Read))
                Dim aby(CInt(fs.Length) - 1) As Byte
                Dim iRead As Integer = 0
                While iRead < aby.Length
                    Dim n As Integer = fs.Read(aby, iRead, aby.Length - iRead)
                    If n <= 0 Then Exit While
                    iRead += n
                End While
                If iRead < aby.Length Then ReDim Preserve aby(iRead - 1)
                Return aby
            End Using
        Catch ex As Exception
            sError = "File '" & sFilePath & "' not readable: " & ex.Message
            If bLogErrors Then LogMgr.LogMsg("AccVbLib", "AccVb_FileRead: " & sError, cLogMgr.LT_ERROR)
            If bShowErrors Then AccVb_Msg("AccVbLib", MSGLEVEL.MSG_LEVEL_ERRORS, "AccVb_FileRead", sError, "")
            Return New Byte() {}
        End Try
    End Function

    ''' <summary>
    ''' Deletes a file; True when it is gone.
    ''' </summary>
    Public Function AccVb_DeleteFile(ByVal sFilePath As String) As Boolean
        Try
            If File.Exists(sFilePath) Then File.Delete(sFilePath)
            Return Not File.Exists(sFilePath)
        Catch ex As Exception
            LogMgr.LogMsg("AccVbLib", "AccVb_DeleteFile: '" & sFilePath & "' not deleted: " & ex.Message, cLogMgr.LT_ERROR)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Value of a registry entry ("HKEY_LOCAL_MACHINE\..." key path) as text; "" when it is not there.
    ''' </summary>
    Public Function AccVb_RegGetValue(ByVal sKeyPath As String, ByVal sValueName As String) As String
        Try
            Dim o As Object = Microsoft.Win32.Registry.GetValue(sKeyPath, sValueName, Nothing)
            If o Is Nothing Then Return ""
            Return o.ToString()
        Catch ex As Exception
            LogMgr.LogMsg("AccVbLib", "AccVb_RegGetValue: '" & sKeyPath & "\" & sValueName & "' not readable: " & ex.Message, cLogMgr.LT_WARNING)
            Return ""
        End Try
    End Function

#End Region

#Region "controls"

    ''' <summary>
    ''' Selects the list item whose text is sText (case-insensitive); bKeepOtherSelections keeps the other selected items
    ''' of a multi-selection list, bMakeVisible scrolls the item into view. Returns its index, -1 when there is none.
    ''' </summary>
    Public Function AccVb_SelectListboxItem(ByVal lb As ListBox, ByVal sText As String, Optional ByVal bKeepOtherSelections As Boolean = False,
                                            Optional ByVal bMakeVisible As Boolean = True) As Integer
        If lb Is Nothing Then Return -1
        Dim iIdx As Integer = -1
        For i As Integer = 0 To lb.Items.Count - 1
            If String.Equals(lb.GetItemText(lb.Items(i)), sText, StringComparison.OrdinalIgnoreCase) Then iIdx = i : Exit For
        Next
        If iIdx < 0 Then Return -1
        If Not bKeepOtherSelections AndAlso lb.SelectionMode <> SelectionMode.One AndAlso lb.SelectionMode <> SelectionMode.None Then lb.ClearSelected()
        lb.SetSelected(iIdx, True)
        If bMakeVisible Then lb.TopIndex = Math.Max(0, iIdx - 1)
        Return iIdx
    End Function

    ''' <summary>
    ''' Colours a text box (the sender of its TextChanged) light red while it holds a mail address list
    ''' (separated by ";" or ",") with a syntax error; an empty or correct box gets its normal colour.
    ''' </summary>
    Public Sub AccVb_HighlightTextBoxDependingOnSyntaxErrorsInMailAddress(ByVal sender As Object)
        Dim tb As TextBoxBase = TryCast(sender, TextBoxBase)
        If tb Is Nothing Then Exit Sub
        Dim bOk As Boolean = True
        For Each sAddress As String In tb.Text.Split(";"c, ","c)
            sAddress = sAddress.Trim()
            If sAddress.Length = 0 Then Continue For
            If Not Regex.IsMatch(sAddress, "^(.*<)?[^@\s<>]+@[^@\s<>.]+(\.[^@\s<>.]+)+>?$") Then bOk = False : Exit For
        Next
        tb.BackColor = If(bOk, SystemColors.Window, Color.FromArgb(255, 200, 200))
    End Sub

    ''' <summary>
    ''' Paths of the files dropped onto a control; Nothing when no files were dropped.
    ''' </summary>
    Public Function AccVb_GetMultipleFilesFromDroppedData(ByVal oData As IDataObject) As List(Of String)
        If oData Is Nothing OrElse Not oData.GetDataPresent(DataFormats.FileDrop) Then Return Nothing
        Dim asFiles() As String = TryCast(oData.GetData(DataFormats.FileDrop), String())
        If asFiles Is Nothing Then Return Nothing
        Return New List(Of String)(asFiles)
    End Function

#End Region

End Module
