Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading

''' <summary>
''' A licence server for these tests on 127.0.0.1: every request gets the same refusing answer,
''' and its request line is kept, and its headers and body as sent.
''' </summary>
Friend Class FixedAnswerServer
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the system pick a free port, and Address reads the chosen port back.
    ''' </summary>
    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Both lists are filled by the worker thread and read by the tests, so each add is made under
    ''' a lock on its list.
    ''' </summary>
    Friend ReadOnly Requests As New List(Of String)
    Friend ReadOnly Messages As New List(Of String)

    Friend Sub New(status As String, text As String)
        _listener.Start()
        ' The answer is built once and sent unchanged to every connection; Content-Length uses the
        ' character count, which equals the byte count for ASCII text.
        Dim answer As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Length: " & text.Length & vbCrLf &
                                                       "Connection: close" & vbCrLf & vbCrLf & text)
        Dim worker As New Thread(Sub()
                                     Try
                                         ' Connections are served one at a time in arrival order.
                                         ' The loop ends only when an exception is thrown, such as
                                         ' AcceptTcpClient failing after Dispose stops the
                                         ' listener, and the empty Catch swallows it.
                                         Do
                                             Using client As TcpClient = _listener.AcceptTcpClient()
                                                 Dim reader As New StreamReader(client.GetStream(), Encoding.ASCII)
                                                 SyncLock Requests
                                                     Requests.Add(reader.ReadLine())
                                                 End SyncLock
                                                 Dim message As New StringBuilder()
                                                 Dim line As String = reader.ReadLine()
                                                 Dim length As Integer = 0
                                                 Do While Not String.IsNullOrEmpty(line)
                                                     message.Append(line & vbCrLf)
                                                     If line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(line.Substring(15))
                                                     line = reader.ReadLine()
                                                 Loop
                                                 Dim body(length - 1) As Char
                                                 Dim read As Integer = 0
                                                 ' Read may return fewer characters than asked, so it
                                                 ' repeats until the whole Content-Length body has
                                                 ' arrived; a zero length skips the loop and leaves
                                                 ' body empty.
                                                 Do While read < length
                                                     read += reader.Read(body, read, length - read)
                                                 Loop
                                                 SyncLock Messages
                                                     ' Each stored message is the headers, a blank line,
                                                     ' then the body as it came over the wire, so tests
                                                     ' can search it for multipart parts.
                                                     Messages.Add(message.Append(vbCrLf).Append(body).ToString())
                                                 End SyncLock
                                                 client.GetStream().Write(answer, 0, answer.Length)
                                             End Using
                                         Loop
                                     Catch ex As Exception
                                     End Try
                                 End Sub)
        ' A background thread does not keep the test process alive if Dispose is never reached.
        worker.IsBackground = True
        worker.Start()
    End Sub

    Friend ReadOnly Property Address As String
        Get
            Return "http://127.0.0.1:" & CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
    End Sub

End Class

Public Class LicenceTests

    ''' <summary>
    ''' The folder holding the service assembly, where the PLSKMOD file is deleted and checked for.
    ''' </summary>
    Private Shared ReadOnly ProgramFolder As String = Path.GetDirectoryName(GetType(Service).Assembly.Location)

    ''' <summary>
    ''' Calls a private instance method of a fresh Service by name through reflection, passing args
    ''' in order; the Service is built with an empty argument array.
    ''' </summary>
    Private Shared Function Run(name As String, ParamArray args As Object()) As Object
        Dim svc As New Service(New String() {})
        Return GetType(Service).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(svc, args)
    End Function

    ''' <summary>
    ''' A promotional code for PLSKSERV, kept in a file as the service keeps it.
    ''' </summary>
    Private Shared Function PromoFile() As String
        Dim file As String = Path.GetTempFileName()
        ' The code is stored encrypted with the product name as the password, the same name later
        ' passed to CheckIfPromocionalCodeIsValid.
        IO.File.WriteAllText(file, EncryptData.EncryptText("PROMO-1", "PLSKSERV"))
        Return file
    End Function

    <Fact>
    Public Sub ARefusalLeavesTheModuleUnlicensedAndPushesTheRecheckOn()
        ' Deleting PLSKMOD first keeps any file left by an earlier run out of the result.
        IO.File.Delete(Path.Combine(ProgramFolder, "PLSKMOD"))
        Dim due As DateTime = DateTime.Now.AddMinutes(-5)
        GlobalVariables.PleskModuleLicense = False
        ' With due five minutes back, the refusal must move the recheck to due plus one hour, 55
        ' minutes from now, rather than leave it due.
        GlobalVariables.PleskModuleLicenseReCheck = due
        Using server As New FixedAnswerServer("403 Forbidden", "licence refused")
            ParametrosSistema.Item("ServidorLicencias") = server.Address
            Run("CheckLicense")
            Run("CheckPleskLicense", True)
            ' Single asserts that exactly one request arrived across both calls, and that it was
            ' the POST to /xmlrpc.
            Assert.StartsWith("POST /xmlrpc ", server.Requests.Single())
        End Using
        Assert.False(GlobalVariables.PleskModuleLicense)
        Assert.Equal(due.AddHours(1), GlobalVariables.PleskModuleLicenseReCheck)
    End Sub

    <Fact>
    Public Sub AnAnswerThatIsNotJsonGrantsNothing()
        IO.File.Delete(Path.Combine(ProgramFolder, "PLSKMOD"))
        GlobalVariables.PleskModuleLicense = False
        ' A 200 status with a plain-text body must still grant nothing, since the answer is not
        ' JSON.
        Using server As New FixedAnswerServer("200 OK", "licence refused")
            ParametrosSistema.Item("ServidorLicencias") = server.Address
            Run("CheckLicense")
            Assert.Single(server.Requests)
        End Using
        Assert.False(GlobalVariables.PleskModuleLicense)
        Assert.False(IO.File.Exists(Path.Combine(ProgramFolder, "PLSKMOD")))
    End Sub

    <Fact>
    Public Sub APromotionalCodeIsNotValidWhenTheServerCannotBeReached()
        ' Binding to port 0 and stopping at once gives a port that nothing listens on, so the
        ' connection is refused.
        Dim closed As New TcpListener(IPAddress.Loopback, 0)
        closed.Start()
        Dim port As Integer = CType(closed.LocalEndpoint, IPEndPoint).Port
        closed.Stop()
        ParametrosSistema.Item("ServidorLicencias") = "http://127.0.0.1:" & port
        GlobalVariables.RetryTimeoutLicense = 0
        ' ValidateLicense moves the expiry date 30 days on before it asks, so the date alone
        ' would pass.
        Assert.False(CBool(Run("CheckIfPromocionalCodeIsValid", "PLSKSERV", PromoFile())))
        ' The expiry date does lie in the future, so only the unreachable server can make the
        ' result False.
        Assert.True(GlobalVariables.PromocionalCodeExpiredDate > DateTime.Now)
    End Sub

    <Fact>
    Public Sub APromotionalCodeEndsWithTheDayTheServerGives()
        ' The server's answer to the activation is the code's last day, here long past.
        Using server As New FixedAnswerServer("200 OK", """2001-02-03""")
            ParametrosSistema.Item("ServidorLicencias") = server.Address
            Assert.False(CBool(Run("CheckIfPromocionalCodeIsValid", "PLSKSERV", PromoFile())))
            ' The stored code PROMO-1 goes out in the status query parameter of the activation
            ' request.
            Assert.StartsWith("POST /service/license/activate/?status=PROMO-1&", server.Requests.Single())
        End Using
        ' The day from the server becomes the expiry at its last second, 23:59:59.
        Assert.Equal(New DateTime(2001, 2, 3, 23, 59, 59), GlobalVariables.PromocionalCodeExpiredDate)
    End Sub

    <Fact>
    Public Sub AnUploadSendsEachFieldDecodedAndEachFileEndedByALineBreak()
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, "report")
        Using server As New FixedAnswerServer("200 OK", "ok")
            Using http As New HttpManager("POST", server.Address & "/upload")
                http.AddFile(file)
                ' The form text is split on & and at the first = of each field, then decoded:
                ' a=1%2B1 gives 1+1, b=x=y keeps x=y, and c with no = sends an empty value.
                http.Send("a=1%2B1&b=x=y&c")
                Assert.Equal(200, http.Status)
            End Using
            Dim message As String = server.Messages.Single()
            ' The boundary is read from the Content-Type header so the closing delimiter can be
            ' checked exactly.
            Dim boundary As String = RegularExpressions.Regex.Match(message, "boundary=(\S+)").Groups(1).Value
            Assert.Contains("name=""a""" & vbCrLf & vbCrLf & "1+1" & vbCrLf, message)
            Assert.Contains("name=""b""" & vbCrLf & vbCrLf & "x=y" & vbCrLf, message)
            Assert.Contains("name=""c""" & vbCrLf & vbCrLf & vbCrLf, message)
            ' The file's content is followed by a CRLF before the final boundary line, which
            ' itself ends in CRLF.
            Assert.EndsWith(vbCrLf & vbCrLf & "report" & vbCrLf & "--" & boundary & "--" & vbCrLf, message)
        End Using
    End Sub

    <Fact>
    Public Sub APlainPostIsSentUrlEncodedAfterAnUploadAndForABinaryAnswer()
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, "report")
        Using server As New FixedAnswerServer("200 OK", "ok")
            Using http As New HttpManager("POST", server.Address)
                http.AddFile(file)
                http.Send("a=1")
                ' Clearing the list GetFile returns drops the file, so the next Send falls back to
                ' a URL-encoded body.
                http.GetFile().Clear()
                http.Send("a=2")
                ' A request expecting a binary answer also goes URL-encoded, and the answer's
                ' bytes land in ResponseBinary.
                http.TypeBinaryResponse = True
                http.Send("a=3")
                Assert.Equal("ok", Encoding.ASCII.GetString(http.ResponseBinary))
            End Using
            Assert.Contains("multipart/form-data; boundary=", server.Messages(0))
            For Each message As String In server.Messages.Skip(1)
                Assert.Contains("Content-Type: application/x-www-form-urlencoded" & vbCrLf, message)
            Next
            ' Exactly three messages: one multipart upload followed by two URL-encoded posts.
            Assert.Equal(3, server.Messages.Count)
        End Using
    End Sub

End Class
