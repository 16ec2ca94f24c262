' Stand-in for the activation site, a licence server that cannot be had here.
' It listens on 127.0.0.1 at the port given on its command line, writes each request line
' to its console and refuses every activation.
Module Program
    Sub Main(ByVal args() As String)
        Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & args(0))
        Do
            Using client As System.Net.Sockets.TcpClient = listener.AcceptTcpClient()
                Dim stream As System.Net.Sockets.NetworkStream = client.GetStream()
                Dim reader As New IO.StreamReader(stream)
                Dim requestLine As String = reader.ReadLine()
                Console.WriteLine(requestLine)
                Do While reader.ReadLine() <> ""
                Loop
                Dim status As String = "404 Not Found"
                Dim body As String = ""
                If requestLine IsNot Nothing AndAlso requestLine.Contains("/act_page.aspx?") Then
                    status = "200 OK"
                    body = "برای این شماره سریال و بارکد فعال سازی ثبت نشده است"
                End If
                Dim bodyBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(body)
                Dim head() As Byte = System.Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & "Content-Length: " & bodyBytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(head, 0, head.Length)
                stream.Write(bodyBytes, 0, bodyBytes.Length)
            End Using
        Loop
    End Sub
End Module
