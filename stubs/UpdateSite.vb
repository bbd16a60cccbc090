' Stand-in for the update site, which cannot be reached here: it serves the files of a folder over HTTP on 127.0.0.1.
' A request may come in origin form (GET /<path>) or, through http_proxy, in proxy form (GET http://<host>/<path>);
' either way the path maps into the folder, and a missing file answers 404.
' Start: dotnet run --project stubs -- <port> <folder>
Public Module UpdateSite

    Sub Main(args As String())
        Serve(New TcpListener(IPAddress.Loopback, CInt(args(0))), args(1))
    End Sub

    Public Sub Serve(listener As TcpListener, folder As String)
        listener.Start()
        Do
            Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream)
                Dim target As String = reader.ReadLine().Split(" "c)(1)
                Do While reader.ReadLine() <> ""
                Loop
                If target.StartsWith("http://") Then target = target.Substring(target.IndexOf("/"c, 7))
                Dim filePath As String = Path.Combine(folder, Uri.UnescapeDataString(target.Split("?"c)(0)).TrimStart("/"c))
                Dim found As Boolean = File.Exists(filePath)
                Dim body As Byte() = If(found, File.ReadAllBytes(filePath), Text.Encoding.ASCII.GetBytes("Not Found"))
                Dim head As Byte() = Text.Encoding.ASCII.GetBytes(If(found, "HTTP/1.1 200 OK", "HTTP/1.1 404 Not Found") & vbCrLf _
                    & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(head, 0, head.Length)
                stream.Write(body, 0, body.Length)
            End Using
        Loop
    End Sub

End Module
