Option Strict Off
Option Explicit On

Imports AccVbLib
Imports AccVbLib.AccVbLib

''' <summary>
''' The host table: which PCs exist, their addresses, services and RCP access.
''' hosts.txt holds one host a line: name;address;services;RCP port;RCP password, the services
''' separated by ","; an empty port or password falls back to the local values. HostServices.csv
''' holds one service a line: code;description. Lines starting with "#" are comments.
''' Hosts are numbered from 1.
''' </summary>
Public Class frmHostTab
    Inherits AccVbForm

    Private Class cHost
        Public sName As String
        Public sIp As String
        Public lstServices As New List(Of String)
        Public sTcpPort As String
        Public sRcpPwd As String
    End Class

    Private m_lstHosts As New List(Of cHost)
    Private m_dicServices As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private m_sLocalPort As String = ""
    Private m_sLocalPwd As String = ""

    Public Event evHostTabReady(ByVal sHostName As String, ByVal sHostIp As String)
    Public Event evGetLocalPort(ByRef sPort As String)
    Public Event evGetLocalPwd(ByRef sPwd As String)

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Loads both files, finds this PC's entry (by its host name or one of its addresses) and raises
    ''' evHostTabReady with it once the caller has returned.
    ''' </summary>
    Public Sub Check(ByVal sHostTabFile As String, ByVal sHostServicesFile As String, ByVal sMyService As String, ByVal sLocalPort As String, ByVal sLocalPwd As String)
        m_sLocalPort = sLocalPort
        m_sLocalPwd = sLocalPwd
        m_lstHosts.Clear()
        m_dicServices.Clear()

        For Each a As String() In ReadLines(sHostServicesFile)
            m_dicServices(a(0)) = If(a.Length > 1, a(1), "")
        Next
        For Each aLine As String() In ReadLines(sHostTabFile)
            Dim oHost As New cHost
            Dim a() As String = aLine
            ReDim Preserve a(4)
            oHost.sName = Trim(a(0))
            oHost.sIp = Trim(a(1))
            For Each sService As String In Split(a(2), ",")
                If Len(Trim(sService)) Then oHost.lstServices.Add(Trim(sService))
            Next
            oHost.sTcpPort = Trim(a(3))
            oHost.sRcpPwd = a(4)
            m_lstHosts.Add(oHost)
        Next

        ' this PC: its host name or one of its addresses
        Dim lstLocalIps As New List(Of String)
        For Each oNic As Net.NetworkInformation.NetworkInterface In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            For Each oAddr As Net.NetworkInformation.UnicastIPAddressInformation In oNic.GetIPProperties().UnicastAddresses
                lstLocalIps.Add(oAddr.Address.ToString)
            Next
        Next
        Dim oLocal As cHost = Nothing
        For Each oHost As cHost In m_lstHosts
            If String.Equals(oHost.sName, Environment.MachineName, StringComparison.OrdinalIgnoreCase) Or lstLocalIps.Contains(oHost.sIp) Then
                oLocal = oHost
                Exit For
            End If
        Next

        Dim sName As String = Environment.MachineName
        Dim sIp As String = ""
        If oLocal Is Nothing Then
            AccVb_Msg(Me, MSGLEVEL.MSG_LEVEL_ERRORS, "HostTab", "Dieser PC (" & sName & ") fehlt in der Host-Tabelle '" & sHostTabFile & "'.")
        Else
            sName = oLocal.sName
            sIp = oLocal.sIp
            If Not oLocal.lstServices.Contains(sMyService, StringComparer.OrdinalIgnoreCase) Then
                AccVb_Msg(Me, MSGLEVEL.MSG_LEVEL_INFOS, "HostTab", "Dieser PC (" & sName & ") hat in der Host-Tabelle den Dienst '" & sMyService & "' nicht.")
            End If
        End If

        ' reported after the caller has returned, on this (the UI) thread
        If Not IsHandleCreated Then CreateHandle()
        BeginInvoke(New Action(Sub() RaiseEvent evHostTabReady(sName, sIp)))
    End Sub

    Public Function GetHostCount() As Integer
        Return m_lstHosts.Count
    End Function

    Public Function GetHostName(ByVal i As Integer) As String
        If i < 1 Or i > m_lstHosts.Count Then Return ""
        Return m_lstHosts(i - 1).sName
    End Function

    Public Function GetHostIp(ByVal i As Integer) As String
        If i < 1 Or i > m_lstHosts.Count Then Return ""
        Return m_lstHosts(i - 1).sIp
    End Function

    Public Function GetHostServices(ByVal i As Integer) As String
        If i < 1 Or i > m_lstHosts.Count Then Return ""
        Return Join(m_lstHosts(i - 1).lstServices.ToArray, ",")
    End Function

    Public Function IsServiceAvailable(ByVal i As Integer, ByVal sService As String) As Boolean
        If i < 1 Or i > m_lstHosts.Count Then Return False
        Return m_lstHosts(i - 1).lstServices.Contains(sService, StringComparer.OrdinalIgnoreCase)
    End Function

    Public Function GetNameFromIpAddress(ByVal sIp As String) As String
        Dim oHost As cHost = FindByIp(sIp)
        If oHost Is Nothing Then Return sIp
        Return oHost.sName
    End Function

    ''' <summary>The host's RCP port; an empty or unknown one is the local port, which evGetLocalPort may replace.</summary>
    Public Function GetTcpPortByIpa(ByVal sIp As String) As String
        Dim oHost As cHost = FindByIp(sIp)
        If oHost IsNot Nothing AndAlso Len(oHost.sTcpPort) Then Return oHost.sTcpPort
        Dim sPort As String = m_sLocalPort
        RaiseEvent evGetLocalPort(sPort)
        Return sPort
    End Function

    ''' <summary>The host's RCP password; an empty or unknown one is the local password, which evGetLocalPwd may replace.</summary>
    Public Function GetRcpPwdByIpa(ByVal sIp As String) As String
        Dim oHost As cHost = FindByIp(sIp)
        If oHost IsNot Nothing AndAlso Len(oHost.sRcpPwd) Then Return oHost.sRcpPwd
        Dim sPwd As String = m_sLocalPwd
        RaiseEvent evGetLocalPwd(sPwd)
        Return sPwd
    End Function

    Private Function FindByIp(ByVal sIp As String) As cHost
        For Each oHost As cHost In m_lstHosts
            If oHost.sIp = Trim(sIp) Then Return oHost
        Next
        Return Nothing
    End Function

    ' The fields of each line that is neither empty nor a comment; a missing file is reported and read as empty.
    Private Function ReadLines(ByVal sFile As String) As List(Of String())
        Dim lst As New List(Of String())
        If Not IO.File.Exists(sFile) Then
            AccVb_Msg(Me, MSGLEVEL.MSG_LEVEL_ERRORS, "HostTab", "Die Datei '" & sFile & "' fehlt.")
            Return lst
        End If
        For Each sLine As String In IO.File.ReadAllLines(sFile, System.Text.Encoding.GetEncoding(1252))
            If Len(Trim(sLine)) = 0 Or Trim(sLine).StartsWith("#") Then Continue For
            lst.Add(Split(sLine, ";"))
        Next
        Return lst
    End Function

    Private Sub frmHostTab_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Not Visible Then Exit Sub
        ' filled when shown, so the port shows the local value as it is now
        lvHosts.Items.Clear()
        For Each oHost As cHost In m_lstHosts
            Dim lstDescr As New List(Of String)
            For Each sService As String In oHost.lstServices
                lstDescr.Add(If(m_dicServices.ContainsKey(sService), sService & " (" & m_dicServices(sService) & ")", sService))
            Next
            lvHosts.Items.Add(New ListViewItem(New String() {oHost.sName, oHost.sIp, Join(lstDescr.ToArray, ", "), GetTcpPortByIpa(oHost.sIp)}))
        Next
    End Sub
End Class
