' Shared by the VB test projects: a program that a test runs in its own process (a stand-in or example of the
' build, curl, a python peer), with its standard output and error collected line by line and its standard
' input to write; and a free loopback port for it.
Imports System.Net
Imports System.Net.Sockets

Public Class cChildProgram
    Implements IDisposable

    Private ReadOnly m_oProc As Process
    Private ReadOnly m_sbOut As New Text.StringBuilder

    ''' <summary>Starts sFile with sArgs; a file ending in .exe is one of the build's, run by mono from the test's folder.</summary>
    Public Sub New(ByVal sFile As String, ByVal sArgs As String)
        If sFile.EndsWith(".exe") Then
            sArgs = """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sFile) & """ " & sArgs
            sFile = "mono"
        End If
        m_oProc = New Process With {.StartInfo = New ProcessStartInfo(sFile, sArgs) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}}
        AddHandler m_oProc.OutputDataReceived, Sub(s, e) AddOut(e.Data)
        AddHandler m_oProc.ErrorDataReceived, Sub(s, e) AddOut(e.Data)
        m_oProc.Start()
        m_oProc.BeginOutputReadLine()
        m_oProc.BeginErrorReadLine()
    End Sub

    Private Sub AddOut(ByVal sLine As String)
        If sLine Is Nothing Then Exit Sub
        SyncLock m_sbOut
            m_sbOut.AppendLine(sLine)
        End SyncLock
    End Sub

    Public ReadOnly Property Output As String
        Get
            SyncLock m_sbOut
                Return m_sbOut.ToString
            End SyncLock
        End Get
    End Property

    Public Function Has(ByVal sText As String) As Boolean
        Return Output.Contains(sText)
    End Function

    ''' <summary>Pumps messages until the output holds sText.</summary>
    Public Function WaitOut(ByVal sText As String, Optional ByVal iMs As Integer = 10000) As Boolean
        Return UiThread.WaitFor(Function() Has(sText), iMs)
    End Function

    Public ReadOnly Property HasExited As Boolean
        Get
            Return m_oProc.HasExited
        End Get
    End Property

    Public Sub Send(ByVal sLine As String)
        m_oProc.StandardInput.WriteLine(sLine)
        m_oProc.StandardInput.Flush()
    End Sub

    Public Function WaitForExit(ByVal iMs As Integer) As Boolean
        Return m_oProc.WaitForExit(iMs)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_oProc.HasExited Then m_oProc.Kill()
        m_oProc.WaitForExit(5000)
        m_oProc.Dispose()
    End Sub

    Public Shared Function FreePort() As String
        Dim oFree As New TcpListener(IPAddress.Loopback, 0)
        oFree.Start()
        FreePort = CStr(CType(oFree.LocalEndpoint, IPEndPoint).Port)
        oFree.Stop()
    End Function
End Class
