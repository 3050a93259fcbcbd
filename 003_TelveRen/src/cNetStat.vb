' Finds which processes hold a given local port by running the system netstat tool, parsing its
' text output and raising evPortInfo with the matching rows. GetPortInfoAsync starts the work on a
' thread-pool task. CheckLocalIpPort awaits RunNetStatAsync for the raw output, rewrites each
' Linux row into the Windows column order, filters by port and protocol, and resolves each PID to
' a name through GetProcessNameById. The result is marshalled through the control given to the
' constructor, so event handlers run on that control's thread.
Option Explicit On
Option Strict On

Imports System.Windows.Forms
Imports AccVbLib
Imports AccVbLib.AccVbLib

''' <summary>
''' Runs "netstat -ano" (on Linux net-tools' "netstat -tuanp"), keeps the lines whose local port and
''' protocol match, and reports them through evPortInfo on the thread that owns the control passed
''' to the constructor.
''' </summary>
Public Class cNetStat
    Inherits cAccVbClass

    ''' <summary>
    ''' Used only for Invoke, which moves the event raise onto the thread that created this control.
    ''' </summary>
    Private ReadOnly m_oGuiControl As Control
    ''' <summary>
    ''' Decided once per instance; it picks both the netstat arguments and whether rows are
    ''' rewritten from the net-tools layout.
    ''' </summary>
    Private ReadOnly m_bUnix As Boolean = Environment.OSVersion.Platform = PlatformID.Unix
    Public Event evPortInfo(sender As cNetStat, iPort As Integer, sTransportLayerProtocol As String, loci As List(Of cConnectionInfo), oUserData As Object)

    ''' <summary>
    ''' Column indices in the Windows layout; Linux rows are rewritten into the same order before
    ''' these are used, so both platforms share one indexing.
    ''' </summary>
    Private Enum eNetStatCols As Integer
        TransportLayerProtocol = 0
        LocalCep = 1
        RemoteCep = 2
        Status = 3
    End Enum

    Public Class cConnectionInfo
        Public sTransportLayerProtocol As String = Nothing
        Public sLocalCep As String = Nothing
        Public sRemoteCep As String = Nothing
        Public sNetworkStatus As String = Nothing
        Public iProcessId As Integer = 0
        Public sProcessName As String = Nothing
        Public Overrides Function ToString() As String
            Return sProcessName & "(" & CStr(iProcessId) & ") " & sLocalCep & " <--> " & sRemoteCep & ": " & sNetworkStatus
        End Function
    End Class

    Public Sub New(ByVal oGuiControl As Control)
        m_oGuiControl = oGuiControl
    End Sub

    ''' <summary>
    ''' Returns at once without awaiting the task; the caller learns the outcome only through
    ''' evPortInfo, raised once per call, with an empty list if netstat fails.
    ''' </summary>
    Public Sub GetPortInfoAsync(iPort As Integer, Optional sTransportLayerProtocol As String = "TCP", Optional oUserData As Object = Nothing)
        Task.Run(
            Async Function()
                Dim loci As New List(Of cConnectionInfo)
                Try
                    ' If the await throws, loci keeps the empty list created above, so the event
                    ' still fires.
                    loci = Await CheckLocalIpPort(iPort, sTransportLayerProtocol)
                Catch ex As Exception
                    ' netstat could not run: the answer comes without owners
                End Try
                ' Invoke blocks this pool thread until every handler has returned.
                m_oGuiControl.Invoke(New Action(Sub() RaiseEvent evPortInfo(Me, iPort, sTransportLayerProtocol, loci, oUserData)))
            End Function
        )
    End Sub

    Private Async Function CheckLocalIpPort(iPort As Integer, sTransportLayerProtocol As String) As Task(Of List(Of cConnectionInfo))
        Dim loci As New List(Of cConnectionInfo)
        ' Split on LF only; the CR of Windows line ends is stripped per line below.
        Dim sLines() As String = (Await RunNetStatAsync()).Split(New Char() {CChar(vbLf)})
        For ii As Integer = 0 To sLines.Length - 1
            Dim sLine As String = sLines(ii)
            sLine = Replace(sLine, vbCr, "")
            If Len(sLine) = 0 Then Continue For
            Dim cols() As String = sLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' Drops blank and title lines with up to three fields; the column header passes this
            ' test but is dropped later because its local-address column holds "Local", which has
            ' no colon.
            If cols.Length <= 3 Then Continue For
            ' net-tools: "tcp[6] Recv-Q Send-Q Local Foreign [State] PID/Program" gives the Windows columns
            If m_bUnix Then
                Dim sWinCols(cols.Length - 3) As String
                ' Upper-casing and removing "6" folds tcp6 and udp6 into TCP and UDP, because the
                ' protocol is compared case-sensitively with the caller's name below.
                sWinCols(0) = Replace(UCase(cols(0)), "6", "")
                For jj As Integer = 3 To cols.Length - 1
                    sWinCols(jj - 2) = cols(jj)
                Next jj
                ' Keeps only the PID from "PID/Program".
                sWinCols(sWinCols.Length - 1) = sWinCols(sWinCols.Length - 1).Split("/"c)(0)
                cols = sWinCols
            End If
            Dim sCep As String = cols(eNetStatCols.LocalCep)
            ' the port follows the last colon, also after an IPv6 address ("[::]:135", ":::135")
            Dim portIp() As String = sCep.Split(New Char() {":"c})
            If portIp.Length < 2 Then Continue For
            ' E.g. "[::]:135" splits into "[", "", "]", "135", and the last piece is the port.
            Dim iPortNodeListener As Integer = AccVb_String2Int32(portIp(portIp.Length - 1))
            If iPortNodeListener <> iPort Then Continue For
            If cols(eNetStatCols.TransportLayerProtocol) <> sTransportLayerProtocol Then Continue For
            Dim iPid As Integer = AccVb_String2Int32(cols(cols.Length - 1))
            ' Rows whose PID column converts to 0 are skipped.
            If iPid = 0 Then Continue For
            Dim oci As New cConnectionInfo
            oci.sTransportLayerProtocol = cols(eNetStatCols.TransportLayerProtocol)
            oci.sLocalCep = sCep
            oci.sRemoteCep = cols(eNetStatCols.RemoteCep)
            oci.sNetworkStatus = If(cols.Length > 4, cols(eNetStatCols.Status), "")
            oci.iProcessId = iPid
            oci.sProcessName = GetProcessNameById(oci.iProcessId)
            loci.Add(oci)
        Next ii
        Return loci
    End Function

    Private Async Function RunNetStatAsync() As Task(Of String)
        Dim psi As New ProcessStartInfo With {
            .FileName = "netstat",
            .Arguments = If(m_bUnix, "-tuanp", "-ano"),
            .StandardOutputEncoding = Text.Encoding.GetEncoding("IBM850"),
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .UseShellExecute = False,
            .CreateNoWindow = True
        }
        Using proc As New Process With {.StartInfo = psi}
            proc.Start()
            ' Reading all output before waiting for exit keeps the child from stalling on a full
            ' output pipe.
            Dim sResult As String = proc.StandardOutput.ReadToEnd()
            ' WaitForExit runs on a pool task, so the awaiting code is not held on its own thread.
            Await Task.Run(Sub() proc.WaitForExit())
            Return sResult
        End Using
    End Function

    ''' <summary>
    ''' A process can end between the netstat run and this lookup; any exception yields "?" instead
    ''' of aborting the scan.
    ''' </summary>
    Private Function GetProcessNameById(pid As Integer) As String
        Try
            Using p As Process = Process.GetProcessById(pid)
                Return p.ProcessName
            End Using
        Catch ex As Exception
            Return "?"
        End Try
    End Function

End Class
