' Sends HTTP or HTTPS requests asynchronously with HttpWebRequest and reports results as events on
' the thread that created the instance. The URL and string overloads of SendHttpReq all end in the
' host-plus-path overload, which builds the request. A request with a body or an explicit method
' goes through GetRequestStreamCallback and then GetResponseCallback. A plain GET goes through
' InitialResponseCallback, which answers a 401 carrying WWW-Authenticate with one
' digest-authenticated retry. Responses are read fully into cHttpResponseData on the callback
' thread and posted through the captured synchronization context to FireEventOnCallThread, while
' failures are posted to FireErrorOnCallThread and reach NotifyError. The current request, the
' pending post bytes and the last cookie live in instance fields, so overlapping requests on one
' instance share them.
Imports System.Net
Imports System.IO
Imports AccVbLib
Imports System.Net.Configuration
Imports System.Reflection
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.ComponentModel

Public Class HttpRequestClient

    ''' <summary>
    ''' Raised on the creating thread with the whole response body, the response's AbsolutePath (not
    ''' a host, despite the parameter name) and the response headers.
    ''' </summary>
    Public Event evDataReceived(ByVal abyHttpRsp() As Byte, ByVal sHttpRspHost As String, ByVal hHttpHeaders As WebHeaderCollection)
    ''' <summary>
    ''' Raised by NotifyError with the formatted message and a code that is the HTTP status, else a
    ''' Win32 error code, else the exception's HResult.
    ''' </summary>
    Public Event evError(ByVal sErrMsg As String, ByVal iErrorCode As Integer)

    ' Speichert eine Referenz auf den SynchronizationContext,
    ' der beim Beginn der Http-Anfrage gültig ist, als Klassenreferenz im MainThread.
    ' Damit kann von allen HttpWebRequest Call-Back-Routinen wieder in den
    ' Einflussbereich dieses Threads zurückverwiesen werden...
    Private ReadOnly m_WFSC As WindowsFormsSynchronizationContext = New WindowsFormsSynchronizationContext()

    ''' <summary>
    ''' Holds the request most recently built by the host-plus-path SendHttpReq; each new call
    ''' replaces it.
    ''' </summary>
    Private m_hwRequest As HttpWebRequest
    ''' <summary>
    ''' Read only when GetRequestStreamCallback runs, not when the request is started, so it holds
    ''' whatever the latest SendHttpReq call stored at that moment.
    ''' </summary>
    Private m_abyPostData() As Byte = Nothing
    ''' <summary>
    ''' Last non-empty Set-Cookie value, stored on the creating thread by FireEventOnCallThread and
    ''' sent as a Cookie header with every later request from this instance.
    ''' </summary>
    Private m_sCookie As String = ""

    Public Function SendHttpReq(ByVal sUrl As String, Optional ByVal abyPostData() As Byte = Nothing, Optional ByVal spt As SecurityProtocolType = SecurityProtocolType.SystemDefault, Optional ByVal losHeaders As List(Of String) = Nothing) As Boolean
        Try

            Dim uri As New Uri(sUrl)

            Dim asubUsrPwd() = uri.UserInfo.Split(":"c)
            Dim sUsr As String = ""
            Dim sPwd As String = ""
            ' Credentials are taken only when the user info holds exactly one colon; no colon or
            ' several colons leave both empty.
            If asubUsrPwd.Length = 2 Then
                sUsr = asubUsrPwd(0)
                sPwd = asubUsrPwd(1)
            End If

            ' The port is always written out, with Uri supplying the scheme default when the URL
            ' has none, such as 443 for https or 80 for http.
            Dim sIpa As String = uri.Scheme & System.Uri.SchemeDelimiter & uri.Host & ":" & uri.Port.ToString
            Return SendHttpReq(sIpa, uri.PathAndQuery, abyPostData, sUsr, sPwd, Nothing, Nothing, Nothing, spt, losHeaders, Nothing)
        Catch ex As Exception
            ' A malformed URL makes the Uri constructor throw; it is reported through evError and
            ' nothing is sent.
            NotifyError("SendHttpReq(" & sUrl & ") results in ", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as the request is underway, and the real outcome arrives later as
    ''' evDataReceived or evError; False means it failed before anything was sent.
    ''' </summary>
    Public Function SendHttpReq(ByVal sIpa As String, ByVal sPath As String, Optional ByVal abyPostData() As Byte = Nothing, Optional ByVal sUsr As String = "", Optional ByVal sPwd As String = "", Optional ByVal sUserAgent As String = Nothing, Optional ByVal sContentType As String = Nothing, Optional ByVal sReferer As String = Nothing, Optional ByVal spt As SecurityProtocolType = SecurityProtocolType.SystemDefault, Optional ByVal losHeaders As List(Of String) = Nothing, Optional ByVal sWebRequestMethod As String = Nothing) As Boolean

        ' Without a host address, no Uri can be built, so the call stops here with an error event.
        If Len(sIpa) = 0 Then
            NotifyError("SendHttpReq(" & sIpa & "/" & sPath & ") results in ", New Exception("no IP address specified!"))
            Return False
        End If

        Try
            ' The protocol assignment after this log call changes ServicePointManager for the
            ' whole process, not just this request.
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "HTTP --> " & sIpa & "/" & sPath, 15)
            ' The following command is recommended by Microsoft - otherwise I got the error message:
            '  "Could not create SSL/TLS Secure Channel" when trying to send HTTP requests to the MS server...
            System.Net.ServicePointManager.SecurityProtocol = spt
            Dim uri As New Uri(sIpa)
            ' sPath is resolved against sIpa as a relative URI, so a path starting with / replaces
            ' any path already in sIpa.
            Dim uriPath As New Uri(uri, sPath)
            ' Runs before every request, so the reflection lookup is repeated on each send.
            Me.SetAllowUnsafeHeaderParsing20()
            m_hwRequest = WebRequest.Create(uriPath)
            m_hwRequest.UserAgent = sUserAgent
            m_hwRequest.Accept = "*/*"
            m_hwRequest.ContentType = sContentType
            m_hwRequest.Referer = sReferer
            m_hwRequest.KeepAlive = True
            ' An empty WebProxy keeps the request from using the system proxy settings.
            m_hwRequest.Proxy = New WebProxy()
            m_hwRequest.AllowAutoRedirect = True
            ' A server certificate is accepted only when the platform reports no SSL policy errors
            ' at all.
            m_hwRequest.ServerCertificateValidationCallback = AddressOf RemoteCertificateValidationCallback

            ' Append the cookie if one was set
            If Len(m_sCookie) Then
                ' The single-string Headers.Add expects name:value form; the stored cookie is
                ' appended after the colon unchanged.
                m_hwRequest.Headers.Add("Cookie:" & m_sCookie)
            End If

            If losHeaders IsNot Nothing Then
                Try
                    ' Each entry must be a name:value string; empty entries are skipped, and the
                    ' first entry Headers.Add rejects, such as a restricted header, aborts the
                    ' whole send with False.
                    For Each sHdr In losHeaders
                        If Len(sHdr) = 0 Then

                        Else
                            m_hwRequest.Headers.Add(sHdr)
                        End If
                    Next

                Catch ex As Exception
                    NotifyError("SendHttpReq(" & sIpa & "/" & sPath & "): invalid header in '" & String.Join(",", losHeaders.ToArray) & "'", ex)
                    Return False
                End Try
            End If

            m_hwRequest.PreAuthenticate = True

            ' A credential object is set even when user and password are empty.
            m_hwRequest.Credentials = New NetworkCredential(sUsr, sPwd)

            ' Stored for GetRequestStreamCallback, which writes these bytes once the stream is
            ' available.
            m_abyPostData = abyPostData

            ' Without an explicit method, post data decides between POST and GET; an explicit
            ' method always opens a request stream, and with no post data nothing is written to
            ' it.
            If sWebRequestMethod Is Nothing Then

                If m_abyPostData IsNot Nothing Then
                    ' If post data, use POST verb to send....
                    m_hwRequest.Method = "POST"
                    m_hwRequest.BeginGetRequestStream(New AsyncCallback(AddressOf Me.GetRequestStreamCallback), m_hwRequest)
                Else
                    ' if no post data then use GET...

                    m_hwRequest.Method = "GET"
                    ' Only the GET path records user, password and absolute URL, because
                    ' InitialResponseCallback needs them to answer a digest challenge.
                    Dim oRequestState As cRequestState = New cRequestState()
                    oRequestState.Request = m_hwRequest
                    oRequestState.Username = sUsr
                    oRequestState.Password = sPwd
                    oRequestState.Url = uriPath.AbsoluteUri
                    m_hwRequest.BeginGetResponse(New AsyncCallback(AddressOf Me.InitialResponseCallback), oRequestState)
                    '-> InitialResponseCallback
                End If


            Else
                m_hwRequest.Method = sWebRequestMethod
                m_hwRequest.BeginGetRequestStream(New AsyncCallback(AddressOf Me.GetRequestStreamCallback), m_hwRequest)
            End If
        Catch ex As Exception
            ' Failures while building or starting the request are reported synchronously and
            ' return False.
            NotifyError("SendHttpReq(" & sIpa & "/" & sPath & ") results in ", ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' A string body is encoded as UTF-8; an empty or Nothing string sends no body, so the request
    ''' becomes a GET.
    ''' </summary>
    Public Function SendHttpReq(ByVal sUrl As String, ByVal sPostData As String, Optional ByVal spt As SecurityProtocolType = SecurityProtocolType.SystemDefault, Optional ByVal losHeaders As List(Of String) = Nothing) As Boolean
        Dim abyPostData() As Byte = Nothing
        If Len(sPostData) Then
            abyPostData = Text.Encoding.UTF8.GetBytes(sPostData)
        End If
        Return Me.SendHttpReq(sUrl, abyPostData, spt, losHeaders)
    End Function

    ''' <summary>
    ''' Same UTF-8 conversion for the host-plus-path form; with an empty string and no method the
    ''' request becomes a GET.
    ''' </summary>
    Public Function SendHttpReq(ByVal sIpa As String, ByVal sPath As String, ByVal sPostData As String, Optional ByVal sUsr As String = "", Optional ByVal sPwd As String = "", Optional ByVal sUserAgent As String = Nothing, Optional ByVal sContentType As String = Nothing, Optional ByVal sReferer As String = Nothing, Optional ByVal spt As SecurityProtocolType = SecurityProtocolType.SystemDefault, Optional ByVal losHeaders As List(Of String) = Nothing, Optional ByVal sWebRequestMethod As String = Nothing) As Boolean

        Dim abyPostData() As Byte = Nothing
        If Len(sPostData) Then
            abyPostData = Text.Encoding.UTF8.GetBytes(sPostData)
        End If

        SendHttpReq = Me.SendHttpReq(sIpa, sPath, abyPostData, sUsr, sPwd, sUserAgent, sContentType, sReferer, spt, losHeaders, sWebRequestMethod)

    End Function

    Private Sub SetAllowUnsafeHeaderParsing20()
        '-----------------------------------------------------------------------------------------------
        'Allow an application to parse invalid HTTP Headers...
        '
        ' -----------------------------------------------------------------------------------
        ' <httpRuntime requestValidationMode ="2.0"/>
        '<system.net>
        '<settings>
        '<httpWebRequest useUnsafeHeaderParsing = "true" />
        '</settings>
        '</system.net>
        '  into the configuration file.
        '
        'An alternative way to set UseUnsafeHeaderParsing is to add this setting to the 'machine.config' file in the .NET Framework 'config' directory.
        '-----------------------------------------------------------------------------------------------
        Dim aSettings As SettingsSection = New SettingsSection()
        ' SetAllowUnsafeHeaderParsing20 reads an internal .NET Framework type and field by name
        ' through reflection. A runtime without the field (Mono) is left as it is.
        Dim t As Type = Assembly.GetAssembly(aSettings.GetType()).GetType("System.Net.Configuration.SettingsSectionInternal")
        Dim oParams() As Object = Nothing
        ' Reads the static Section property of that internal type, the object holding the live
        ' network settings of the process.
        Dim oSection As Object = t.InvokeMember("Section", BindingFlags.GetProperty Or BindingFlags.Static Or BindingFlags.NonPublic, Nothing, Nothing, oParams)
        ' If the internal type itself cannot be found, t is Nothing and InvokeMember above throws,
        ' which the calling SendHttpReq reports as a failed send.
        Dim aElement As FieldInfo = t.GetField("useUnsafeHeaderParsing", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' Setting the field on that shared object switches lenient header parsing on for all later
        ' HttpWebRequest responses in the process.
        If aElement IsNot Nothing Then aElement.SetValue(oSection, True)
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread when the request stream is ready; the body must be written and
    ''' the stream closed before the response can be requested.
    ''' </summary>
    Private Sub GetRequestStreamCallback(ByVal asynchronousResult As IAsyncResult)

        Try
            Dim request As HttpWebRequest = asynchronousResult.AsyncState
            Using postStream As Stream = request.EndGetRequestStream(asynchronousResult)
                If m_abyPostData IsNot Nothing Then
                    postStream.Write(m_abyPostData, 0, m_abyPostData.Length)
                End If
            End Using
            ' The request itself travels as the state object, so GetResponseCallback can reach it.
            request.BeginGetResponse(New AsyncCallback(AddressOf Me.GetResponseCallback), request)
        Catch ex As Exception
            ' The caller tag travels inside the exception so FireErrorOnCallThread can name where
            ' the failure happened.
            ex.Data("caller") = "HttpRequestClient.GetRequestStreamCallback"
            PostErrorIfAppIsRunning(ex)
        End Try
    End Sub

    Private Sub GetResponseCallback(ByVal ar As IAsyncResult)

        Try
            Dim asyncState As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)
            ' Gets the response through a synchronous GetResponse on the same request and hands it
            ' straight to HandleResponse.
            Dim wr As WebResponse = asyncState.GetResponse()
            HandleResponse(wr)
        Catch ex As Exception
            ex.Data("caller") = "HttpRequestClient.GetResponseCallback"
            PostErrorIfAppIsRunning(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Carries what InitialResponseCallback needs to rebuild the GET with a digest Authorization
    ''' header.
    ''' </summary>
    Private Class cRequestState
        Public Property Request As HttpWebRequest
        Public Property Username As String
        Public Property Password As String
        Public Property Url As String
    End Class

    ''' <summary>
    ''' Ends the first GET; success goes to HandleResponse, a 401 carrying a challenge gets one
    ''' digest retry, and every other failure is posted as an error.
    ''' </summary>
    Private Sub InitialResponseCallback(ar As IAsyncResult)
        Dim request As cRequestState = CType(ar.AsyncState, cRequestState)
        Dim hwr = request.Request

        Try
            Using response As HttpWebResponse = hwr.EndGetResponse(ar)
                HandleResponse(hwr.GetResponse)
                Return
            End Using
        Catch ex As WebException
            ex.Data("caller") = "HttpRequestClient.InitialResponseCallback.WebException"
            If ex.Response IsNot Nothing Then
                Dim httpResponse As HttpWebResponse = ex.Response
                ' Only a 401 with WWW-Authenticate is retried; a 403, or a 401 without that
                ' header, goes straight to the error path with its status code.
                If httpResponse.StatusCode = HttpStatusCode.Unauthorized AndAlso httpResponse.Headers("WWW-Authenticate") IsNot Nothing Then
                    Dim authHeader As String = httpResponse.Headers("WWW-Authenticate")
                    ' The 401 response is closed before the retry so its connection can be reused.
                    httpResponse.Close()

                    ' Berechne die Authorization-Header
                    Dim authorizationHeader As String = BuildDigestAuthorizationHeader(authHeader, request.Url, "GET", request.Username, request.Password)

                    ' Stelle die Anfrage mit dem Authorization-Header
                    SendAuthenticatedRequest(request.Url, authorizationHeader)
                Else
                    ' The error response is left open here; FireErrorOnCallThread closes it after
                    ' reporting the status.
                    PostErrorIfAppIsRunning(ex)
                    Return
                End If
            Else
                PostErrorIfAppIsRunning(ex)
                Return
            End If
        Catch ex As Exception
            ex.Data("caller") = "HttpRequestClient.InitialResponseCallback.Exception"
            PostErrorIfAppIsRunning(ex)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Builds a fresh request that carries only the Authorization header, so user agent, cookie,
    ''' proxy and extra headers of the first request are not repeated, and blocks the callback
    ''' thread until the asynchronous call completes.
    ''' </summary>
    Private Sub SendAuthenticatedRequest(url As String, authorizationHeader As String)
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = "GET"
        request.Headers("Authorization") = authorizationHeader
        Dim sr = request.BeginGetResponse(New AsyncCallback(AddressOf AuthenticatedResponseCallback), request)
        sr.AsyncWaitHandle.WaitOne()
    End Sub

    Private Sub AuthenticatedResponseCallback(ar As IAsyncResult)

        Try
            ' The retry's response is passed to HandleResponse and disposed once its body has been
            ' read.
            Using response As HttpWebResponse = CType(CType(ar.AsyncState, HttpWebRequest).EndGetResponse(ar), HttpWebResponse)
                HandleResponse(response)
                Return
            End Using

        Catch ex As Exception
            ' A failed retry, also one that fails reading the body, is reported like a failed first request.
            ex.Data("caller") = "HttpRequestClient.AuthenticatedResponseCallback"
            PostErrorIfAppIsRunning(ex)
        End Try
    End Sub

    '  Berechnung des Authorization-Headers (vereinfacht)
    Private Function BuildDigestAuthorizationHeader(authHeader As String, url As String, method As String, username As String, password As String) As String
        ' Suchen nach den relevanten Teilen im Header
        Dim realm As String = Me.ExtractHeaderValue(authHeader, "realm")
        ' Each value is read from its quoted parameter in the challenge; a parameter that is
        ' missing yields an empty string.
        Dim nonce As String = Me.ExtractHeaderValue(authHeader, "nonce")
        Dim qop As String = Me.ExtractHeaderValue(authHeader, "qop") ' Quality of Protection
        Dim uri As Uri = New Uri(url)
        ' Only path and query are hashed, matching the uri field written into the header.
        Dim uriString As String = uri.PathAndQuery
        ' The nonce count stays 00000001 because each challenge is answered by exactly one retry.
        Dim nc As String = "00000001" ' Zähler für Anforderungen
        ' Eight hex characters from a new GUID give a fresh client nonce for each retry.
        Dim cnonce As String = Guid.NewGuid().ToString("N").Substring(0, 8) ' Client Nonce

        ' Berechnung der Response (nur einfaches Beispiel, für komplexe Fälle ist mehr Code erforderlich)
        Dim ha1 As String = AccVbLib.AccVbLib.AccVb_MD5string(String.Format("{0}:{1}:{2}", username, realm, password))
        ' HA1 hashes user:realm:password and HA2 hashes method:uri, both through the library's MD5
        ' string helper.
        Dim ha2 As String = AccVbLib.AccVbLib.AccVb_MD5string(String.Format("{0}:{1}", method, uriString))
        Dim response As String

        ' With qop the response hashes HA1:nonce:nc:cnonce:qop:HA2, without it HA1:nonce:HA2; for
        ' example qop auth and cnonce ab12cd34 give MD5 of HA1:nonce:00000001:ab12cd34:auth:HA2.
        If Not String.IsNullOrEmpty(qop) Then
            response = AccVbLib.AccVbLib.AccVb_MD5string(String.Format("{0}:{1}:{2}:{3}:{4}:{5}", ha1, nonce, nc, cnonce, qop, ha2))
        Else
            response = AccVbLib.AccVbLib.AccVb_MD5string(String.Format("{0}:{1}:{2}", ha1, nonce, ha2))
        End If

        ' Erstellen des Authorization-Headers
        Dim headerBuilder As StringBuilder = New StringBuilder("Digest ")
        headerBuilder.Append(String.Format("username=""{0}"", ", username))
        headerBuilder.Append(String.Format("realm=""{0}"", ", realm))
        headerBuilder.Append(String.Format("nonce=""{0}"", ", nonce))
        headerBuilder.Append(String.Format("uri=""{0}"", ", uriString))
        headerBuilder.Append(String.Format("response=""{0}""", response))
        If Not String.IsNullOrEmpty(qop) Then
            ' qop and nc are written unquoted and cnonce quoted; without qop all three fields are
            ' left out.
            headerBuilder.Append(String.Format(", qop={0}, nc={1}, cnonce=""{2}""", qop, nc, cnonce))
        End If

        Return headerBuilder.ToString()
    End Function

    '  Helfer-Funktion zum Extrahieren von Werten aus dem WWW-Authenticate Header
    Private Function ExtractHeaderValue(header As String, key As String) As String
        ' Beispielimplementierung für das Extrahieren von Werten
        Dim searchString As String = String.Format("{0}=""", key)
        ' Case-insensitive search for the first key=" occurrence; for a header Digest realm="box",
        ' nonce="n1" and key nonce the result is n1, while an unquoted value such as qop=auth is
        ' not found.
        Dim startIndex As Integer = header.IndexOf(searchString, StringComparison.OrdinalIgnoreCase)
        If startIndex = -1 Then Return String.Empty
        startIndex += searchString.Length
        Dim endIndex As Integer = header.IndexOf("""", startIndex)
        ' Two adjacent quotes and a missing closing quote both yield an empty string.
        If endIndex > startIndex Then
            Return header.Substring(startIndex, endIndex - startIndex)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Copies everything the event needs out of the response on the callback thread, so the
    ''' creating thread never touches the network stream.
    ''' </summary>
    Private Class cHttpResponseData
        Public ReadOnly m_oHeaders As WebHeaderCollection
        Public ReadOnly m_sCookie As String
        Public ReadOnly m_sAbsolutePath As String
        Public ReadOnly m_abyRecData() As Byte
        Public Sub New(ByVal response As WebResponse)
            m_oHeaders = response.Headers
            ' Headers.Get joins several Set-Cookie headers into one comma-separated string.
            m_sCookie = response.Headers.Get("Set-Cookie")
            m_sAbsolutePath = response.ResponseUri.AbsolutePath
            ' The entire body is buffered in memory before the event is posted.
            Using stream As Stream = response.GetResponseStream()
                Using oMS As New MemoryStream()
                    stream.CopyTo(oMS)
                    Me.m_abyRecData = oMS.ToArray
                End Using
            End Using

        End Sub
    End Class

    ''' <summary>
    ''' The body is read inside the cHttpResponseData constructor before Post, so a read failure
    ''' throws back into the calling callback and is reported there as an error.
    ''' </summary>
    Private Sub HandleResponse(ByVal response As WebResponse)
        ' Schwierigkeit: wir laufen nun in einem anderen Thread
        ' als der Haupt-Thread unserer Anwendung.
        ' Da von allen Posts im Netz nahegelegt wird, dass Application.DoEvent
        ' zu vermeiden ist, nutzt dieser Code nun den SynchronizationContext,
        ' um aus der Call-Back-Routine des WebRequestors wieder in die Kontrolle
        ' unseres Main-Thread zu geraten.
        ' Dies hat den Vorteil, dass die Sendung der Http-Anfrage und die 
        ' Kontrolle der Antwort in demselben Thread geschehen, als dass letzteres
        ' genauso passiert, als ob der .Net Web-Request Listener gar nicht 
        ' existierte, sondern implizit wartete...
        Me.m_WFSC.Post(New SendOrPostCallback(AddressOf FireEventOnCallThread), New cHttpResponseData(response))

    End Sub

    ''' <summary>
    ''' Runs on the creating thread through the captured context; iStep records progress, so an
    ''' exception thrown by an evDataReceived handler is reported as step 4.
    ''' </summary>
    Private Sub FireEventOnCallThread(state As Object)
        ' -----------------------------------------------------------

        Dim iStep As Integer = 0
        Try
            Dim oResponseData As cHttpResponseData = TryCast(state, cHttpResponseData)
            If oResponseData Is Nothing Then
                iStep = 1
                NotifyError("FireEventOnCallThread", New Exception("HttpResponseData Is Nothing"))
            Else
                ' Store the cookie for future connections
                iStep = 2
                ' Only a non-empty Set-Cookie replaces the stored cookie; responses without one
                ' keep the previous value.
                If Len(oResponseData.m_sCookie) Then
                    m_sCookie = oResponseData.m_sCookie
                End If

                ' Response-Daten kommen in diesem automatisch vom BeginZZZcallBack-Thread.
                ' Deshalb vor dem Senden als Event müssen uns selber in der Aufruf-Reihenfolge
                ' vorandrängen...
                iStep = 3
                AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "HTTP <-- " & oResponseData.m_sAbsolutePath & vbCrLf & oResponseData.m_oHeaders.ToString, 15)
                iStep = 4
                RaiseEvent evDataReceived(oResponseData.m_abyRecData, oResponseData.m_sAbsolutePath, oResponseData.m_oHeaders)
            End If

        Catch ex As Exception
            NotifyError("FireEventOnCallThread in step" & CStr(iStep), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Errors are posted only while the application status is AS_RUNNING; in any other status they
    ''' are dropped without an event.
    ''' </summary>
    Private Sub PostErrorIfAppIsRunning(ByVal ex As Exception)
        If AccVbLib.AccVbLib.AccVb_AppStatus = AccVbLib.AccVbLib.APPSTATUS.AS_RUNNING Then
            Me.m_WFSC.Post(New SendOrPostCallback(AddressOf FireErrorOnCallThread), ex)
        End If
    End Sub

    Private Sub FireErrorOnCallThread(ByVal o As Object)
        ' -----------------------------------------------------------

        Dim sCaller As String = "FireErrorOnCallThread"

        Dim ex = TryCast(o, Exception)
        If ex Is Nothing Then
            NotifyError("FireErrorOnCallThread", New Exception("ex Is Nothing"))
            Return
        End If
        ' Falls back to the method's own name when no callback tagged the exception.
        If (ex.Data.Contains("caller")) Then
            sCaller = CStr(ex.Data("caller"))
        End If

        NotifyError(sCaller, ex)
        ' the error response is closed once its status was reported, so that its connection is free again
        Dim wex As WebException = TryCast(ex, WebException)
        If wex IsNot Nothing AndAlso wex.Response IsNot Nothing Then wex.Response.Close()

    End Sub

    ''' <summary>
    ''' Builds one message from class name, caller and full exception text, picks an error code,
    ''' logs it and raises evError on the current thread.
    ''' </summary>
    Private Sub NotifyError(ByVal sCaller As String, ByVal ex As Exception)
        Dim sExp As String = Me.GetType().Name & "." & sCaller & ": " & ex.ToString
        Dim iSysErrorCode As Integer = 0
        Dim sErrorType As String

        Dim wex As WebException = TryCast(ex, WebException)
        ' An HTTP status takes priority; for example a WebException holding a 401 response yields
        ' code 401 and type HTTP.
        If wex IsNot Nothing Then
            Dim response As HttpWebResponse = TryCast(wex.Response, HttpWebResponse)
            If response IsNot Nothing Then
                iSysErrorCode = CInt(response.StatusCode)
            End If
        End If
        ' The code is tested as a Boolean, so a status of zero falls through to the Win32 and
        ' HResult checks.
        If iSysErrorCode Then
            sErrorType = "HTTP"
        Else
            ' A Win32Exception is accepted directly or as the inner exception, and its ErrorCode
            ' becomes the reported code.
            Dim wxex As Win32Exception = TryCast(ex, Win32Exception)
            If wxex Is Nothing Then
                wxex = TryCast(ex.InnerException, Win32Exception)
            End If
            If wxex Is Nothing Then
                sErrorType = "HResult"
                iSysErrorCode = ex.HResult
            Else
                sErrorType = "Win32"
                iSysErrorCode = wxex.ErrorCode
            End If
        End If

        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, sErrorType & "-Error " & CStr(iSysErrorCode) & ": " & sExp, 3)
        RaiseEvent evError(sExp, iSysErrorCode)
    End Sub

    ''' <summary>
    ''' Any policy error, such as a name mismatch or an untrusted chain, rejects the connection, and
    ''' the failure then arrives through the error path as a WebException.
    ''' </summary>
    Private Function RemoteCertificateValidationCallback(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        ' Validate the server certificate
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function


End Class
