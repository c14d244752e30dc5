' Stand-in for the vendor's licence and update server (license_check.php, update_check.php),
' which can't be had. It listens on 127.0.0.1 at the port given as its argument, reached as the
' program's HTTP proxy, prints each request's path and posted form, and answers every request
' 403 Forbidden with an empty body: a licence server stand-in always refuses.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module LicenceServer
    Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("Licence server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.ASCII)
                ' Through a proxy the request line holds the whole URL of the vendor's server.
                Dim requestLine As String = reader.ReadLine()
                Dim length As Integer = 0
                Dim header As String = reader.ReadLine()
                While Not String.IsNullOrEmpty(header)
                    If header.ToLower.StartsWith("content-length:") Then length = Integer.Parse(header.Substring(15).Trim())
                    header = reader.ReadLine()
                End While
                Dim form(length - 1) As Char
                Dim read As Integer = 0
                While read < length
                    read += reader.Read(form, read, length - read)
                End While
                Console.WriteLine(requestLine.Split(" "c)(1) & " " & New String(form))
                Dim answer As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 403 Forbidden" & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(answer, 0, answer.Length)
            End Using
        Loop
    End Sub
End Module
