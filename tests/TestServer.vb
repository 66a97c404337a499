''' <summary>
''' A small HTTP/1.1 server on 127.0.0.1, one request per connection, that records the last
''' request. It answers proxied requests too, whose request line carries the absolute URI.
''' A path ending in /slow answers after 3 seconds, one ending in /fail with status 500.
''' </summary>
Public Class TestServer
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the system pick a free port, which the Port property reads back from the started
    ''' listener.
    ''' </summary>
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    Public Property ReplyBytes As Byte() = Encoding.UTF8.GetBytes("Grüße")
    Public Property LastTarget As String
    Public Property LastBody As String
    Public Property LastHeaders As Dictionary(Of String, String)

    Public Sub New()
        listener.Start()
        ' A background thread does not keep the test process alive, and the loop ends when Dispose
        ' stops the listener.
        Dim acceptLoop As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
        acceptLoop.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Function Url(path As String) As String
        Return "http://127.0.0.1:" & Port & path
    End Function

    Private Sub AcceptClients()
        Try
            Do
                Dim client = listener.AcceptTcpClient()
                ' Each connection is served on a pool thread, so a request to /slow does not hold
                ' up accepting the next connection.
                ThreadPool.QueueUserWorkItem(Sub(state) Serve(client))
            Loop
        Catch ex As SocketException
            ' Dispose stopped the listener.
        End Try
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Try
                Dim stream = client.GetStream()
                Dim head As New List(Of Byte)
                ' Reads one byte at a time until the last four are CR LF CR LF, so no body byte is
                ' consumed with the head; if the connection closes first, no reply is sent.
                Do Until head.Count >= 4 AndAlso Encoding.ASCII.GetString(head.ToArray(), head.Count - 4, 4) = vbCrLf & vbCrLf
                    Dim value = stream.ReadByte()
                    If value < 0 Then Return
                    head.Add(CByte(value))
                Loop
                Dim lines = Encoding.UTF8.GetString(head.ToArray()).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each line In lines.Skip(1)
                    ' Splits at the first colon only, so values that contain colons stay whole.
                    headers(line.Substring(0, line.IndexOf(":"c))) = line.Substring(line.IndexOf(":"c) + 1).Trim()
                Next
                ' A client that sent Expect waits for 100 Continue before sending the body.
                If headers.ContainsKey("Expect") Then WriteText(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                ' VB array bounds are upper indexes, so Content-Length 9 gives body(8) with nine
                ' bytes, and no Content-Length gives bound -1, an empty array.
                Dim body(If(headers.ContainsKey("Content-Length"), CInt(headers("Content-Length")), 0) - 1) As Byte
                Dim received = 0
                Do While received < body.Length
                    Dim count = stream.Read(body, received, body.Length - received)
                    If count = 0 Then Return
                    received += count
                Loop
                ' The recorded request is replaced whole, and only once the full body has arrived.
                LastHeaders = headers
                LastBody = Encoding.UTF8.GetString(body)
                ' The second field of the request line: a path for direct requests, the absolute
                ' URI for proxied ones.
                LastTarget = lines(0).Split(" "c)(1)
                If LastTarget.EndsWith("/slow") Then Thread.Sleep(3000)
                Dim status = If(LastTarget.EndsWith("/fail"), "500 Internal Server Error", "200 OK")
                ' Content-Length and Connection: close tell the client where the body ends; the
                ' head is written as ASCII and the body as raw bytes.
                WriteText(stream, $"HTTP/1.1 {status}{vbCrLf}Content-Type: text/plain; charset=utf-8{vbCrLf}" &
                          $"Content-Length: {ReplyBytes.Length}{vbCrLf}Connection: close{vbCrLf}{vbCrLf}")
                stream.Write(ReplyBytes, 0, ReplyBytes.Length)
            Catch ex As IOException
                ' The client gave up, as a timed-out request does.
            End Try
        End Using
    End Sub

    Private Shared Sub WriteText(stream As Stream, text As String)
        Dim bytes = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' Stopping the listener makes the pending AcceptTcpClient throw a SocketException, which ends
    ''' the accept loop.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub

End Class
