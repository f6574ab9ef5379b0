' Stand-in for the maker's licence server, for runs of ElriZo on this machine. It REFUSES every
' request: each one is answered 403 Forbidden with the text "licence refused", and written on the
' console. It grants no licence, promotional code or update.
' Start: mono LicenseServer.exe PORT   (listens on http://127.0.0.1:PORT/, 8642 when no port)
' A plain TcpListener, since HttpListener under Mono answers a POST without Content-Length (as
' Mono's HttpWebRequest sends an empty POST) with 411 before the program sees it.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Program

    Sub Main(args As String())
        Dim puerto As Integer = If(args.Length > 0, CInt(args(0)), 8642)
        Dim listener As New TcpListener(IPAddress.Loopback, puerto)
        listener.Start()
        Console.WriteLine("Refusing licence server listening on http://127.0.0.1:" & puerto & "/")
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Dim stream As NetworkStream = client.GetStream()
                    Dim reader As New StreamReader(stream, Encoding.ASCII)
                    Dim requestLine As String = reader.ReadLine()
                    Dim length As Integer = 0
                    Dim header As String = reader.ReadLine()
                    Do While Not String.IsNullOrEmpty(header)
                        If header.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(header.Substring(15).Trim())
                        header = reader.ReadLine()
                    Loop
                    Dim body(length - 1) As Char
                    If length > 0 Then reader.ReadBlock(body, 0, length)
                    Console.WriteLine(DateTime.Now.ToString("s") & " " & requestLine & " (" & length & " bytes) -> 403 licence refused")
                    Dim answer As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 403 Forbidden" & vbCrLf & "Content-Type: text/plain" & vbCrLf &
                                                                   "Content-Length: 15" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "licence refused")
                    stream.Write(answer, 0, answer.Length)
                Catch ex As Exception
                    ' A broken request is dropped; the server goes on refusing the next ones.
                    Console.WriteLine(DateTime.Now.ToString("s") & " dropped: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub

End Module
