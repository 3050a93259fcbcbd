Imports Xunit

Public Class StartTests

    ' The three stages with the sample host table shipped with the program (next to the test assembly):
    ' the alarm parameters choose the job window, with one line per host.
    <Fact>
    Public Sub Prolog_WithAlarmParameters_OpensJobWindowWithOneLinePerHost()
        UiThread.Run(Sub()
                         Common.CommandApp = New cApp()
                         Common.CommandApp.Prolog()
                         ' the command line is read in the last stage, after the library's start
                         AccVbLib.AccVbLib.AccVb_CmdLineArgs.sList = "alarm=Title;msg=Text;so=Object;bq=Source"
                         Assert.True(UiThread.WaitFor(Function() Global.MelsaNia.My.MyProject.Forms.frmCmdCtrl.Visible, 10000))
                         Assert.False(Global.MelsaNia.My.MyProject.Forms.frmMain.Visible)
                         Assert.Equal("KI1", Common.CommandApp.HostName)
                         Dim asNames = Global.MelsaNia.My.MyProject.Forms.frmCmdCtrl.Controls.OfType(Of ctlVaLine)().Where(Function(o) o.Visible).Select(Function(o) o.tbName.Text).OrderBy(Function(s) s)
                         Assert.Equal({"KI1", "VA1", "VA2"}, asNames)
                     End Sub)
    End Sub

End Class
