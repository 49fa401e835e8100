' start opens the listener and a background thread looping in Accept, which takes a semaphore slot
' before each connection and runs Serve for it on the thread pool; Serve gives the slot back when
' it ends, and a failed accept gives it back at once. stop clears running and stops the listener,
' so a waiting AcceptTcpClient throws and the loop ends.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace Global.WelroVo.WebServer

    ''' <summary>
    ''' Serves the files under a folder over HTTP GET: 200 with the file's bytes, 404 when there is
    ''' no such file. At most connectionLimit requests are served at a time.
    ''' </summary>
    Public Class Server
        Private listener As TcpListener
        Private root As String
        Private slots As SemaphoreSlim

        Private serverName As String
        Public ReadOnly Property running As Boolean

        Public Sub start(address As IPAddress, port As Integer, connectionLimit As Integer, path As String, name As String)
            serverName = name
            root = path
            slots = New SemaphoreSlim(connectionLimit)
            listener = New TcpListener(address, port)
            listener.Start()
            _running = True
            Dim accepting As New Thread(AddressOf Accept) With {.IsBackground = True}
            accepting.Start()
        End Sub

        Public Sub [stop]()
            _running = False
            listener?.Stop()
        End Sub

        Private Sub Accept()
            While running
                slots.Wait()
                Try
                    Dim client = listener.AcceptTcpClient()
                    Task.Run(Sub() Serve(client))
                Catch ex As SocketException
                    slots.Release()
                Catch ex As ObjectDisposedException
                    slots.Release()
                End Try
            End While
        End Sub

        Private Sub Serve(client As TcpClient)
            Try
                Using stream = client.GetStream(), reader As New StreamReader(stream)
                    ' "GET /folder/file.html HTTP/1.1", then headers up to an empty line.
                    Dim request = reader.ReadLine().Split(" "c)
                    ' Skips the headers; at the end of the stream ReadLine gives Nothing, which
                    ' VB's string comparison counts as equal to "", so the loop also stops there.
                    While reader.ReadLine() <> ""
                    End While
                    ' Drops the query, the leading slashes and the percent escapes:
                    ' "/docs/a%20b.html?v=2" becomes "docs/a b.html" under root. A path still
                    ' starting with a slash would make Path.Combine ignore root.
                    Dim file = Path.Combine(root, Uri.UnescapeDataString(request(1).Split("?"c)(0).TrimStart("/"c)))
                    Dim found = IO.File.Exists(file)
                    Dim body = If(found, IO.File.ReadAllBytes(file), Text.Encoding.ASCII.GetBytes("Not Found"))
                    Dim head = Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & If(found, "200 OK", "404 Not Found") & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    stream.Write(head, 0, head.Length)
                    stream.Write(body, 0, body.Length)
                End Using
            Catch ex As Exception
                Core.Debug.WriteLine(serverName & ": " & ex.Message)
            Finally
                client.Close()
                ' Pairs with slots.Wait in Accept and runs for failed requests too, so they do not
                ' use up the limit.
                slots.Release()
            End Try
        End Sub
    End Class

End Namespace
