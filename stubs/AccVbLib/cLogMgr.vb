' Stand-in for the maker's shared library (AccVbLib): the log of the application (instance LogMgr of the module).
' One line per entry in <program folder>\log\<program>_<yyyyMMdd>.log.
Imports System.IO
Imports System.Text

Public Class cLogMgr

    ' Types of log entries. The parts pass them as numbers or under the names below; all share these values.
    Public Const LT_INFO As Integer = 0
    Public Const LT_WELL_NOTED As Integer = 1           ' important information
    Public Const LT_WARNING As Integer = 2
    Public Const LT_ERROR As Integer = 3
    Public Const LT_FATAL As Integer = 4
    Public Const LT_NOTICE As Integer = 5               ' user actions
    Public Const LT_DEBUGGING As Integer = 13
    Public Const LT_DEBUGGING_DETAILS As Integer = 14   ' data trace
    Public Const LT_TRACE As Integer = 16
    Public Const LT_CURTRCKNT As Integer = 17           ' trace of counters

    Public Enum LOGLEVEL
        WARN = LT_WARNING
        ERR = LT_ERROR
        DEBUG = LT_DEBUGGING
    End Enum
    Public Enum eLOGMSGLEVEL
        COMM = LT_DEBUGGING_DETAILS
        TRACE = LT_TRACE
        CURTRCKNT = LT_CURTRCKNT
    End Enum
    Public Enum eLogTopicStati
        LOG_ERR = LT_ERROR
        LOG_DEBUG = LT_DEBUGGING
    End Enum
    Public Enum ACCVB_LOG_MSG_TYPES
        ERRORS = LT_ERROR
        DEBUGMSG = LT_DEBUGGING
    End Enum

    Private ReadOnly m_oLock As New Object
    Private m_iLogLevel As Integer = LT_DEBUGGING
    Private m_bLogFileEnabled As Boolean = True

    ''' <summary>
    ''' Entries of a type above this level are not written (the traces 14..18 only when it is raised).
    ''' </summary>
    Public Property MaxLogEntryType() As Integer
        Get
            Return m_iLogLevel
        End Get
        Set(ByVal value As Integer)
            m_iLogLevel = value
        End Set
    End Property

    ''' <summary>
    ''' False: no entries are written.
    ''' </summary>
    Public Property LogFileEnabled() As Boolean
        Get
            Return m_bLogFileEnabled
        End Get
        Set(ByVal value As Boolean)
            m_bLogFileEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Folder of the log files.
    ''' </summary>
    Public ReadOnly Property LogFolder() As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log")
        End Get
    End Property

    ''' <summary>
    ''' Today's log file.
    ''' </summary>
    Public ReadOnly Property LogFilePath() As String
        Get
            Return Path.Combine(LogFolder, Path.GetFileNameWithoutExtension(AccVbLib.AccVb_ExeName) & "_" & Now.ToString("yyyyMMdd") & ".log")
        End Get
    End Property

    ''' <summary>
    ''' True when entries of this type are written.
    ''' </summary>
    Public Function IsLogEntryTypeEnabled(ByVal iType As Integer) As Boolean
        Return m_bLogFileEnabled AndAlso iType <= m_iLogLevel
    End Function

    ''' <summary>
    ''' Writes one entry: time, type, sender (a text, or the sender's type) and the message.
    ''' </summary>
    Public Sub LogMsg(ByVal oSender As Object, ByVal sMsg As String, Optional ByVal iType As Integer = LT_INFO)
        If Not IsLogEntryTypeEnabled(iType) Then Exit Sub
        Dim sSender As String
        If oSender Is Nothing Then
            sSender = ""
        ElseIf TypeOf oSender Is String Then
            sSender = CStr(oSender)
        Else
            sSender = oSender.GetType().Name
        End If
        WriteLine(LogFilePath, Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & TypeName(iType) & vbTab & sSender & vbTab &
                  If(sMsg, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf & vbTab))
    End Sub

    ''' <summary>
    ''' Start-up trace that works before AccVb_Init and whatever the log settings are: one line in the temp folder's
    ''' &lt;program&gt;_start.log.
    ''' </summary>
    Public Sub TempLogging(ByVal sStep As String, ByVal sWhere As String)
        WriteLine(Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(AccVbLib.AccVb_ExeName) & "_start.log"),
                  Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & "step " & sStep & vbTab & sWhere)
    End Sub

    Private Function TypeName(ByVal iType As Integer) As String
        Select Case iType
            Case LT_INFO : Return "INFO"
            Case LT_WELL_NOTED : Return "NOTE"
            Case LT_WARNING : Return "WARN"
            Case LT_ERROR : Return "ERROR"
            Case LT_FATAL : Return "FATAL"
            Case LT_NOTICE : Return "USER"
            Case LT_DEBUGGING : Return "DEBUG"
            Case Else : Return "T" & iType
        End Select
    End Function

    Private Sub WriteLine(ByVal sFile As String, ByVal sLine As String)
        SyncLock m_oLock
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(sFile))
                File.AppendAllText(sFile, sLine & vbCrLf, Encoding.UTF8)
            Catch ex As Exception
                ' the log must never stop the program
                Trace.WriteLine("cLogMgr: " & sFile & ": " & ex.Message)
            End Try
        End SyncLock
    End Sub

End Class

''' <summary>
''' The log window's type names under which SmtpConfigForm passes log entry types.
''' </summary>
Public Class frmLogMgr
    Public Class ucrLogMgr
        Public Enum eLogMsgType
            Warnings = cLogMgr.LT_WARNING
            Errors = cLogMgr.LT_ERROR
        End Enum
    End Class
End Class

''' <summary>
''' Log entry types under the socket controls' name.
''' </summary>
Public Enum eLogLevel
    LL_ERROR = cLogMgr.LT_ERROR
End Enum
