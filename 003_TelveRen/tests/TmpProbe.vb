Imports Xunit
Public Class TmpProbe
    <Fact>
    Public Sub Probe()
        Dim p = Process.Start(New ProcessStartInfo("python3", "-m http.server 38123 --bind 127.0.0.1") With {.UseShellExecute = False, .WorkingDirectory = "/tmp"})
        Threading.Thread.Sleep(1500)
        Try
            UiThread.Run(Sub()
                             Dim c As New HttpRequestClient
                             Dim n As Integer = -1, sErr As String = ""
                             AddHandler c.evDataReceived, Sub(aby, sHost, hdr) n = aby.Length
                             AddHandler c.evError, Sub(sMsg, iCode) sErr = sMsg
                             Console.WriteLine("send=" & c.SendHttpReq("http://127.0.0.1:38123/"))
                             UiThread.WaitFor(Function() n >= 0 OrElse sErr <> "", 5000)
                             Console.WriteLine("http n=" & n & " err=" & sErr)
                             Try
                                 Dim psi As New ProcessStartInfo With {.FileName = "netstat", .Arguments = "-tuanp", .StandardOutputEncoding = Text.Encoding.GetEncoding("IBM850"), .RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False, .CreateNoWindow = True}
                                 Dim pr As New Process With {.StartInfo = psi}
                                 pr.Start()
                                 Console.WriteLine("len=" & pr.StandardOutput.ReadToEnd().Length)
                             Catch ex As Exception
                                 Console.WriteLine("EX " & ex.ToString)
                             End Try
                             TcpMgr.Init(Nothing, 20) : Console.WriteLine("formhandle=" & TcpMgr.IsHandleCreated) : Dim oNs As New cNetStat(TcpMgr.TcpList(0))
                             Dim sInfo As String = Nothing
                             AddHandler oNs.evPortInfo, Sub(s, iPort, sProt, loci, o) sInfo = String.Join(";", loci.Select(Function(x) x.ToString))
                             oNs.GetPortInfoAsync(38123)
                             Dim sw = Stopwatch.StartNew : UiThread.WaitFor(Function() sInfo IsNot Nothing, 15000) : Console.WriteLine("nothing=" & (sInfo Is Nothing) & " ms=" & sw.ElapsedMilliseconds)
                             Console.WriteLine("netstat: " & sInfo)
                         End Sub)
        Finally
            p.Kill()
        End Try
    End Sub
End Class
