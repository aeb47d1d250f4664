''' <summary>
''' Serves one fixed XML body from a loopback HttpListener, counting requests. The listener starts
''' in the constructor, answer runs the reply loop, and Dispose ends it.
''' </summary>
Friend Class feed
    Implements IDisposable
    Public ReadOnly url As String = freeURL()
    Public requests As Integer
    Private ReadOnly u_listener As New HttpListener
    Private ReadOnly u_body As Byte()

    Sub New(body As XElement)
        u_body = Text.Encoding.UTF8.GetBytes(body.ToString)
        u_listener.Prefixes.Add(url)
        u_listener.Start()
    End Sub

    Public Shared Function freeURL() As String
        ' Port 0 lets the OS pick a free port, which is released so HttpListener can bind it.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        freeURL = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
    End Function

    Public Sub answer()
        Dim server As New Thread(
            Sub()
                ' GetContext throws once Dispose closes the listener; the empty Catch lets the
                ' background thread end.
                Try
                    While True
                        Dim context = u_listener.GetContext()
                        Interlocked.Increment(requests)
                        context.Response.ContentLength64 = u_body.Length
                        context.Response.OutputStream.Write(u_body, 0, u_body.Length)
                        context.Response.Close()
                    End While
                Catch ex As Exception
                End Try
            End Sub)
        server.IsBackground = True
        server.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        u_listener.Close()
    End Sub
End Class
