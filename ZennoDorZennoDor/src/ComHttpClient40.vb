' Wraps HttpWebRequest as a COM-creatable client so late-bound callers can GET text, POST JSON or
' XML, and download files. Each public call goes through ExecuteRequest, which applies the
' instance's timeout, proxy and custom headers, then sends the body. The response is checked by
' EnsureSuccess (GET text skips this), then read as UTF-8 text or streamed to disk. Headers,
' timeout and proxy settings are per-instance state that lasts across calls. Any failure is
' rethrown as a COMException with HRESULT E_FAIL, whose message joins the whole inner-exception
' chain.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None means COM clients see only the members of IHttpClient40, so anything new
''' must be added to that interface too.
''' </summary>
<ComVisible(True)>
<Guid("B3E6E0E4-7A0E-4C5A-9C5B-83C7C1B2C8A4")>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("GarreDex.HttpClient40")>
Public Class ComHttpClient40
    Implements IHttpClient40

    ''' <summary>
    ''' Runs once per AppDomain before first use, and changes ServicePointManager.SecurityProtocol
    ''' for every HTTP request in the process.
    ''' </summary>
    Shared Sub New()
        ConfigureSecurityProtocol()
    End Sub

    Private Shared Sub ConfigureSecurityProtocol()
        ' The runtime rejects enum values it does not know, so these run from the widest flag set
        ' to the narrowest, and the first one it accepts is kept.
        Dim candidates = New Integer() {
            &HFC0,     ' Tls12, Tls11, Tls
            &H3C0,     ' Tls11, Tls
            &HC0,      ' Tls
            &HF0       ' Tls, Ssl3
        }
        For Each candidate In candidates
            Try
                ServicePointManager.SecurityProtocol = CType(candidate, SecurityProtocolType)
                Return
            Catch
                ' try next
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Walks InnerException links to the end, e.g. an outer "Unable to connect" over an inner
    ''' "refused" gives "Unable to connect -&gt; refused".
    ''' </summary>
    Private Shared Function DescribeError(ex As Exception) As String
        Dim sb As New StringBuilder()
        Dim current As Exception = ex
        While current IsNot Nothing
            If sb.Length > 0 Then
                sb.Append(" -> ")
            End If
            sb.Append(current.Message)
            current = current.InnerException
        End While
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' NameValueCollection keys ignore case by default, so "X-Key" and "x-key" are one header.
    ''' </summary>
    Private ReadOnly customHeaders As New NameValueCollection()
    Private requestTimeoutMs As Integer = 100000
    ''' <summary>
    ''' With both flags False (the initial state), requests keep the runtime's default proxy.
    ''' SetProxy selects an explicit proxy, and ClearProxy forces a direct connection.
    ''' </summary>
    Private proxyConfigured As Boolean
    Private proxyForceDirect As Boolean
    Private proxyHost As String = ""
    Private proxyPort As Integer = 80
    Private proxyUser As String = ""
    Private proxyPassword As String = ""

    Public Property TimeoutSeconds As Integer Implements IHttpClient40.TimeoutSeconds
        Get
            ' Integer division: the default 100000 ms reads as 100, and setting 30 stores 30000
            ' ms, used for both the connect and the read/write timeout.
            Return requestTimeoutMs \ 1000
        End Get
        Set(value As Integer)
            If value <= 0 Then
                Throw New ArgumentOutOfRangeException("Timeout must be > 0.")
            End If
            requestTimeoutMs = value * 1000
        End Set
    End Property

    Public Sub SetHeader(name As String, value As String) Implements IHttpClient40.SetHeader
        If String.IsNullOrEmpty(name) Then
            Throw New ArgumentException("Header name required.")
        End If
        ' The indexer replaces any earlier value for the name instead of adding a second one.
        customHeaders(name) = value
    End Sub

    Public Sub ClearHeaders() Implements IHttpClient40.ClearHeaders
        customHeaders.Clear()
    End Sub

    Public Sub SetProxy(host As String, port As Integer, user As String, password As String) Implements IHttpClient40.SetProxy
        ' A null or blank host goes through ClearProxy, so it forces a direct connection rather
        ' than returning to the default proxy.
        If String.IsNullOrEmpty(host) OrElse host.Trim().Length = 0 Then
            ClearProxy()
        Else
            proxyConfigured = True
            proxyForceDirect = False
            proxyHost = host.Trim()
            ' Zero or a negative port falls back to 80.
            If port <= 0 Then
                proxyPort = 80
            Else
                proxyPort = port
            End If
            If user Is Nothing Then
                proxyUser = ""
            Else
                proxyUser = user
            End If
            If password Is Nothing Then
                proxyPassword = ""
            Else
                proxyPassword = password
            End If
        End If
    End Sub

    Public Sub ClearProxy() Implements IHttpClient40.ClearProxy
        proxyConfigured = False
        ' Forcing direct makes ApplyProxy install an empty proxy, so later requests bypass even
        ' the system proxy settings.
        proxyForceDirect = True
        proxyHost = ""
        proxyPort = 80
        proxyUser = ""
        proxyPassword = ""
    End Sub

    Public Function GetURL(url As String) As String Implements IHttpClient40.GetURL
        Try
            ' No EnsureSuccess here, so any response that GetResponse returns without throwing is
            ' read as text.
            Using response As HttpWebResponse = ExecuteRequest(url, "GET", Nothing, Nothing)
                Return ReadResponseText(response)
            End Using
        Catch ex As WebException
            Throw New COMException("GET failed: " & DescribeError(ex), &H80004005)
        Catch ex As Exception
            Throw New COMException("GET failed: " & DescribeError(ex), &H80004005)
        End Try
    End Function

    Public Function PostJson(url As String, json As String) As String Implements IHttpClient40.PostJson
        Try
            ' A null json makes GetBytes throw, which surfaces as a "POST failed" COMException.
            Dim payload = Encoding.UTF8.GetBytes(json)
            Using response As HttpWebResponse = ExecuteRequest(url, "POST", "application/json; charset=utf-8", payload)
                EnsureSuccess(response)
                Return ReadResponseText(response)
            End Using
        Catch ex As WebException
            Throw New COMException("POST failed: " & DescribeError(ex), &H80004005)
        Catch ex As Exception
            Throw New COMException("POST failed: " & DescribeError(ex), &H80004005)
        End Try
    End Function

    Public Function PostXml(url As String, xml As String) As String Implements IHttpClient40.PostXml
        Try
            Dim payload = Encoding.UTF8.GetBytes(xml)
            Using response As HttpWebResponse = ExecuteRequest(url, "POST", "text/xml; charset=utf-8", payload)
                EnsureSuccess(response)
                Return ReadResponseText(response)
            End Using
        Catch ex As WebException
            Throw New COMException("POST XML failed: " & DescribeError(ex), &H80004005)
        Catch ex As Exception
            Throw New COMException("POST XML failed: " & DescribeError(ex), &H80004005)
        End Try
    End Function

    Public Sub DownloadFile(url As String, localPath As String) Implements IHttpClient40.DownloadFile
        ' Checked outside the Try, so this ArgumentException reaches the caller without being
        ' wrapped.
        If String.IsNullOrEmpty(localPath) Then
            Throw New ArgumentException("Local path required.")
        End If
        Try
            Using response As HttpWebResponse = ExecuteRequest(url, "GET", Nothing, Nothing)
                EnsureSuccess(response)
                Dim directoryPath = Path.GetDirectoryName(localPath)
                If Not String.IsNullOrEmpty(directoryPath) AndAlso Not Directory.Exists(directoryPath) Then
                    Directory.CreateDirectory(directoryPath)
                End If
                ' FileMode.Create overwrites any existing file, and the file is only opened after
                ' the status check passes.
                Using fileStream = New FileStream(localPath, FileMode.Create, FileAccess.Write, FileShare.None)
                    CopyStream(response.GetResponseStream(), fileStream)
                End Using
            End Using
        Catch ex As WebException
            Throw New COMException("Download failed: " & DescribeError(ex), &H80004005)
        Catch ex As Exception
            Throw New COMException("Download failed: " & DescribeError(ex), &H80004005)
        End Try
    End Sub

    ''' <summary>
    ''' The caller owns the returned response and must dispose it, as each public method does with
    ''' Using.
    ''' </summary>
    Private Function ExecuteRequest(url As String, method As String, contentType As String, body As Byte()) As HttpWebResponse
        Dim request = DirectCast(WebRequest.Create(url), HttpWebRequest)
        request.Method = method
        request.Timeout = requestTimeoutMs
        request.ReadWriteTimeout = requestTimeoutMs
        request.UserAgent = "ZennoDor/1.0"
        ' The Accept value is only a default; a custom "Accept" header replaces it in
        ' ApplyHeaders.
        If method = "GET" Then
            request.Accept = "*/*"
        Else
            request.Accept = "application/json"
        End If
        If Not String.IsNullOrEmpty(contentType) Then
            request.ContentType = contentType
        End If

        ApplyProxy(request)
        ' Headers are applied after the defaults so custom values win, and before
        ' GetRequestStream, after which headers can no longer be changed.
        ApplyHeaders(request)

        If body IsNot Nothing Then
            ' ContentLength must be set before the request stream is opened.
            request.ContentLength = body.Length
            Using stream = request.GetRequestStream()
                stream.Write(body, 0, body.Length)
            End Using
        End If

        Return DirectCast(request.GetResponse(), HttpWebResponse)
    End Function

    Private Sub ApplyProxy(req As HttpWebRequest)
        If proxyConfigured AndAlso Not String.IsNullOrEmpty(proxyHost) Then
            Dim proxy As New WebProxy(proxyHost, proxyPort)
            If Not String.IsNullOrEmpty(proxyUser) Then
                ' Credentials are attached only when a user name is given; the password alone is
                ' ignored.
                proxy.Credentials = New NetworkCredential(proxyUser, proxyPassword)
            End If
            req.Proxy = proxy
        ElseIf proxyForceDirect Then
            req.Proxy = GlobalProxySelection.GetEmptyWebProxy()
        End If
    End Sub

    ''' <summary>
    ''' Accepts 200–299 only, e.g. 204 passes while 302 throws "HTTP 302 Found". The WebException is
    ''' then wrapped by the caller's catch.
    ''' </summary>
    Private Shared Sub EnsureSuccess(resp As HttpWebResponse)
        Dim status = CInt(resp.StatusCode)
        If status < 200 OrElse status >= 300 Then
            Throw New WebException("HTTP " & status.ToString() & " " & resp.StatusDescription)
        End If
    End Sub

    Private Shared Function ReadResponseText(resp As HttpWebResponse) As String
        ' The body is always decoded as UTF-8, whatever charset the server declares.
        Using reader = New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
            Return reader.ReadToEnd()
        End Using
    End Function

    Private Shared Sub CopyStream(source As Stream, dest As Stream)
        Dim buffer(8191) As Byte
        Dim bytesRead As Integer
        Do
            ' Read returning 0 marks the end of the stream; any smaller positive count is written
            ' exactly.
            bytesRead = source.Read(buffer, 0, buffer.Length)
            If bytesRead > 0 Then
                dest.Write(buffer, 0, bytesRead)
            End If
        Loop While bytesRead > 0
    End Sub

    Private Sub ApplyHeaders(req As HttpWebRequest)
        For Each key In customHeaders.AllKeys
            ' Accept, User-Agent and Content-Type are restricted headers that HttpWebRequest only
            ' accepts through its properties, so they are routed there. The match ignores case.
            Select Case key.ToLowerInvariant()
                Case "accept"
                    req.Accept = customHeaders(key)
                Case "user-agent"
                    req.UserAgent = customHeaders(key)
                Case "content-type"
                    req.ContentType = customHeaders(key)
                Case Else
                    req.Headers(key) = customHeaders(key)
            End Select
        Next
    End Sub

End Class

''' <summary>
''' The interface is dispatch-only, so scripting clients bind members by name at run time.
''' </summary>
<ComVisible(True)>
<Guid("4B4E4F6E-9D50-46F8-9DB9-0E0A1C5B7A22")>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface IHttpClient40
    Function GetURL(url As String) As String
    Function PostJson(url As String, json As String) As String
    Function PostXml(url As String, xml As String) As String
    Sub DownloadFile(url As String, localPath As String)
    Sub SetHeader(name As String, value As String)
    Sub ClearHeaders()
    Property TimeoutSeconds As Integer
    Sub SetProxy(host As String, port As Integer, user As String, password As String)
    Sub ClearProxy()
End Interface
