''' <summary>
''' Does a COM script's part: creates the client by ProgId and calls it by name.
''' Usage: Example.exe ProgId URL LocalFile
''' </summary>
Module Program

    Sub Main(args As String())
        Dim url = args(1), localPath = args(2)
        Dim client = CreateObject(args(0))
        client.SetHeader("X-Example", "1")
        client.TimeoutSeconds = 10
        Run("GetURL", Function() client.GetURL(url))
        Run("PostJson", Function() client.PostJson(url, "{""hello"":""world""}"))
        Run("PostXml", Function() client.PostXml(url, "<hello>world</hello>"))
        Run("DownloadFile", Function()
                                client.DownloadFile(url, localPath)
                                Return New FileInfo(localPath).Length & " bytes written to " & localPath
                            End Function)
    End Sub

    ''' <summary>
    ''' Prints the call's result, or the COMException's message, and goes on.
    ''' </summary>
    Private Sub Run(name As String, callClient As Func(Of Object))
        Try
            Console.WriteLine(name & ": " & CStr(callClient()))
        Catch ex As COMException
            Console.WriteLine(name & ": " & ex.Message)
        End Try
    End Sub

End Module
