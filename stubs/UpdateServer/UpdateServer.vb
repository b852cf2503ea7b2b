' Stand-in for the update server (updates.example and downloads.example), which can't be had here: a small
' HTTP server on loopback that the program reaches through the http_proxy setting. It serves the files of
' the folder given to it by host and path: GET http://<host>/<path> answers <folder>/<host>/<path>, or 404.
' Usage: mono UpdateServer.exe <folder> <port>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module UpdateServer

    Sub Main(args() As String)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        listener.Start()
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Serve(Path.GetFullPath(args(0)), client.GetStream())
                Catch ex As IOException
                    ' the client went away; serve the next one
                End Try
            End Using
        Loop
    End Sub

    Sub Serve(folder As String, stream As NetworkStream)
        Dim reader As New StreamReader(stream, Encoding.ASCII)
        Dim target As String = reader.ReadLine().Split(" "c)(1)
        Dim host As String = ""
        Dim line As String = reader.ReadLine()
        Do While Not String.IsNullOrEmpty(line)
            If line.StartsWith("Host:", StringComparison.OrdinalIgnoreCase) Then host = line.Substring(5).Trim()
            line = reader.ReadLine()
        Loop
        Dim url As Uri = If(target.StartsWith("/"), New Uri("http://" & host & target), New Uri(target))
        Dim file As String = Path.Combine(folder, url.Host, Uri.UnescapeDataString(url.AbsolutePath.TrimStart("/"c)))
        Dim body() As Byte = New Byte() {}
        Dim status As String = "404 Not Found"
        If System.IO.File.Exists(file) Then
            body = System.IO.File.ReadAllBytes(file)
            status = "200 OK"
        End If
        Dim head() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(head, 0, head.Length)
        stream.Write(body, 0, body.Length)
    End Sub

End Module
