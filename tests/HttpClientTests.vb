''' <summary>
''' Each test runs for both parts, created by ProgId and called late bound, as COM callers do.
''' </summary>
Public Class HttpClientTests

    ''' <summary>
    ''' Every theory below runs once for each ProgId in this set, so each assertion has to hold for
    ''' both components, and each ProgId added here adds a full run of every test.
    ''' </summary>
    Public Shared ReadOnly Property ProgIds As New TheoryData(Of String) From {"GarreDex.HttpClient40", "GarreDex.HttpClient"}

    <Theory, MemberData(NameOf(ProgIds))>
    Public Sub GetURL_ReturnsBodyText(progId As String)
        Using server As New TestServer()
            ' The server's default reply is the UTF-8 bytes of "Grüße", so its non-ASCII letters
            ' check that the client decodes the body as UTF-8.
            Assert.Equal("Grüße", CreateObject(progId).GetURL(server.Url("/text")))
        End Using
    End Sub

    <Theory, MemberData(NameOf(ProgIds))>
    Public Sub PostJson_And_PostXml_DeliverBodyWithContentType(progId As String)
        Using server As New TestServer()
            Dim client = CreateObject(progId)
            ' The server decodes the received body as UTF-8 into LastBody, so the é checks how the
            ' client encodes the request body, while the return value checks how it decodes the
            ' reply.
            Assert.Equal("Grüße", client.PostJson(server.Url("/json"), "{""a"":""é""}"))
            Assert.Equal("{""a"":""é""}", server.LastBody)
            ' StartsWith rather than Equal lets the client add a parameter such as a charset after
            ' the media type.
            Assert.StartsWith("application/json", server.LastHeaders("Content-Type"))
            Assert.Equal("Grüße", client.PostXml(server.Url("/xml"), "<a>é</a>"))
            Assert.Equal("<a>é</a>", server.LastBody)
            Assert.StartsWith("text/xml", server.LastHeaders("Content-Type"))
        End Using
    End Sub

    <Theory, MemberData(NameOf(ProgIds))>
    Public Sub DownloadFile_WritesBytes_CreatingFolder(progId As String)
        ' The folder is a new GUID name that does not exist yet, so DownloadFile has to create it
        ' before writing the file.
        Dim target = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "file.bin")
        ' The reply holds a zero, 255, CR LF and 128, so any text decoding or line-ending
        ' translation on the way to disk would change the bytes compared below.
        Using server As New TestServer() With {.ReplyBytes = New Byte() {0, 255, 13, 10, 128}}
            CreateObject(progId).DownloadFile(server.Url("/file"), target)
        End Using
        Assert.Equal(New Byte() {0, 255, 13, 10, 128}, File.ReadAllBytes(target))
        ' Removes the GUID folder together with the downloaded file.
        Directory.Delete(Path.GetDirectoryName(target), True)
    End Sub

    <Theory, MemberData(NameOf(ProgIds))>
    Public Sub SetHeader_IsSent_UntilClearHeaders(progId As String)
        Using server As New TestServer()
            Dim client = CreateObject(progId)
            client.SetHeader("X-Token", "abc")
            client.GetURL(server.Url("/"))
            Assert.Equal("abc", server.LastHeaders("X-Token"))
            client.ClearHeaders()
            client.GetURL(server.Url("/"))
            ' The server replaces LastHeaders on each request, so this sees only the second GET
            ' and shows that ClearHeaders dropped the header.
            Assert.False(server.LastHeaders.ContainsKey("X-Token"))
        End Using
    End Sub

    <Theory, MemberData(NameOf(ProgIds))>
    Public Sub ShortTimeout_FailsSlowReply(progId As String)
        Using server As New TestServer()
            Dim client = CreateObject(progId)
            client.TimeoutSeconds = 1
            ' The server waits 3 seconds before answering /slow, longer than the 1-second timeout,
            ' so the call must fail with a COMException.
            Assert.Throws(Of COMException)(Sub() client.GetURL(server.Url("/slow")))
        End Using
    End Sub

    <Theory, MemberData(NameOf(ProgIds))>
    Public Sub SetProxy_SendsThroughProxy_UntilClearProxy(progId As String)
        Using server As New TestServer()
            Dim client = CreateObject(progId)
            ' Points the proxy at the test server itself, which records the request line's target
            ' as LastTarget.
            client.SetProxy("127.0.0.1", server.Port, "", "")
            ' The .invalid host cannot be resolved, so a reply can only come through the proxy,
            ' whose request line carries the absolute URI.
            Assert.Equal("Grüße", client.GetURL("http://proxied.invalid/page"))
            Assert.Equal("http://proxied.invalid/page", server.LastTarget)
            client.ClearProxy()
            client.GetURL(server.Url("/direct"))
            ' After ClearProxy the request goes straight to the server, and its request line holds
            ' only the path.
            Assert.Equal("/direct", server.LastTarget)
        End Using
    End Sub

    <Theory, MemberData(NameOf(ProgIds))>
    Public Sub UsedClient_TakesNewTimeout_ReplacedHeader_AndProxy(progId As String)
        Using server As New TestServer()
            Dim client = CreateObject(progId)
            client.SetHeader("X-Token", "abc")
            client.GetURL(server.Url("/"))
            client.TimeoutSeconds = 7
            ' The lowercase name must replace the header set earlier as X-Token; the server looks
            ' headers up without regard to case, so the assertion below reads the one value it
            ' kept.
            client.SetHeader("x-token", "def")
            client.SetProxy("127.0.0.1", server.Port, "", "")
            client.GetURL("http://proxied.invalid/again")
            Assert.Equal("def", server.LastHeaders("X-Token"))
            Assert.Equal(7, client.TimeoutSeconds)
        End Using
    End Sub

    <Theory, MemberData(NameOf(ProgIds))>
    Public Sub Failures_SurfaceAsCOMException_WithCallPrefix_AndCause(progId As String)
        ' A failed download must leave this file's content untouched, which is checked once the
        ' server has stopped.
        Dim existing = Path.GetTempFileName()
        File.WriteAllText(existing, "keep")
        Dim client = CreateObject(progId)
        Dim url As String
        Using server As New TestServer()
            url = server.Url("/fail")
            ' Every path ending in /fail gets status 500, so each call must throw a COMException
            ' whose message starts with a prefix naming that call.
            Assert.StartsWith("GET failed: ", Assert.Throws(Of COMException)(Sub() client.GetURL(url)).Message)
            Assert.StartsWith("POST failed: ", Assert.Throws(Of COMException)(Sub() client.PostJson(url, "{}")).Message)
            Assert.StartsWith("POST XML failed: ", Assert.Throws(Of COMException)(Sub() client.PostXml(url, "<a/>")).Message)
            Assert.StartsWith("Download failed: ", Assert.Throws(Of COMException)(Sub() client.DownloadFile(url, existing)).Message)
        End Using
        Assert.Equal("keep", File.ReadAllText(existing))
        File.Delete(existing)
        ' Nothing listens on the port any more: the message carries the cause behind the failure.
        Assert.Contains(" -> ", Assert.Throws(Of COMException)(Sub() client.GetURL(url)).Message)
    End Sub

    <Theory, MemberData(NameOf(ProgIds))>
    Public Sub InvalidArguments_AreRejected(progId As String)
        Dim client = CreateObject(progId)
        ' ThrowsAny also accepts types derived from ArgumentException, such as
        ' ArgumentOutOfRangeException.
        Assert.ThrowsAny(Of ArgumentException)(Sub() client.SetHeader("", "x"))
        Assert.ThrowsAny(Of ArgumentException)(Sub() client.DownloadFile("http://127.0.0.1/", ""))
        Assert.ThrowsAny(Of ArgumentException)(Sub() client.TimeoutSeconds = 0)
    End Sub

End Class
