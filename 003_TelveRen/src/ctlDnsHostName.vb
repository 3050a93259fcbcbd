Imports System.Net
Imports AccVbLib

''' <summary>
''' 
''' <span Class="code">ctlDnsHostName</span> provides a output field for the DNS host name of an ip address.
''' It starts the reverse lookup as asynchronous call on a thread from the ThreadPool.
''' When the result is avaiable, the output field is updated and the <span Class="code">evDnsHostNameResult</span> event is raised on the thread of the control.
''' </summary>
Public Class ctlDnsHostName
    Inherits AccVbLib.AccVbUserControl
#Region "Public types and members"
    '========================================================
    ' public types and members
    '========================================================
    ''' <summary>
    ''' Host name states; the first four characters are a prefix (the status windows cut them off)
    ''' </summary>
    Enum GETHOSTNAMESTAT
        HNS_Idle
        ''' <summary>
        ''' Set when a lookup starts, until its result replaces it.
        ''' </summary>
        HNS_Busy
        HNS_HostNameValid
        HNS_HostNameNotFound
        HNS_AnErrorOccured
    End Enum
    '--------------------------------------------------------
    ''' <summary>
    ''' Sets the ip address to be resolved and starts the lookup
    ''' </summary>
    ''' <param name="ipa">Ip address, as <span Class="code">System.Net.IPAddress</span></param>
    ''' <returns>False on error, otherwise true.</returns>
    Public Function SetIpAddress(ByVal ipa As IPAddress) As Boolean
        m_Ipa = ipa
        ' The rows of the TCP and UDP managers are mostly never shown, so the handle needed to report
        ' back on this thread is created here.
        If Not IsHandleCreated Then CreateHandle()
        If ipa Is Nothing Then
            m_i64CallCtr += 1
            ResultHandler("", "", m_i64CallCtr, GETHOSTNAMESTAT.HNS_Idle)
            Return True
        End If

        ' Like ctlPingInfo: the busy marker and the lookup get different indices, so the result
        ' always outranks its own busy marker.
        m_i64CallCtr += 1
        ResultHandler(ipa.ToString(), "resolving...", m_i64CallCtr, GETHOSTNAMESTAT.HNS_Busy)

        '----- start async call on tread from ThreadPool
        m_i64CallCtr += 1
        Dim sIpa As String = ipa.ToString()
        Dim i64CallIdx As Int64 = m_i64CallCtr
        Try
            Dns.BeginGetHostEntry(ipa, Sub(ar As IAsyncResult) GetHostEntryCallback(ar, sIpa, i64CallIdx), Nothing)
            Return True
        Catch ex As Exception
            ResultHandler(sIpa, "Exception in SetIpAddress: " & ex.Message, i64CallIdx, GETHOSTNAMESTAT.HNS_AnErrorOccured)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The address set last; Nothing until one is set.
    ''' </summary>
    Public ReadOnly Property IPAddress As IPAddress
        Get
            Return m_Ipa
        End Get
    End Property

    ''' <summary>
    ''' The host name found, "" until then or if none was found.
    ''' </summary>
    Public Function GetHostName() As String
        Return m_sHostName
    End Function

    Public Function GetHostNameStatus() As GETHOSTNAMESTAT
        Return m_eStatus
    End Function

    ''' <summary>
    ''' Result of a lookup, raised on the thread of the control.
    ''' </summary>
    ''' <param name="sDnsName">host name, or the error text</param>
    Public Event evDnsHostNameResult(ByVal sender As ctlDnsHostName, ByVal hostnamestatus As GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String)

#End Region
#Region "private area"

    '========================================================
    ' private area
    '========================================================
    Private WithEvents labHostName As New Label With {.Dock = DockStyle.Fill, .Text = "-"}
    Private m_Ipa As IPAddress
    Private m_i64CallCtr As Int64 = 0
    Private m_eStatus As GETHOSTNAMESTAT = GETHOSTNAMESTAT.HNS_Idle
    Private m_sHostName As String = ""
    Private m_i64ResultIdxLast As Int64 = 0

    Public Sub New()
        Me.Controls.Add(labHostName)
    End Sub

    '--------------------------------------------------------
    ' lookup callback (ThreadPool)
    Private Sub GetHostEntryCallback(ByVal ar As IAsyncResult, ByVal sIpa As String, ByVal i64CallIdx As Int64)
        Dim sName As String
        Dim stat As GETHOSTNAMESTAT
        Try
            sName = Dns.EndGetHostEntry(ar).HostName
            stat = If(Len(sName) = 0 OrElse sName = sIpa, GETHOSTNAMESTAT.HNS_HostNameNotFound, GETHOSTNAMESTAT.HNS_HostNameValid)
        Catch ex As Sockets.SocketException
            sName = ex.Message
            stat = GETHOSTNAMESTAT.HNS_HostNameNotFound
        Catch ex As Exception
            sName = ex.Message
            stat = GETHOSTNAMESTAT.HNS_AnErrorOccured
        End Try
        ' return result to the thread of the control
        Try
            BeginInvoke(New Action(Sub() ResultHandler(sIpa, sName, i64CallIdx, stat)))
        Catch ex As Exception
            ' control already disposed
        End Try
    End Sub

    '--------------------------------------------------------
    ' Update the field and raise evDnsHostNameResult()
    Private Sub ResultHandler(ByVal sIpa As String, ByVal sDnsName As String, ByVal i64ResultIdx As Int64, ByVal status As GETHOSTNAMESTAT)
        ' a result older than the last one handled is dropped (the address was changed meanwhile)
        If i64ResultIdx <= m_i64ResultIdxLast Then Exit Sub
        m_i64ResultIdxLast = i64ResultIdx
        m_eStatus = status
        m_sHostName = If(status = GETHOSTNAMESTAT.HNS_HostNameValid, sDnsName, "")

        Select Case status
            Case GETHOSTNAMESTAT.HNS_HostNameValid
                labHostName.Text = sDnsName
            Case GETHOSTNAMESTAT.HNS_Busy, GETHOSTNAMESTAT.HNS_Idle
                labHostName.Text = "-"
            Case Else
                labHostName.Text = "?"
        End Select
        labHostName.Tag = sIpa

        RaiseEvent evDnsHostNameResult(Me, status, sIpa, sDnsName)
    End Sub

#End Region

End Class
