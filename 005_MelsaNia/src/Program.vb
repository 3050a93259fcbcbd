Option Strict Off
Option Explicit On

Module Program

    ''' <summary>
    ''' Creates the application, shows the start window and enters the three-stage start; the
    ''' message loop runs without a main form, so the hidden start window does not end it. The
    ''' program ends through cApp.TerminateHandler's End.
    ''' </summary>
    <STAThread()> Public Sub Main()
        CommandApp = New cApp()
        frmStart.Show()
        CommandApp.Prolog()
        Application.Run()
    End Sub

End Module
