' Base form for one client instance that works with a shared cAppBqaClient object, connects its
' BQA RCP client and optional EITP image client, forwards their events to derived forms, and sends
' status text and images. The constructor takes this form's instance index from Prolog, reads
' connection values from the command line, attaches handlers and then calls Connect, and
' FormClosed detaches those handlers again. Instance 1 alone subscribes to the library-wide
' terminate event. Closing that instance while the application is closing starts AccVb_Terminate,
' whose handler sends a logout status, runs Epilog and raises evTerminate.
Imports AccVbLib
Imports AccVbLib.AccVbLib

Public Class cMainBqaClnt
    Inherits AccVbForm


    '//////////////////////////////////////////////////////////////////////////////
    '/// Variables
    '//////////////////////////////////////////////////////////////////////////////
    Private m_a As cAppBqaClient

    ''' <summary>
    '''     Index of the current instance of this form (aka the child index)
    ''' </summary>
    Protected p_iInstanceIdx As Integer

    ''' <summary>
    '''     Flag to know whether closing is due to terminating
    ''' </summary>
    Protected p_bTerminating As Boolean = False


    '//////////////////////////////////////////////////////////////////////////////
    '/// Events
    '//////////////////////////////////////////////////////////////////////////////
    Protected Event evTerminate()
    ''' <summary>
    ''' Raised only for URL events whose instance index matches this form's index.
    ''' </summary>
    Protected Event evBqaClntUrl(ByVal sUrl As String)
    Protected Event evEitpImgSent(ByVal sSo As String, ByVal sBq As String, ByVal sTc As String,
                                  ByVal eType As LorvoRiaGlobal.VIDEOWINTYP)


    '//////////////////////////////////////////////////////////////////////////////
    '/// Method:    EventHandlerBqaClntUrl()
    '//////////////////////////////////////////////////////////////////////////////
    Private Sub EventHandlerBqaClntUrl(ByVal iIdx As Integer, ByVal sUrl As String)
        ' The client event carries an instance index, so each form forwards only the URLs
        ' addressed to its own index.
        If iIdx = p_iInstanceIdx Then RaiseEvent evBqaClntUrl(sUrl)
    End Sub

    '//////////////////////////////////////////////////////////////////////////////
    '/// Method:    EventHandlerEitpImgSent()
    '//////////////////////////////////////////////////////////////////////////////
    Private Sub EventHandlerEitpImgSent(ByVal sSo As String, ByVal sBq As String, ByVal sTc As String,
                                        ByVal eType As LorvoRiaGlobal.VIDEOWINTYP)
        ' No index filter is applied here, so every instance forwards every image-sent
        ' notification.
        RaiseEvent evEitpImgSent(sSo, sBq, sTc, eType)
    End Sub

    '//////////////////////////////////////////////////////////////////////////////
    '/// Method:    SendStatus()
    '//////////////////////////////////////////////////////////////////////////////
    Protected Function SendStatus(ByVal sStatus As String) As Boolean
        ' Exit Function returns the default False, so a missing or disconnected client reports
        ' failure without sending anything.
        If m_a.RcpClntBqa Is Nothing Then Exit Function
        If Not m_a.RcpClntBqa.IsTcpConnected() Then Exit Function
        ' The event is tagged "status" and carries this form's instance index, and the client's
        ' result is returned unchanged.
        Return m_a.RcpClntBqa.RcpSendEvent("status", p_iInstanceIdx, sStatus)
    End Function

    '//////////////////////////////////////////////////////////////////////////////
    '/// Method:    SendImg()
    '//////////////////////////////////////////////////////////////////////////////
    Protected Sub SendImg(ByVal sTc As String, ByVal w As Integer, ByVal h As Integer,
                          ByVal eType As LorvoRiaGlobal.VIDEOWINTYP,
                          ByVal abImg() As Byte, ByRef bSuccess As Boolean)

        '/// Init Success flag
        bSuccess = False

        ' bSuccess stays False if terminating, if there is no EITP client, or if it is
        ' disconnected, and only the missing-client case reports an error.
        If p_bTerminating Then Return
        If m_a.RcpClntEitp Is Nothing Then
            AccVb_AppError( _
                "LorvoRia.cMainBqaClnt.SendImg", _
                "EITP was not instanciated, so no images could be sent")
            Return
        End If

        If Not m_a.RcpClntEitp.IsConnected Then Return

        ' SO and BQ names come from the shared app object, while the timecode, size, type and
        ' image bytes come from the caller.
        bSuccess = m_a.RcpClntEitp.SendImg( _
            m_a.SoName, m_a.BqName, sTc, w, h, eType, abImg)
    End Sub

    '//////////////////////////////////////////////////////////////////////////////
    '/// Method:    cMainBqaClnt_evLanguage()
    '//////////////////////////////////////////////////////////////////////////////
    Private Sub cMainBqaClnt_evLanguage() Handles MyBase.evLanguage
        ' No command line or application state is available in the designer.
        If DesignMode Then Exit Sub

        Dim sList As String = AccVb_CmdLineArgs.sList
        ' A nonzero Length converts to True, and one trailing semicolon is removed, for example
        ' "a;b;" becomes "a;b" and then "  'a;b'".
        If sList.Length AndAlso sList.EndsWith(";") Then sList = sList.Substring(0, sList.Length - 1)
        If sList.Length > 0 Then sList = "  '" & sList & "'"

        ' For example, instance 2 in a 64-bit process gives "<component>[2]  <version> x64
        ' 'a;b'".
        Text = AccVb_AppComponent & "[" & p_iInstanceIdx & "]" _
               & "  " & Application.ProductVersion _
               & " x" & If(AccVb_GetAppBits = 64, "64", "86") _
               & " " & sList
    End Sub

    '//////////////////////////////////////////////////////////////////////////////
    '/// Method:    cMainBqaClnt_FormClosed()
    '//////////////////////////////////////////////////////////////////////////////
    Private Sub cMainBqaClnt_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) _
        Handles Me.FormClosed
        ' Only instance 1 added this handler in the constructor, so only instance 1 removes it.
        If p_iInstanceIdx = 1 Then RemoveHandler AccVbLib.AccVbLib.evTerminate, AddressOf TerminateHandler
        ' These removals mirror the AddHandler calls in the constructor.
        RemoveHandler m_a.RcpClntBqa.evBqaClntUrl, AddressOf EventHandlerBqaClntUrl
        If Not m_a.RcpClntEitp Is Nothing Then
            RemoveHandler m_a.RcpClntEitp.evImgSent, AddressOf EventHandlerEitpImgSent
        End If
    End Sub

    '//////////////////////////////////////////////////////////////////////////////
    '/// Method:    cMainBqaClnt_FormClosing()
    '//////////////////////////////////////////////////////////////////////////////
    Private Sub cMainBqaClnt_FormClosing(ByVal sender As Object, _
                                         ByVal e As System.Windows.Forms.FormClosingEventArgs) _
        Handles MyBase.FormClosing

        ' Timers are unsubscribed on every closing attempt, including the one for instance 1 that
        ' is cancelled below.
        TimerMgr.Unsubscribe(Me, frmTimerMgr.TIMER_TYPE.TIMER_ALL)

        '// If the application is closing then check if this is the only instance left, 
        '// or if there are other instances of this form left open.
        If AccVb_AppStatus <> APPSTATUS.APPSTATUS_CLOSING Then Exit Sub

        '// If not the only instance
        If p_iInstanceIdx > 1 Then
            LogMgr.LogMsg(Me, "Close Instance " & p_iInstanceIdx, 5)
            ' Instances above 1 simply close, which leaves the application running.
            Exit Sub
        End If

        '/// begin close all: This may popup up Error Messages
        LogMgr.LogMsg(Me, "Close ALL ****************************", 5)
        ' Set before terminating so that SendImg calls made during shutdown return without
        ' sending.
        p_bTerminating = True
        AccVb_Terminate("Terminate by user")
        ' Instance 1 stays open here; the application shutdown goes through AccVb_Terminate
        ' instead.
        e.Cancel = True
    End Sub

    '//////////////////////////////////////////////////////////////////////////////
    '/// Method:    TerminateHandler()
    '//////////////////////////////////////////////////////////////////////////////
    Private Sub TerminateHandler(ByVal sCause As String)
        ' The logout status is sent before Epilog runs, and derived forms are notified last
        ' through evTerminate.
        SendStatus("logout OK")
        m_a.Epilog(sCause)
        RaiseEvent evTerminate()
    End Sub

    ''' <summary>
    ''' This constructor sets no app object and makes no connections, so p_iInstanceIdx stays 0.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    '//////////////////////////////////////////////////////////////////////////////
    '/// Method:    New()
    '//////////////////////////////////////////////////////////////////////////////
    Protected Sub New(ByVal a As cAppBqaClient)

        MyBase.New()

        m_a = a
        ' Prolog supplies the instance index, and index 1 is treated as the primary instance for
        ' termination handling.
        p_iInstanceIdx = m_a.Prolog(Me)

        ' The "tcp" argument is parsed as CRLF-separated key=value lines, and only "ipa" is taken
        ' from it, while port, password and BQA index are read directly from the command line.
        Dim oTcp As New cStringList(AccVb_CmdLineArgs.GetValue("tcp", ""), vbCrLf, "=")
        Dim sIpAddress As String = oTcp.GetValue("ipa", "")
        ' A nonzero length counts as True, so without an address no handlers are attached and no
        ' connection is attempted.
        If Len(sIpAddress) Then
            Dim sTcpPort As String = AccVb_CmdLineArgs.GetValue("ipp", "")
            Dim sRcpPwd As String = AccVb_CmdLineArgs.GetValue("pwd", "")
            Dim sBqaIndex As String = AccVb_CmdLineArgs.GetValue("bqa", "")

            If m_a Is Nothing Then _
                AccVb_AppError("LorvoRia.cMainBqaClnt.New(a)", "parameter a was nothing")

            ' Handlers are attached before Connect so that events raised while connecting already
            ' reach this form.
            AddHandler m_a.RcpClntBqa.evBqaClntUrl, AddressOf EventHandlerBqaClntUrl
            m_a.RcpClntBqa.Connect(sIpAddress, sTcpPort, sRcpPwd, sBqaIndex)
            ' The EITP client is optional and connects with the same address, port and BQA index
            ' but without the password.
            If Not m_a.RcpClntEitp Is Nothing Then
                AddHandler m_a.RcpClntEitp.evImgSent, AddressOf EventHandlerEitpImgSent
                m_a.RcpClntEitp.Connect(sIpAddress, sTcpPort, sBqaIndex)
            End If
        End If
        ' The parsed tcp list is needed only for reading the address, so it is disposed here.
        cObjectMgr.DisposeObj(oTcp)

        '/// The method to call when terminating the application.
        If p_iInstanceIdx = 1 Then AddHandler AccVbLib.AccVbLib.evTerminate, AddressOf TerminateHandler

        HoldInstance = False
    End Sub

End Class
