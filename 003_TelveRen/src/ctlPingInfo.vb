Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Net.NetworkInformation.Ping
Imports AccVbLib

''' <summary>
''' 
''' <span Class="code">ctlPingInfo</span> provides a output field for ICMP Ping information.
''' Furthermore, it initiates a ping request as asynchronous call on a thread from the ThreadPool.
''' When the result is avaiable, a callback function is invoked, that updates the output field and raises the <span Class="code">evPingInfoResult</span> event. 
''' Once an ip address is set the ping request is startet an then periodically repeated (interval by <span Class="code">SetInterval()</span>).
''' </summary>
Public Class ctlPingInfo
Inherits AccVbLib.AccVbUserControl
#Region "Public types and members"
    '========================================================
    ' public types and members
    '========================================================
    ''' <summary>
    ''' Pinginfo states, sync and in tandems with all public methods and async / multithreads / callbacks
    ''' </summary>
    Enum PINGINFOSTAT
        PIS_Idle
        ''' <summary>
        ''' Set when a request starts, and it blocks timer ticks until a result replaces it.
        ''' </summary>
        PIS_Busy
        PIS_ReplyOK
        PIS_ReplyError
        PIS_InvalidIpAddress
        PIS_Cancelled
        PIS_AnErrorOccured
        PIS_Undefined
    End Enum
    '--------------------------------------------------------
    ''' <summary>
    ''' Sets the ip address to be ping
    ''' </summary>
    ''' <param name="ipa">Ip address to ping, as <span Class="code">System.Net.IPAddress</span></param>
    ''' <returns>False on error, otherwise true.</returns>
    Public Function SetIpAddress(ByVal ipa As IPAddress) As Boolean
        ' Until the handle exists the address is only remembered. False is returned even though
        ' HandleCreated starts the ping later. Only the last address set this way is kept.
        If Not IsHandleCreated Then
            m_IpaPending = ipa
            SetIpAddress = False
            Exit Function
        End If

        m_Ipa = ipa
        ' The counter goes up twice, so the busy marker and the ping get different indices and the
        ' ping result always outranks its own busy marker. Example: counter 4 gives busy index 5
        ' and ping index 6.
        m_i64CallCtr += 1
        ResultHandler(ipa.ToString(), "pinging...", m_i64CallCtr, PINGINFOSTAT.PIS_Busy)

        '----- start async call on tread from ThreadPool
        m_i64CallCtr += 1
        Try
            Dim p As New Ping()
            AddHandler p.PingCompleted, AddressOf PingCompletedCallback
            Dim b As String = New String("a"c, 32)
            Dim buffer As Byte() = Encoding.ASCII.GetBytes(b)
            Dim i32TimeoutMs As Integer = 12000
            Dim po As New PingOptions(128, True) ' ttl 128, dont fragment
            ' SendAsync raises PingCompleted through the synchronization context current at the
            ' call. When it is called on the UI thread, the callback can update the label
            ' directly. The call data carries the index used to spot stale replies.
            p.SendAsync(ipa, i32TimeoutMs, buffer, po, New MyAsyncCallData(ipa.ToString(), m_i64CallCtr))

            SetIpAddress = True

        Catch ex As Exception
            ' Reuses the index reserved for the ping, which will not report back. The status
            ' leaves Busy, so the timer can try again.
            ResultHandler(ipa.ToString(), "Exception in SetIpAddress(IPAddress): " + ex.ToString(), m_i64CallCtr, PINGINFOSTAT.PIS_AnErrorOccured)
            SetIpAddress = False
        End Try
    End Function
    '--------------------------------------------------------
    ''' <summary>
    ''' Ip Address to be pinged as string. It can be changed as required during runtime.
    ''' </summary>
    ''' <param name="sIpa">ReadWrite string parameter. On Entry, the dotted ip address as String. Invalid addresses results in an error return. 
    ''' If the parameter is an empty string, the PingInfo request is ended (disabled). On return, the validated ip address is returned.</param>
    ''' <returns>False on error, else true</returns>
    Public Function SetIpAddress(ByRef sIpa As String) As Boolean

        '---- enable input by empty string -- disables action
        If Len(sIpa) = 0 Then
            ' A fresh index makes any reply still in flight stale, so it cannot overwrite the idle
            ' state; without an address the timer's ticks ping nothing.
            m_Ipa = Nothing
            m_IpaPending = Nothing
            m_i64CallCtr += 1
            ResultHandler(sIpa, "", m_i64CallCtr, PINGINFOSTAT.PIS_Idle)
            SetIpAddress = True
            Exit Function
        End If

        Try
            Dim ipa As IPAddress = New IPAddress(0)
            If IPAddress.TryParse(sIpa, ipa) Then
                ' a valid ip
                SetIpAddress = SetIpAddress(ipa)
                Exit Function
            Else
                ' invalid ip address
                m_i64CallCtr += 1
                ' m_Ipa is left unchanged, so a running timer keeps pinging the address set
                ' before.
                ResultHandler(sIpa, "invalid ip address", m_i64CallCtr, PINGINFOSTAT.PIS_InvalidIpAddress)
                SetIpAddress = False
            End If
        Catch ex As Exception
            m_i64CallCtr += 1
            ResultHandler(sIpa, "Exception in SetIpAddress(String): " + ex.ToString(), m_i64CallCtr, PINGINFOSTAT.PIS_AnErrorOccured)
            SetIpAddress = False
        End Try
    End Function

    '--------------------------------------------------------
    ''' <summary>
    ''' Set ping interval.
    ''' </summary>
    ''' <param name="i32Seconds">If 0 the ping request is canceled. Otherwise setups the interfall in Seconds.</param>
    ''' <returns>False on invalid input parameter / error, otherwise true</returns>
    Public Function SetInterval(ByVal i32Seconds As Integer) As Boolean
        If (i32Seconds = 0) Then
            Timer1.Stop()
            SetInterval = True
        Else
            Try
                ' Seconds become milliseconds, e.g. 5 gives 5000. A negative value is rejected by
                ' the timer and returns False, and the timer keeps its previous state.
                Timer1.Interval = i32Seconds * 1000
                Timer1.Start()
                SetInterval = True
            Catch ex As Exception
                SetInterval = False
            End Try
        End If
    End Function

    '--------------------------------------------------------
    ''' <summary>
    ''' Get current ping information.
    ''' </summary>
    ''' <returns>String with the ping information</returns>
    Public Function GetPingInfo() As String
        GetPingInfo = labPingInfo.Text
    End Function

    '--------------------------------------------------------
    ''' <summary>
    ''' PingInfo Status
    ''' Event <span Class="code">evPingInfoResult()</span> reports the PingInfo status as second parameter.
    ''' </summary>
    ''' <returns>PingInfo status</returns>
    Public Function GetPingInfoStatus() As PINGINFOSTAT
        GetPingInfoStatus = m_eStatus
    End Function

    '--------------------------------------------------------
    ''' <summary>
    ''' Event callback to receive results from PingInfo.
    ''' </summary>
    ''' <param name="sender">Event source (<span Class="code">ctlPingInfo</span> control).</param>
    ''' <param name="pinginfostatus">Status of PingInfo: See <span Class="code">PINGINFOSTAT</span></param>
    ''' <param name="sIpa">Ip address pinged</param>
    ''' <param name="sTimeSpan">Ping information</param>
    Public Event evPingInfoResult(ByVal sender As ctlPingInfo, ByVal pinginfostatus As PINGINFOSTAT, ByRef sIpa As String, ByRef sTimeSpan As String)

#End Region
#Region "private area"

    '========================================================
    ' private area
    '========================================================
    ' types
    Private Delegate Sub delegateNewResult(ByRef sIpa As String, ByRef sTimeSpan As String, i64ResultIdx As Int64, stat As PINGINFOSTAT)

    ' members
    Private m_Ipa As IPAddress
    Private m_IpaPending As IPAddress
    Private m_i64CallCtr As Int64 = 0
    Private m_eStatus As PINGINFOSTAT = PINGINFOSTAT.PIS_Idle

    '--------------------------------------------------------
    ' MyAsyncCallData
    Private Class MyAsyncCallData
        Private m_sIpa As String
        Private m_i64Tc As Int64
        Private m_i64CallIdx As Int64

        ''' <summary>
        ''' Travels as the SendAsync user state so the callback knows which address and request
        ''' index a reply belongs to.
        ''' </summary>
        Sub New(ByVal sIpa As String, ByVal i64CallIdx As Int64)
            m_sIpa = sIpa
            ' Taken when the request is sent, so the time shown with an OK reply is the send time,
            ' not the arrival time.
            m_i64Tc = DAT_DateTimeToI64(Now)
            m_i64CallIdx = i64CallIdx
        End Sub

        Function GetRequestedIpa() As String
            Return m_sIpa
        End Function
        Function GetTimecode() As Int64
            Return m_i64Tc
        End Function
        Function GetCallIdx() As Int64
            Return m_i64CallIdx
        End Function
    End Class

    '--------------------------------------------------------
    ' "PingInfo" timer event
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If m_Ipa Is Nothing Then Exit Sub
        ' Stops requests from overlapping, because the 12 s timeout can outlast a short interval.
        ' Ticks are skipped until a reply, error or cancel clears the Busy state.
        If m_eStatus = PINGINFOSTAT.PIS_Busy Then Exit Sub
        SetIpAddress(m_Ipa)
    End Sub

    '--------------------------------------------------------
    ' display label result onClick
    Private Sub labPingInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles labPingInfo.Click
        Dim s As String = "PingInfo via ICMP"
        If labPingInfo.Tag IsNot Nothing Then
            s = s & " from " + labPingInfo.Tag.ToString
        End If
        AccVbLib.AccVb_TextDisplay(labPingInfo.Text, s, 10, -36, 500, 100, True, Decimal.Zero)
    End Sub
    '--------------------------------------------------------
    ' start pending ping request on handle creation
    Private Sub ctlPingInfo_HandleCreated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.HandleCreated
        ' Replays the address that SetIpAddress stored before the handle existed.
        If Not m_IpaPending Is Nothing Then
            SetIpAddress(m_IpaPending)
        End If
    End Sub
    '--------------------------------------------------------
    ' PingInfo callback
    Private Sub PingCompletedCallback(ByVal sender As Object, ByVal e As PingCompletedEventArgs)
        ' each request has a Ping of its own: released with its answer
        RemoveHandler DirectCast(sender, Ping).PingCompleted, AddressOf PingCompletedCallback
        DirectCast(sender, Ping).Dispose()
        ' receive data from caller
        Dim od As MyAsyncCallData = CType(e.UserState, MyAsyncCallData)
        Dim sIpa As String = od.GetRequestedIpa()
        Dim i64ResultIdx As Int64 = od.GetCallIdx()

        ' evaluate results
        Dim sPingInfo As String = "undefined"
        Dim stat As PINGINFOSTAT = PINGINFOSTAT.PIS_Undefined

        If e.Cancelled Then
            stat = PINGINFOSTAT.PIS_Cancelled
            sPingInfo = "cancelled"

        ElseIf Not e.Error Is Nothing OrElse e.Reply Is Nothing Then ' Mono reports a failed send with neither error nor reply
            stat = PINGINFOSTAT.PIS_AnErrorOccured
            sPingInfo = "PingError: " + If(e.Error Is Nothing, "no reply", e.Error.ToString())

        ElseIf e.Reply.Status = IPStatus.Success Then
            stat = PINGINFOSTAT.PIS_ReplyOK
            sPingInfo = "OK: " & e.Reply.RoundtripTime & " ms from " & e.Reply.Address.ToString() & " @ " & DAT_i64ToDisplayFormat(od.GetTimecode())
        Else
            stat = PINGINFOSTAT.PIS_ReplyError
            sPingInfo = e.Reply.Status.ToString()

        End If

        ' return result to calling thread
        ResultHandler(sIpa, sPingInfo, i64ResultIdx, stat)
    End Sub

    '--------------------------------------------------------
    ' Update result in labPingInfo control and raise evPingInfoResult() event
    Private Sub ResultHandler(ByRef sIpa As String, ByRef sPingInfo As String, ByVal i64ResultIdx As Int64, ByVal status As PINGINFOSTAT)
        ' ignore results for reset or stale requests
        If i64ResultIdx = 0 Then Exit Sub

        ' Note on async call:
        ' received later does not necessarly mean later result :-(
        ' catch lately received result(s) here... derived from PingCompletedCallback...
        Static i64ResultIdxLastFromAsyncCall As Int64 = 0

        ' Indices must rise strictly. A reply whose index is not above the last one handled is
        ' dropped without touching label, status or event. This covers a slow ping overtaken by a
        ' newer address, an idle reset or a later error. The static is kept for each control
        ' instance.
        If i64ResultIdx <= i64ResultIdxLastFromAsyncCall Then Exit Sub
        i64ResultIdxLastFromAsyncCall = i64ResultIdx
        m_eStatus = status

        ' select appropriate background status
        Select Case status
            Case PINGINFOSTAT.PIS_ReplyOK
                labPingInfo.BackColor = Color.Lime
            Case PINGINFOSTAT.PIS_Busy
                labPingInfo.BackColor = Color.Yellow
            Case PINGINFOSTAT.PIS_Idle
                labPingInfo.BackColor = Color.Gray
            Case PINGINFOSTAT.PIS_Cancelled
                labPingInfo.BackColor = Color.LightSalmon
            Case PINGINFOSTAT.PIS_Undefined
                labPingInfo.BackColor = Color.BlueViolet
            Case Else
                ' PIS_ReplyError, ...
                labPingInfo.BackColor = Color.LightSalmon
        End Select

        ' display pinginfo information
        If ((status <> PINGINFOSTAT.PIS_Busy) Or (labPingInfo.Text = "-")) Then
            ' Reached only for results other than Busy, or while the label still shows its initial
            ' "-". A busy update therefore recolours the label but keeps the last result text.
            labPingInfo.Text = sPingInfo
            ' keep the last ip address pinged as tag
            ' it may differ from the current m_ipa value
            ' user ctrl can provide this information on click
            labPingInfo.Tag = sIpa
        End If

        ' raise event in calling thread
        RaiseEvent evPingInfoResult(Me, status, sIpa, sPingInfo)

    End Sub

#End Region

End Class
