' Example host of LorvoRia: its window. It shows the URL the BQA pushes and reports it back as status, sends a
' picture of itself on the BQA's command "snapshot" (or its button), and writes what happens to stdout.
Imports System.IO
Imports AccVbLib.AccVbLib
Imports AccVbLib.DateAndTimeLib
Imports LorvoRia

Public Class frmBqaExample
    Inherits cMainBqaClnt

    Private ReadOnly m_a As cAppBqaClient
    Private ReadOnly labUrl As New Label With {.Dock = DockStyle.Top, .Height = 24}
    Private ReadOnly lstLog As New ListBox With {.Dock = DockStyle.Fill}
    Private WithEvents cbSnapshot As New Button With {.Dock = DockStyle.Bottom, .Text = "Bild senden"}

    Public Sub New(ByVal a As cAppBqaClient)
        MyBase.New(a)
        m_a = a
        ClientSize = New Size(480, 240)
        ' the filling control first: it is docked last
        Controls.Add(lstLog)
        Controls.Add(labUrl)
        Controls.Add(cbSnapshot)
        ' cMainBqaClnt forwards only the URLs; the commands come from the client itself
        AddHandler m_a.RcpClntBqa.evBqaClntCmd, AddressOf EventhandlerBqaClntCmd
    End Sub

    Private Sub Log(ByVal sText As String)
        Console.WriteLine(sText)
        lstLog.Items.Add(sText)
    End Sub

    Private Sub Me_evBqaClntUrl(ByVal sUrl As String) Handles MyBase.evBqaClntUrl
        labUrl.Text = sUrl
        Log("url " & sUrl)
        Log("status sent: " & SendStatus("url " & sUrl))
    End Sub

    Private Sub EventhandlerBqaClntCmd(ByVal lIdx As Integer, ByVal sCmd As String)
        If lIdx <> p_iInstanceIdx Then Exit Sub
        Log("cmd " & sCmd)
        If sCmd = "snapshot" Then SendSnapshot()
    End Sub

    Private Sub cbSnapshot_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cbSnapshot.Click
        SendSnapshot()
    End Sub

    ''' <summary>
    ''' Sends a picture of the window (PNG) as a live image.
    ''' </summary>
    Private Sub SendSnapshot()
        Dim abyImg() As Byte
        Using bmp As New Bitmap(ClientSize.Width, ClientSize.Height)
            ' the window's area as the screen shows it (under Mono, DrawToBitmap draws only the background)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.CopyFromScreen(PointToScreen(Point.Empty), Point.Empty, ClientSize)
            End Using
            Using ms As New MemoryStream
                bmp.Save(ms, Imaging.ImageFormat.Png)
                abyImg = ms.ToArray()
            End Using
        End Using
        Dim bSuccess As Boolean
        SendImg(DAT_GetCurrentTimeInUTC17(), ClientSize.Width, ClientSize.Height, VIDEOWINTYP.VWT_LIVE, abyImg, bSuccess)
        Log("image sent: " & bSuccess & ", " & abyImg.Length & " bytes")
    End Sub

    Private Sub Me_evEitpImgSent(ByVal sSo As String, ByVal sBq As String, ByVal sTc As String, ByVal eType As VIDEOWINTYP) Handles MyBase.evEitpImgSent
        Log("image acknowledged: so=" & sSo & " bq=" & sBq & " time=" & sTc & " type=" & eType.ToString)
    End Sub

    Private Sub Me_evTerminate() Handles MyBase.evTerminate
        Log("terminated")
    End Sub

End Class
