''' <summary>
''' The web example. "PORT" serves the site on 127.0.0.1:PORT; "sign URL [TEXT]" plays the browser:
''' it clicks Sign, signs the page's MHT (or TEXT) through the ActiveX class as the page's script would,
''' posts it back and prints the page's answer.
''' </summary>
Public Module Program
    ''' <summary>
    ''' At least one argument is required: "sign" followed by a URL, or a port number.
    ''' </summary>
    Sub Main(ByVal args As String())
        If args(0) = "sign" Then
            Console.WriteLine(Browser.SignAndPost(args(1), If(args.Length > 2, args(2), Nothing)))
            Return
        End If
        ' Trimming the trailing separator makes GetDirectoryName return the parent of the
        ' program's folder, for example C:\site\bin\ becomes C:\site.
        Dim site = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
        Dim listener = Serve(site, "http://127.0.0.1:" & args(0) & "/")
        Console.WriteLine("Serving " & site & " on http://127.0.0.1:" & args(0) & "/Default.aspx")
        ' The serving thread is a background thread, so the main thread must stay alive.
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Function Serve(ByVal site As String, ByVal prefix As String) As HttpListener
        Dim host = AspNetHost.Create(site)
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        ' A single thread answers the requests one after another.
        Dim thread As New Threading.Thread(Sub()
                                               Try
                                                   ' Once the listener stops, GetContext throws, and
                                                   ' the filter swallows only that exception.
                                                   While listener.IsListening
                                                       Answer(host, listener.GetContext())
                                                   End While
                                               Catch ex As Exception When Not listener.IsListening
                                               End Try
                                           End Sub)
        thread.IsBackground = True
        thread.Start()
        Return listener
    End Function

    Private Sub Answer(ByVal host As AspNetHost, ByVal context As HttpListenerContext)
        Dim request = context.Request
        ' Every request header is copied, with a repeated header arriving as one comma-joined
        ' value.
        Dim headers = request.Headers.AllKeys.ToDictionary(Function(name) name, Function(name) request.Headers(name))
        Dim body As New MemoryStream()
        request.InputStream.CopyTo(body)
        ' The path is passed without its leading "/" and the query without "?", as WorkerRequest
        ' expects.
        Dim answer = host.Process(request.HttpMethod, request.Url.AbsolutePath.TrimStart("/"c), request.Url.Query.TrimStart("?"c), headers, body.ToArray())
        Using response = context.Response
            response.StatusCode = answer.Status
            For Each header In answer.Headers
                ' Content-Type is set through its property, and ASP.NET's Content-Length is
                ' dropped because the length is set from the body below.
                If header.Key = "Content-Type" Then
                    response.ContentType = header.Value
                ElseIf header.Key <> "Content-Length" Then
                    response.AddHeader(header.Key, header.Value)
                End If
            Next
            ' The body goes out whole with an exact length; leaving the Using block closes the
            ' response and sends it.
            response.SendChunked = False
            response.ContentLength64 = answer.Body.Length
            response.OutputStream.Write(answer.Body, 0, answer.Body.Length)
        End Using
    End Sub
End Module
