Imports Xunit

Public Class HostTabTests

    <Fact>
    Public Sub Check_LoadsBothFiles_LookupsFallBackToLocalPortAndPwd()
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "HostTabTests_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(sDir)
        ' Four lines, but GetHostCount expects 3, so the # line is not counted; VA2's services
        ' carry spaces that GetHostServices must trim to "VA,AE".
        IO.File.WriteAllLines(IO.Path.Combine(sDir, "hosts.txt"), {"# Name;IP;Dienste;Port;Passwort", "KI1;127.0.0.1;KI;;", "VA1;127.0.0.2;VA;10023;geheim", "VA2;127.0.0.3; VA , AE ;;"})
        IO.File.WriteAllLines(IO.Path.Combine(sDir, "HostServices.csv"), {"KI;Kommando-Interpreter", "VA;Video-Arbeitsplatz", "AE;Anzeige-Einheit"})
        Dim sReady As String = Nothing
        UiThread.Run(Sub()
                         Dim oHostTab As New TelveRen.frmHostTab
                         AddHandler oHostTab.evHostTabReady, Sub(sName, sIp) sReady = sName & "/" & sIp
                         ' Fills the ByRef port; the lookup for an empty port must return this
                         ' 4712 rather than the "23" given to Check.
                         AddHandler oHostTab.evGetLocalPort, Sub(ByRef sPort As String) sPort = "4712"
                         oHostTab.Check(IO.Path.Combine(sDir, "hosts.txt"), IO.Path.Combine(sDir, "HostServices.csv"), "KI", "23", "lokal")
                         ' reported after Check has returned
                         Assert.Null(sReady)
                         ' The ready event comes later, so WaitFor lets it arrive.
                         Assert.True(UiThread.WaitFor(Function() sReady IsNot Nothing))
                         Assert.Equal("KI1/127.0.0.1", sReady)

                         Assert.Equal(3, oHostTab.GetHostCount)
                         ' Host numbers are 1-based: 3 is the third data line, VA2.
                         Assert.Equal("VA2", oHostTab.GetHostName(3))
                         Assert.Equal("127.0.0.2", oHostTab.GetHostIp(2))
                         Assert.Equal("VA,AE", oHostTab.GetHostServices(3))
                         Assert.True(oHostTab.IsServiceAvailable(3, "AE"))
                         Assert.False(oHostTab.IsServiceAvailable(2, "AE"))
                         Assert.Equal("VA1", oHostTab.GetNameFromIpAddress("127.0.0.2"))
                         Assert.Equal("10023", oHostTab.GetTcpPortByIpa("127.0.0.2"))
                         Assert.Equal("geheim", oHostTab.GetRcpPwdByIpa("127.0.0.2"))
                         ' empty port and password: the local values, the port as evGetLocalPort gives it
                         Assert.Equal("4712", oHostTab.GetTcpPortByIpa("127.0.0.3"))
                         Assert.Equal("lokal", oHostTab.GetRcpPwdByIpa("127.0.0.3"))
                     End Sub)
        IO.Directory.Delete(sDir, True)
    End Sub

End Class
