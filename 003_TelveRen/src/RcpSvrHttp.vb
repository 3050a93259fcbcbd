''' <summary>
''' A simple protocol handler that tries to loads a file from a directory as *.html file.
''' </summary>
''' <remarks></remarks>
Partial Public Class RcpSvrHttp
    Inherits cRcpBase

    Private Const cnstHttpSvrName As String = "RalvibexHttpSvr"
    Private Const cnstHttpSvrVersion As String = "1.0.0.1"

    Private Const cnstGet As String = "GET "
    Private Const cnstHttp As String = " HTTP/"

    ''' <summary>
    ''' The root dir, to load files from
    ''' </summary>
    ''' <remarks></remarks>
    Private m_sRootDir As String
    Private m_sHttpVer As String

    Private m_iMyStatusIdx As Integer

    Private WithEvents m_oDefragLines As AccVbLib.cDefragLines

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="sHttpRootDir">Will not check the dir, but create the dir in case it is not there. You 
    ''' may rather send 'from nowhere then you just want to send one simple generic HTML text from the code.</param>
    ''' <remarks>This will be mainly for debug. The apps themself are rather supposed to import iRcp and send
    ''' any generated data on their own.</remarks>
    Public Sub New(sHttpRootDir As String)
        Me.New()
        AccVbLib.AccVb_AddBackslash(sHttpRootDir)
        m_sRootDir = sHttpRootDir
    End Sub


    ''' <summary>
    ''' This is a central api, to allow to send any HTTP status using our known URL names for background pages
    ''' as a background. Or returning more http..
    ''' </summary>
    ''' <param name="sHttpStatus"></param>
    Public Sub SendHttpStatus(ByRef sHttpStatus As String, Optional bClose As Boolean = False, Optional sMoreParams As String = Nothing)
        AccVbLib.LogMgr.LogMsg(Me, "cRcpSvrHttp: SendHttpStatus '" & sHttpStatus & "'", 15)


        p_losStatus(m_iMyStatusIdx) = "HTTP/" & m_sHttpVer & " Status " & sHttpStatus

        ' Even if used in very old html versions:
        Dim oSB As New System.Text.StringBuilder
        oSB.Append("HTTP/" & m_sHttpVer & " " & sHttpStatus & vbNewLine)
        oSB.Append("Server: " & cnstHttpSvrName & "/" & cnstHttpSvrVersion & " (Windows)" & vbNewLine)

        If bClose Then
            oSB.Append("Connection: close" & vbNewLine)
        Else
            oSB.Append("Connection: Keep-Alive" & vbNewLine)
        End If

        If sMoreParams IsNot Nothing Then
            oSB.Append(sMoreParams)
        Else
            ' a reply without body: its length and the empty line that ends the header
            oSB.Append("Content-Length: 0" & vbNewLine & vbNewLine)
        End If
        TcpSend(oSB.ToString)


        If bClose Then
            TcpDisconnect()
        End If
    End Sub

    Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)

        ' Static locals here belong to each instance. Until a complete request line has been seen,
        ' data is buffered; after that, everything goes straight to m_oDefragLines.
        Static bFirst As Boolean = False
        If bFirst Then
            If m_oDefragLines IsNot Nothing Then

                m_oDefragLines.Analyse(sData)
            End If
        Else
            ' wait for header being complete.
            Static s_oSB As New System.Text.StringBuilder

            ' TCP data can arrive in pieces, so it is collected until GetPathFromUrl finds a whole
            ' "GET ... HTTP/x" line ending in vbCr.
            s_oSB.Append(sData)

            Dim sT As String = s_oSB.ToString
            If Len(GetPathFromUrl(sT)) Then
                bThisIsForMe = True
                bFirst = True

                p_sRemoteHostName = HostTab.GetNameFromIpAddress(Tcp.RemoteIP)

                Dim bIgn As Boolean = False
                sT = s_oSB.ToString
                ' With bFirst now True, this call hands the buffered data to m_oDefragLines, so
                ' the first request is handled like every later one.
                EventhandlerTcpIncomingData(sT, bIgn)
                s_oSB.Clear()
            End If
        End If
    End Sub

    Private Sub EventhandlerDispose()
        AccVbLib.cObjectMgr.DisposeObj(m_oDefragLines)
    End Sub

    Private Sub m_oDefragLines_evLineComplete(ByRef sLine As String) Handles m_oDefragLines.evLineComplete

        ' GetPathFromUrl only accepts a line that has a vbCr after the version, so one is added
        ' here.
        Dim sPageName As String = GetPathFromUrl(sLine & vbCr)
        If Len(sPageName) Then
            ' Only the text before the first "?" and the piece after it are used. Anything after a
            ' second "?" is dropped.
            Dim sAllPars() As String = Split(sPageName, "?")
            sPageName = sAllPars(0)
            If Len(sPageName) Then
                Dim sPars As String = ""
                If sAllPars.Length > 1 Then
                    sPars = sAllPars(1)
                End If

                AccVbLib.LogMgr.LogMsg(Me, "cRcpSvrHttp: navigating to '" & sPageName & "'" & sPars, 15)

                p_losStatus(m_iMyStatusIdx) = "navigating '" & sPageName & "'" & sPars

                Dim oFileData() As Byte = Nothing
                Dim bPreventProcessing As Boolean = False
                ' The application may supply the data itself, or set bPreventProcessing and answer
                ' on its own.
                TcpMgr.TelveRen_AnnounceHttpRequest(Me, sPageName, sPars, oFileData, bPreventProcessing)
                If Not bPreventProcessing Then
                    If oFileData Is Nothing Then
                        If Len(m_sRootDir) = 0 Then

                            SendHttpStatus("423 Locked", True)
                            Return
                        End If
                        ' The path must be decoded first (GetPathFromUrl does this) so that an
                        ' encoded "..%2F" also becomes "..\" and is rejected here, along with
                        ' drive paths and UNC paths.
                        sPageName = Replace(sPageName, "/", "\")
                        If sPageName.Contains("..\") OrElse sPageName.Contains(":\") OrElse sPageName.StartsWith("\\") Then
                            SendHttpStatus("403 Forbidden", True)
                            Return
                        End If

                        Try
                            If Not IO.Directory.Exists(m_sRootDir) Then
                                IO.Directory.CreateDirectory(m_sRootDir)
                            End If
                        Catch ex As Exception
                            SendHttpStatus("403 Forbidden", True)
                            Return
                        End Try

                        sPageName = m_sRootDir & sPageName


                        If Not IO.File.Exists(sPageName) Then
                            SendHttpStatus("404 Not Found", True)
                            Return
                        End If

                        oFileData = AccVbLib.AccVb_FileRead(sPageName, False, True, False, "")

                    End If
                    Dim oSB As New System.Text.StringBuilder

                    ' The length is the byte count of the body, which ends the reply.
                    oSB.Append("Content-Length: " & oFileData.Length & vbNewLine)
                    oSB.Append("Content-Language: de" & vbNewLine)

                    ' The extension comes from the request path even when the application supplied
                    ' the data. Unknown extensions are sent as text/html.
                    Select Case LCase(IO.Path.GetExtension(sPageName))
                        Case ".jpg", ".jpeg", ".jpe"
                            oSB.Append("Content-Type: image/jpeg" & vbNewLine)
                        Case ".bmp"
                            oSB.Append("Content-Type: image/bmp" & vbNewLine)
                        Case ".gif"
                            oSB.Append("Content-Type: image/gif" & vbNewLine)
                        Case ".png"
                            oSB.Append("Content-Type: image/png" & vbNewLine)
                        Case Else
                            oSB.Append("Content-Type: text/html" & vbNewLine)
                    End Select


                    oSB.Append(vbNewLine)

                    ' The header ends with the empty line added above, and the connection stays
                    ' open (Keep-Alive).
                    SendHttpStatus("200 OK", False, oSB.ToString)
                    TcpSend(oFileData)

                    AccVbLib.LogMgr.LogMsg(Me, "cRcpSvrHttp: data sent!", 15)

                End If
            End If
        End If
    End Sub

    Private Function GetPathFromUrl(ByRef sData As String) As String
        Dim lPos As Integer = InStr(sData, cnstGet)
        ' The request must start with "GET ". Other methods, or leading bytes, give Nothing.
        If lPos = 1 Then
            Dim lPosVer As Integer = InStr(lPos, sData, cnstHttp)
            If lPosVer > lPos Then
                Dim lPosLineBreak As Integer = InStr(lPosVer, sData, vbCr)
                If lPosLineBreak > lPosVer Then
                    ' For "GET /a HTTP/1.1" & vbCr: lPos=1, lPosVer=7, lPosLineBreak=16, so
                    ' lLenVer=16-7-6=3 and the version is "1.1".
                    Dim lLenVer As Integer = lPosLineBreak - lPosVer - Len(cnstHttp)
                    If lLenVer > 1 And lLenVer < 6 Then
                        m_sHttpVer = sData.Substring(lPosVer + Len(cnstHttp) - 1, lLenVer)

                        ' With the same line, lLenCmd=7-1-4-1=1 and sCmd="a". The leading "/" is
                        ' always cut off.
                        Dim lLenCmd As Integer = lPosVer - lPos - Len(cnstGet) - 1
                        Dim sCmd As String = sData.Substring(lPos + Len(cnstGet), lLenCmd)


                        If InStr(sCmd, vbCr) = 0 And InStr(sCmd, vbLf) = 0 Then
                            sCmd = Uri.UnescapeDataString(sCmd)
                            ' "GET / HTTP/1.1" leaves an empty path, which is served as
                            ' index.html.
                            If Len(sCmd) = 0 Then
                                sCmd = "index.html"
                            End If
                            Return sCmd
                        End If
                    End If
                    ' Invalid, not a proper command.
                End If
                ' we need to have received the status line before we can begin with navigation.
            End If
            ' we need to receive at least 'GET / HTTP/' before we can accept as a command.
        End If
        ' Sorry, no command;
        Return Nothing
    End Function

End Class
