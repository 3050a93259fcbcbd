Imports AccVbLib
Imports AccVbLib.AccVbLib

''' <summary>
''' The global objects of TelveRen: the TCP and UDP managers and the host table (each created on
''' first use, so on the thread of its first caller, which must be the UI thread), TelveRen's own
''' language texts, and the constants of the RCP protocol.
''' </summary>
Public Module TelveRen

    Private m_oTcpMgr As frmTcpMgr = Nothing
    Private m_oUdpMgr As frmUdpMgr = Nothing
    Private m_oHostTab As frmHostTab = Nothing

    Public ReadOnly Property TcpMgr As frmTcpMgr
        Get
            If m_oTcpMgr Is Nothing Then m_oTcpMgr = New frmTcpMgr
            Return m_oTcpMgr
        End Get
    End Property

    Public ReadOnly Property UdpMgr As frmUdpMgr
        Get
            If m_oUdpMgr Is Nothing Then m_oUdpMgr = New frmUdpMgr
            Return m_oUdpMgr
        End Get
    End Property

    Public ReadOnly Property HostTab As frmHostTab
        Get
            If m_oHostTab Is Nothing Then m_oHostTab = New frmHostTab
            Return m_oHostTab
        End Get
    End Property

    ''' <summary>
    ''' Texts of TelveRen (row numbers as in the calls); without a language file the defaults apply.
    ''' </summary>
    Public LanguageText As New cMultiLang(Nothing, Nothing, True)

#Region " RCP protocol "
    ''' <summary>
    ''' Separates the key=value items of an RCP line.
    ''' </summary>
    Public Const cnstEventDelimiter As String = vbTab
    ''' <summary>
    ''' Key of the AES key exchange (cSEC); both ends must use the same, so this one serves between
    ''' modules of this program.
    ''' </summary>
    Public Const cnstRcpString As String = "<RCP_STRING>"

    ' event line: cmd=<cnstEvt> idx=.. typ=.. txt=..
    Public Const cnstEvt As String = "event"
    Public Const cnstEventIndex As String = "idx"
    Public Const cnstEventTyp As String = "typ"
    Public Const cnstEventText As String = "txt"

    ''' <summary>
    ''' Answers (rsp=) of an RCP server, as cRcpSvrNplBase sends them.
    ''' </summary>
    Public Class rcpsig
        Public Const alive_ok As String = "alive OK"
        Public Const get_version_ok As String = "get version OK"
        Public Const please_authenticate As String = "please authenticate"
        Public Const auth_failed As String = "auth failed"
        Public Const login_ok As String = "login OK"
        Public Const logout_ok As String = "logout OK"
    End Class

    ''' <summary>
    ''' Keys of the server's answers.
    ''' </summary>
    Public Class rcpOut
        Public Const rsp As String = "rsp"
        Public Const id As String = "id"
        Public Const aid As String = "aid"
    End Class

    ''' <summary>
    ''' Commands of an RCP client.
    ''' </summary>
    Public Class rcpOutCmd
        Public Const cmdlogin As String = "login"
        Public Const cmdauth As String = "auth"
        Public Const cmdlogout As String = "logout"
        Public Const cmdalive As String = "alive"
    End Class

    ''' <summary>
    ''' Keys the server reads from the client's commands.
    ''' </summary>
    Public Class rcpIn
        Public Const name As String = "name"
        Public Const auth As String = "auth"
    End Class

    ''' <summary>
    ''' Keys of "get version".
    ''' </summary>
    Public Class rcpVersInfo
        Public Const gvproduct As String = "product"
        Public Const gvversion As String = "version"
        Public Const gvproductversion As String = "productversion"
        Public Const gvplatform As String = "platform"
        Public Const gvmachinename As String = "machinename"
        Public Const gvprotocol As String = "protocol"
        Public Const gvlocalipa As String = "localipa"
        Public Const gvelapsedoperatingtime As String = "elapsedoperatingtime"
        Public Const gvstringencoding As String = "stringencoding"
    End Class

    Public Class Consts
        ''' <summary>
        ''' AccVb_CheckVersion: the minor version may differ.
        ''' </summary>
        Public Const cnst_verify_versioncompatisminor As Integer = 1
    End Class
#End Region

End Module

''' <summary>
''' Settings of TelveRen for other parts.
''' </summary>
Public Class cTelveRen
    ''' <summary>
    ''' Message level of TelveRen's error messages.
    ''' </summary>
    Public Shared MSGLEVEL As AccVbLib.AccVbLib.MSGLEVEL = AccVbLib.AccVbLib.MSGLEVEL.MSG_ERROR
End Class

''' <summary>
''' Parameters of RCP events.
''' </summary>
Public Class cRcpMgr
    ''' <summary>
    ''' Value of cnstEventIndex in an event line.
    ''' </summary>
    Public Enum eRcpParamTest
        PrintOrEscalate
    End Enum
End Class
