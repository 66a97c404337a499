' A COM-visible HTTP client that scripts create by ProgId and drive with blocking calls over one
' wrapped HttpClient. Changing the timeout, the proxy or the headers rebuilds that client through
' RecreateHttpClient, which copies the current default headers onto the new client before
' disposing the old one, so later requests use the latest settings. GET, POST and download calls
' all go through ExecuteGet or ExecutePost, which set a per-request Accept header and wait for
' SendAsync to finish. Non-success status codes and other exceptions reach the caller as a
' COMException whose message chains every inner exception message. The shared constructor picks
' the TLS protocol set once, before the first instance is created.
Option Strict On
Option Explicit On

Imports System
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.InteropServices
Imports System.Text

<ComVisible(True)>
<Guid("2C9A5F8B-6F0F-4D8C-BF7D-2C0F1D20B8F7")>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("GarreDex.HttpClient")>
Public Class ComHttpClient
    Implements IHttpClient

    ''' <summary>
    ''' Replaced on every rebuild, and all requests go through whichever instance is current.
    ''' </summary>
    Private currentClient As HttpClient
    ''' <summary>
    ''' Reassigned together with currentClient, so SetHeader always writes to the live client's
    ''' default headers.
    ''' </summary>
    Private defaultHeaders As HttpRequestHeaders
    Private proxyConfigured As Boolean
    ''' <summary>
    ''' Set only by ClearProxy, it makes a rebuild switch proxy use off. A fresh instance, with
    ''' neither flag set, keeps the handler's default system proxy.
    ''' </summary>
    Private proxyForceDirect As Boolean
    Private proxyHost As String = ""
    Private proxyPort As Integer = 80
    Private proxyUser As String = ""
    Private proxyPassword As String = ""

    Shared Sub New()
        ConfigureSecurityProtocol()
    End Sub

    ''' <summary>
    ''' Tries the combinations from newest to oldest and keeps the first one the runtime accepts.
    ''' For example, where Tls13 is not supported, that assignment throws and the Tls12, Tls11 and
    ''' Tls set is used instead.
    ''' </summary>
    Private Shared Sub ConfigureSecurityProtocol()
        Dim protocols As SecurityProtocolType() = New SecurityProtocolType() {
            SecurityProtocolType.Tls13 Or SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls,
            SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls,
            SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls,
            SecurityProtocolType.Tls
        }

        For Each protocolValue In protocols
            Try
                ServicePointManager.SecurityProtocol = protocolValue
                Exit For
            Catch
                'Try the next lower combination
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Joins the messages of the exception and each inner exception with " -&gt; ", so a COM caller
    ''' sees the root cause in a single string.
    ''' </summary>
    Private Shared Function DescribeError(ex As Exception) As String
        Dim builder As New StringBuilder()
        Dim current As Exception = ex
        Do While current IsNot Nothing
            If builder.Length > 0 Then builder.Append(" -> ")
            builder.Append(current.Message)
            current = current.InnerException
        Loop
        Return builder.ToString()
    End Function

    Public Sub New()
        ' 100 seconds is also HttpClient's own default timeout.
        RecreateHttpClient(TimeSpan.FromSeconds(100))
    End Sub

    ''' <summary>
    ''' Proxy settings only take effect through a new handler, so the client is rebuilt. Headers
    ''' added with SetHeader carry over, and callers pass the timeout to keep.
    ''' </summary>
    Private Sub RecreateHttpClient(timeout As TimeSpan)
        Dim handler As New HttpClientHandler()
        If proxyConfigured AndAlso Not String.IsNullOrEmpty(proxyHost) Then
            Dim proxy As New WebProxy(proxyHost, proxyPort)
            If Not String.IsNullOrEmpty(proxyUser) Then
                proxy.Credentials = New NetworkCredential(proxyUser, proxyPassword)
            End If
            handler.UseProxy = True
            handler.Proxy = proxy
        ElseIf proxyForceDirect Then
            handler.UseProxy = False
            handler.Proxy = Nothing
        End If

        Dim client As New HttpClient(handler)
        client.Timeout = timeout
        ' On a rebuild, the copy loop below replaces this User-Agent with the old client's value,
        ' including one changed through SetHeader.
        client.DefaultRequestHeaders.UserAgent.ParseAdd("GarreDex/1.0")
        client.DefaultRequestHeaders.Accept.Clear()

        ' Each header is removed before it is added, so copied values replace the ones set above
        ' instead of adding a second value. The old client is disposed only after its headers have
        ' been read.
        If currentClient IsNot Nothing Then
            For Each header In currentClient.DefaultRequestHeaders
                client.DefaultRequestHeaders.Remove(header.Key)
                client.DefaultRequestHeaders.TryAddWithoutValidation(header.Key, header.Value)
            Next
            currentClient.Dispose()
        End If
        currentClient = client
        defaultHeaders = client.DefaultRequestHeaders
    End Sub

    Public Property TimeoutSeconds As Integer Implements IHttpClient.TimeoutSeconds
        Get
            ' Fractional seconds are dropped, so a 90.7-second timeout reads back as 90.
            Return CInt(Math.Truncate(currentClient.Timeout.TotalSeconds))
        End Get
        Set(value As Integer)
            If value <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(value), "Timeout must be > 0.")
            ' A client that has sent a request refuses a new Timeout, so it is rebuilt.
            RecreateHttpClient(TimeSpan.FromSeconds(value))
        End Set
    End Property

    Public Sub SetHeader(name As String, value As String) Implements IHttpClient.SetHeader
        If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentException("Header name required.", NameOf(name))
        Try
            ' Setting a name again replaces the earlier value.
            defaultHeaders.Remove(name)
            ' Returns False for headers that belong on the content rather than the request, such
            ' as Content-Type, and that case becomes an error here.
            If Not defaultHeaders.TryAddWithoutValidation(name, value) Then
                Throw New InvalidOperationException("Header could not be added.")
            End If
        Catch ex As Exception
            ' Every failure, including the InvalidOperationException above, reaches COM as E_FAIL
            ' together with the message.
            Throw New COMException($"Failed to set header '{name}': {ex.Message}", &H80004005)
        End Try
    End Sub

    Public Sub ClearHeaders() Implements IHttpClient.ClearHeaders
        ' The timeout and proxy stay, and the rebuilt client restores the User-Agent.
        defaultHeaders.Clear()
        ' The headers are cleared first, so the copy loop in the rebuild has nothing to carry
        ' over.
        RecreateHttpClient(currentClient.Timeout)
    End Sub

    Public Sub SetProxy(host As String, port As Integer, user As String, password As String) Implements IHttpClient.SetProxy
        If String.IsNullOrWhiteSpace(host) Then
            ClearProxy()
            Return
        End If
        proxyConfigured = True
        proxyForceDirect = False
        proxyHost = host.Trim()
        ' A port of zero or less falls back to 80, so SetProxy("host", 0, "", "") connects through
        ' port 80.
        proxyPort = If(port <= 0, 80, port)
        ' Nothing becomes an empty string, and an empty user means RecreateHttpClient attaches no
        ' credentials.
        proxyUser = If(user Is Nothing, "", user)
        proxyPassword = If(password Is Nothing, "", password)
        RecreateHttpClient(currentClient.Timeout)
    End Sub

    Public Sub ClearProxy() Implements IHttpClient.ClearProxy
        proxyConfigured = False
        ' Unlike a fresh instance, a cleared proxy forces direct connections.
        proxyForceDirect = True
        proxyHost = ""
        proxyPort = 80
        proxyUser = ""
        proxyPassword = ""
        RecreateHttpClient(currentClient.Timeout)
    End Sub

    Private Function ExecuteGet(url As String) As HttpResponseMessage
        Dim request As New HttpRequestMessage(HttpMethod.Get, url)
        ' The per-request Accept header replaces the client default that RecreateHttpClient
        ' cleared. GET requests accept any type.
        request.Headers.Accept.Clear()
        request.Headers.Accept.ParseAdd("*/*")
        ' Blocks the calling thread until the request completes, fails or passes the client
        ' timeout.
        Return currentClient.SendAsync(request).GetAwaiter().GetResult()
    End Function

    Private Function ExecutePost(url As String, content As HttpContent) As HttpResponseMessage
        Dim request As New HttpRequestMessage(HttpMethod.Post, url)
        request.Content = content
        request.Headers.Accept.Clear()
        ' PostXml also goes through this method, so an XML post still asks for JSON in its Accept
        ' header.
        request.Headers.Accept.ParseAdd("application/json")
        Return currentClient.SendAsync(request).GetAwaiter().GetResult()
    End Function

    Public Function GetURL(url As String) As String Implements IHttpClient.GetURL
        Try
            Using response = ExecuteGet(url)
                ' Any status outside 200–299 throws here, so error response bodies are never
                ' returned, and the catch below wraps the error.
                response.EnsureSuccessStatusCode()
                Return response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            End Using
        Catch ex As Exception
            Throw New COMException($"GET failed: {DescribeError(ex)}", &H80004005)
        End Try
    End Function

    Public Function PostJson(url As String, json As String) As String Implements IHttpClient.PostJson
        Try
            ' The content outlives the response and is disposed after it, because the response is
            ' read inside this block.
            Using content As New StringContent(json, Encoding.UTF8, "application/json")
                Using response = ExecutePost(url, content)
                    response.EnsureSuccessStatusCode()
                    Return response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                End Using
            End Using
        Catch ex As Exception
            Throw New COMException($"POST failed: {DescribeError(ex)}", &H80004005)
        End Try
    End Function

    Public Function PostXml(url As String, xml As String) As String Implements IHttpClient.PostXml
        Try
            Using content As New StringContent(xml, Encoding.UTF8, "text/xml")
                Using response = ExecutePost(url, content)
                    response.EnsureSuccessStatusCode()
                    Return response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                End Using
            End Using
        Catch ex As Exception
            Throw New COMException($"POST XML failed: {DescribeError(ex)}", &H80004005)
        End Try
    End Function

    Public Sub DownloadFile(url As String, localPath As String) Implements IHttpClient.DownloadFile
        If String.IsNullOrWhiteSpace(localPath) Then Throw New ArgumentException("Local path required.", NameOf(localPath))
        Try
            Using response = ExecuteGet(url)
                response.EnsureSuccessStatusCode()
                ' The whole body is held in memory before it is written to disk.
                Dim bytes = response.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
                Dim directoryPath = Path.GetDirectoryName(localPath)
                ' A bare file name has an empty directory part, so nothing is created and the file
                ' is written relative to the current directory. Nested missing folders are all
                ' created.
                If Not String.IsNullOrEmpty(directoryPath) AndAlso Not Directory.Exists(directoryPath) Then
                    Directory.CreateDirectory(directoryPath)
                End If
                ' Overwrites any existing file at that path.
                File.WriteAllBytes(localPath, bytes)
            End Using
        Catch ex As Exception
            Throw New COMException($"Download failed: {DescribeError(ex)}", &H80004005)
        End Try
    End Sub

End Class
