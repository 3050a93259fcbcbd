' Records one network failure as a value object: an eNetworkError code, an integer and a string
' parameter, a description, the reporting caller, the protocol layers and a creation timestamp.
' One constructor builds it from live values and stamps the current time. RcpParams flattens it
' into key=value pairs, and the cStringList constructor rebuilds it from such pairs, so the key
' names in both must stay identical. After construction only Caller and the HandledBy list change;
' ThisErrorWasHandledBy appends to that list to record which objects have dealt with the error.
Option Explicit On
Option Strict On

Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports AccVbLib.DateAndTimeLib

Public Class cNetworkError

    ''' <summary>
    ''' Members take implicit sequential values from NoError = 0, and RcpParams stores the code as
    ''' its number, so inserting or reordering members changes how previously written lines are read
    ''' back; e.g. ListenFailed_OnPort is 2.
    ''' </summary>
    Public Enum eNetworkError As Integer
        NoError
        SocketException
        ' [in]-Listen----------------------------------------------------------------------------
        ListenFailed_OnPort
        ListenFailed_SocketNotCreated
        ListenFailed_SocketIsBusy
        ListenFailed_BindFailed
        ' [in]-Accept----------------------------------------------------------------------------
        AcceptFailed
        AcceptFailed_SocketNotCreated
        AcceptFailed_SocketIsNothing
        AcceptFailed_SocketHasNoCEP
        ' [out]-Connect--------------------------------------------------------------------------
        ConnectFailed_SocketNotCreated
        ConnectFailed_CannotCreateCEP
        ConnectFailed_SocketIsBusy
        ' [out]-Send-----------------------------------------------------------------------------
        SendFailed_NoBytesToSend
        SendFailed_SocketIsNothing
        SendFailed_SocketIsNotConnected
        SendFailed_AESencryptFailed
        ' [in]-BeginReceiveHandler---------------------------------------------------------------
        ReceiveFailed_AESbytesToReadAreNegative
        ReceiveFailed_AESdecryptFailed
        ReceiveFailed_AESbytesToReadInvalidValue

        PrepareForNextConnectionRequest_SocketIsNothing
        BeginAcceptFailed
        BeginConnectFailed
        BeginSendFailed
        BeginDisconnectFailed

        ExceptionInAcceptCallback
        ExceptionInConnectCallback
        ExceptionInDisconnectCallback
        ExceptionInSendCallback
        ExceptionInReceiveCallback
        ExceptionInBeginReceiveHandler

        TcpPortIsNotNumeric
        TcpPortInvalidFormat
        TcpPortInvalidNumber
        NoIPaddressSpecified
        NoSuitableIPaddressEntryFoundInDNS
        InvalidHostNameOrIPaddress
    End Enum

    ''' <summary>
    ''' Written and read back by member name, not by number.
    ''' </summary>
    Public Enum eOsiLayer4Protocol
        TCP
        UDP
    End Enum

    Public Enum eOsiLayer3Protocol
        IP
    End Enum

    Private ReadOnly m_i64Tc As Long
    Private ReadOnly m_iErrorCode As eNetworkError
    Private ReadOnly m_iParam As Integer
    Private ReadOnly m_sParam As String
    Private ReadOnly m_sErrorDescription As String
    Private m_sCaller As String
    Private ReadOnly m_OsiLayer4Protocol As eOsiLayer4Protocol
    Private ReadOnly m_OsiLayer3Protocol As eOsiLayer3Protocol
    ''' <summary>
    ''' Created with the instance and never replaced, so HandledBy always returns this same list.
    ''' </summary>
    Private ReadOnly m_looHandledBy As New List(Of Object)

    ''' <summary>
    ''' sCaller and sErrorDescription are ByRef but only read; their values are copied into the
    ''' fields and nothing is written back to the arguments.
    ''' </summary>
    Public Sub New(ByVal iErrorCode As eNetworkError, Optional ByVal iParam As Integer = 0, Optional ByVal sParam As String = "", Optional ByRef sCaller As String = "", _
                   Optional ByRef sErrorDescription As String = "", _
                   Optional ByVal OsiLayer4Protocol As eOsiLayer4Protocol = eOsiLayer4Protocol.TCP, _
                   Optional ByVal OsiLayer3Protocol As eOsiLayer3Protocol = eOsiLayer3Protocol.IP)
        MyBase.New()
        ' Stamped with Now here, whereas the cStringList constructor keeps the time that was
        ' written out.
        m_i64Tc = DAT_DateTimeToI64(Now)
        m_iErrorCode = iErrorCode
        m_iParam = iParam
        m_sParam = sParam
        m_sErrorDescription = sErrorDescription
        m_sCaller = sCaller
        m_OsiLayer4Protocol = OsiLayer4Protocol
        m_OsiLayer3Protocol = OsiLayer3Protocol
    End Sub

    ''' <summary>
    ''' Missing keys fall back to empty strings, so absent numeric fields are converted from "" and
    ''' absent text fields become empty.
    ''' </summary>
    Public Sub New(ByVal oRcpLine As cStringList)
        MyBase.New()
        Dim sTC As String = oRcpLine.GetValue("networkerror_tc", "")
        ' sOut4 first receives the second output of DAT_UTC17ToI64 and is then reused for the
        ' layer 4 name.
        Dim sOut4 As String = Nothing
        m_i64Tc = DAT_UTC17ToI64(sTC, sOut4)
        ' The number is cast without a range check, so a value that no member has is kept as it
        ' is.
        m_iErrorCode = CType(AccVb_String2Int32(oRcpLine.GetValue("networkerror_errorcode", "")), eNetworkError)
        m_iParam = AccVb_String2Int32(oRcpLine.GetValue("networkerror_iparam", ""))
        m_sParam = AccVb_DeEscaping(oRcpLine.GetValue("networkerror_sparam", ""))
        m_sErrorDescription = AccVb_DeEscaping(oRcpLine.GetValue("networkerror_errordescription", ""))
        m_sCaller = oRcpLine.GetValue("networkerror_caller", "")
        sOut4 = oRcpLine.GetValue("networkerror_osi4", "")

        ' Compared with enum names as RcpParams writes them; an unrecognised or missing name
        ' leaves the field at its default, TCP (0), and the same holds for IP below.
        If sOut4 = eOsiLayer4Protocol.TCP.ToString Then
            m_OsiLayer4Protocol = eOsiLayer4Protocol.TCP
        ElseIf sOut4 = eOsiLayer4Protocol.UDP.ToString Then
            m_OsiLayer4Protocol = eOsiLayer4Protocol.UDP
        End If
        If oRcpLine.GetValue("networkerror_osi3", "") = eOsiLayer3Protocol.IP.ToString Then
            m_OsiLayer3Protocol = eOsiLayer3Protocol.IP
        End If
    End Sub

    ''' <summary>
    ''' Separator defaults to a tab; sParam and the description are escaped here and de-escaped by
    ''' the cStringList constructor, while the error code is written as its number and the protocols
    ''' as their names.
    ''' </summary>
    Public Function RcpParams(Optional sSeparator As String = vbTab) As String
        Return "networkerror_tc=" & DAT_i64ToUTC17(m_i64Tc) & sSeparator & _
               "networkerror_errorcode=" & CStr(m_iErrorCode) & sSeparator & _
               "networkerror_iparam=" & CStr(m_iParam) & sSeparator & _
               "networkerror_sparam=" & AccVb_Escaping(m_sParam) & sSeparator & _
               "networkerror_errordescription=" & AccVb_Escaping(m_sErrorDescription) & sSeparator & _
               "networkerror_caller=" & m_sCaller & sSeparator & _
               "networkerror_osi4=" & m_OsiLayer4Protocol.ToString & sSeparator & _
               "networkerror_osi3=" & m_OsiLayer3Protocol.ToString
    End Function

    ''' <summary>
    ''' E.g. a ListenFailed_OnPort error reported by "Listen" reads "&lt;time&gt;: 'Listen' has
    ''' reported error 2: &lt;description&gt;", since CStr on the enum yields its number.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DAT_i64ToDisplayFormat(TimeCode) & ": '" & Caller & "' has reported error " & CStr(ErrorCode) & ": " & ErrorDescription
    End Function

    Public ReadOnly Property TimeCode() As Long
        Get
            Return m_i64Tc
        End Get
    End Property

    Public ReadOnly Property ErrorCode() As eNetworkError
        Get
            Return m_iErrorCode
        End Get
    End Property

    Public ReadOnly Property iParam() As Integer
        Get
            Return m_iParam
        End Get
    End Property

    Public ReadOnly Property sParam() As String
        Get
            Return m_sParam
        End Get
    End Property

    Public ReadOnly Property ErrorDescription() As String
        Get
            Return m_sErrorDescription
        End Get
    End Property

    ''' <summary>
    ''' Writable, unlike the other properties, so the reporting name can be replaced after
    ''' construction.
    ''' </summary>
    Public Property Caller() As String
        Get
            Return m_sCaller
        End Get
        Set(ByVal Value As String)
            m_sCaller = Value
        End Set
    End Property

    Public ReadOnly Property OsiLayer4Protocol() As eOsiLayer4Protocol
        Get
            Return m_OsiLayer4Protocol
        End Get
    End Property

    Public ReadOnly Property OsiLayer3Protocol() As eOsiLayer3Protocol
        Get
            Return m_OsiLayer3Protocol
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy, so callers can add or remove entries directly.
    ''' </summary>
    Public ReadOnly Property HandledBy() As List(Of Object)
        Get
            Return m_looHandledBy
        End Get
    End Property

    ''' <summary>
    ''' Appends without a duplicate check, so a handler recorded twice appears twice.
    ''' </summary>
    Public Sub ThisErrorWasHandledBy(ByVal o As Object)
        m_looHandledBy.Add(o)
    End Sub

End Class
