' Stand-in server for the two e-invoice services the library calls, which can't be had here:
' the M-Invoice server (MInvoiceStandIn.vb) and the Viettel API (ViettelStandIn.vb), on one
' HttpListener, with invoices kept in memory. Not the real services.
Public Module Program
    Sub Main(args As String())
        Dim url = If(args.Length > 0, args(0), "http://127.0.0.1:5080/")
        StandInServer.Start(url)
        Console.WriteLine("Stand-in e-invoice server listening on " & url)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

Public Module StandInServer
    ''' <summary>
    ''' Listens on the prefix and answers its requests one at a time on a background thread.
    ''' </summary>
    Public Sub Start(prefix As String)
        Dim listener As New HttpListener
        listener.Prefixes.Add(If(prefix.EndsWith("/"), prefix, prefix & "/"))
        listener.Start()
        Dim loopThread As New Threading.Thread(
            Sub()
                While listener.IsListening
                    Answer(listener.GetContext())
                End While
            End Sub) With {.IsBackground = True}
        loopThread.Start()
    End Sub

    ''' <summary>
    ''' A route answers an Integer for a bare HTTP status, a String for an HTML page, or an
    ''' object to send as JSON.
    ''' </summary>
    Private Sub Answer(context As HttpListenerContext)
        Dim reply As Object
        Try
            Dim path = context.Request.Url.AbsolutePath
            Dim body = New StreamReader(context.Request.InputStream).ReadToEnd()
            If path.StartsWith("/api/") Then
                reply = MInvoiceStandIn.Answer(context.Request, path, body)
            Else
                reply = ViettelStandIn.Answer(context.Request, path, body)
            End If
        Catch ex As Exception
            reply = 400
        End Try
        Dim response = context.Response
        Dim bytes As Byte() = {}
        If TypeOf reply Is Integer Then
            response.StatusCode = reply
        ElseIf TypeOf reply Is String Then
            response.ContentType = "text/html; charset=utf-8"
            bytes = Text.Encoding.UTF8.GetBytes(reply)
        Else
            response.ContentType = "application/json; charset=utf-8"
            bytes = Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(reply))
        End If
        response.OutputStream.Write(bytes, 0, bytes.Length)
        response.Close()
    End Sub
End Module
