' Example host of LorvoRia: a BQA client program with one window (frmBqaExample, a cMainBqaClnt). Start it after
' the BQA host (here stubs/RcpPeer) with the host's address, port, RCP password and the BQA index:
'   mono LorvoRiaExample.exe tcp=ipa=127.0.0.1 ipp=<port> pwd=<RCP password> bqa=<n> [so=<object>] [bq=<image source>]
' What happens is written to stdout; the program ends when the BQA says cmd=end or the connection ends.
Imports AccVbLib.AccVbLib
Imports LorvoRia

Module Program

    <STAThread()> Public Sub Main()
        AccVb_Init("LorvoRiaExample", "", "", True, ";", Nothing)
        Dim oApp As New cAppBqaClient(AccVb_AppComponent)
        oApp.SoName = AccVb_CmdLineArgs.GetValue("so", "")
        oApp.BqName = AccVb_CmdLineArgs.GetValue("bq", "")
        Dim frm As New frmBqaExample(oApp)
        AccVb_AppIsRunning()
        Application.Run(frm)
    End Sub

End Module
