' Stand-in for the update web servers, updates.example and www.softupdates.example, which this
' machine can't reach. It listens on 127.0.0.1 at the port it is given and serves the files of the
' folder it is given by host and path (<folder>/<host>/<path>), whole, with their Content-Length,
' and 404 for what is missing. Update.exe reaches it through the standard http_proxy setting, so a
' request line holds the whole URL.
' Usage: mono UpdateServer.exe <port> <folder>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Server
    Sub Main(args As String())
        Dim root = Path.GetFullPath(args(1))
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client, root)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient, root As String)
        Using client
            Dim stream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim line = reader.ReadLine()
            If line Is Nothing Then Return
            Dim request = line.Split(" "c)
            Dim host = ""
            Do
                Dim header = reader.ReadLine()
                If String.IsNullOrEmpty(header) Then Exit Do
                If header.StartsWith("Host:", StringComparison.OrdinalIgnoreCase) Then host = header.Substring(5).Trim()
            Loop
            Dim url As New Uri(If(request(1).StartsWith("/"), "http://" & host & request(1), request(1)))
            Dim file = Path.GetFullPath(Path.Combine(root, url.Host, Uri.UnescapeDataString(url.AbsolutePath).TrimStart("/"c)))
            Dim found = file.StartsWith(root & Path.DirectorySeparatorChar) AndAlso IO.File.Exists(file)
            Dim body = If(found, IO.File.ReadAllBytes(file), Encoding.ASCII.GetBytes("Not found"))
            ' Mono reads a proxy's answer for Proxy-Connection, so both headers say that the connection ends.
            Dim head = Encoding.ASCII.GetBytes("HTTP/1.1 " & If(found, "200 OK", "404 Not Found") & vbCrLf &
                                               "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & "Proxy-Connection: close" & vbCrLf & vbCrLf)
            Try
                stream.Write(head, 0, head.Length)
                If request(0) <> "HEAD" Then stream.Write(body, 0, body.Length)
            Catch ex As IOException
                ' The client went away before the whole answer was sent.
            End Try
        End Using
    End Sub
End Module
