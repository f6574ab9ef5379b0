Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading

''' <summary>
''' A licence server for these tests on 127.0.0.1: every request gets the same refusing answer,
''' and its request line is kept.
''' </summary>
Friend Class RefusingServer
    Implements IDisposable

    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    Friend ReadOnly Requests As New List(Of String)

    Friend Sub New(status As String, text As String)
        _listener.Start()
        Dim answer As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Length: " & text.Length & vbCrLf &
                                                       "Connection: close" & vbCrLf & vbCrLf & text)
        Dim worker As New Thread(Sub()
                                     Try
                                         Do
                                             Using client As TcpClient = _listener.AcceptTcpClient()
                                                 Dim reader As New StreamReader(client.GetStream(), Encoding.ASCII)
                                                 SyncLock Requests
                                                     Requests.Add(reader.ReadLine())
                                                 End SyncLock
                                                 Do While Not String.IsNullOrEmpty(reader.ReadLine())
                                                 Loop
                                                 client.GetStream().Write(answer, 0, answer.Length)
                                             End Using
                                         Loop
                                     Catch ex As Exception
                                     End Try
                                 End Sub)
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

    Private Shared ReadOnly ProgramFolder As String = Path.GetDirectoryName(GetType(Service).Assembly.Location)

    Private Shared Function Run(name As String, ParamArray args As Object()) As Object
        Dim svc As New Service(New String() {})
        Return GetType(Service).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(svc, args)
    End Function

    ''' <summary>
    ''' A promotional code for PLSKSERV, kept in a file as the service keeps it.
    ''' </summary>
    Private Shared Function PromoFile() As String
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, EncryptData.EncryptText("PROMO-1", "PLSKSERV"))
        Return file
    End Function

    <Fact>
    Public Sub ARefusalLeavesTheModuleUnlicensedAndPushesTheRecheckOn()
        IO.File.Delete(Path.Combine(ProgramFolder, "PLSKMOD"))
        Dim due As DateTime = DateTime.Now.AddMinutes(-5)
        GlobalVariables.PleskModuleLicense = False
        GlobalVariables.PleskModuleLicenseReCheck = due
        Using server As New RefusingServer("403 Forbidden", "licence refused")
            ParametrosSistema.Item("ServidorLicencias") = server.Address
            Run("CheckLicense")
            Run("CheckPleskLicense", True)
            Assert.StartsWith("POST /xmlrpc ", server.Requests.Single())
        End Using
        Assert.False(GlobalVariables.PleskModuleLicense)
        Assert.Equal(due.AddHours(1), GlobalVariables.PleskModuleLicenseReCheck)
    End Sub

    <Fact>
    Public Sub AnAnswerThatIsNotJsonGrantsNothing()
        IO.File.Delete(Path.Combine(ProgramFolder, "PLSKMOD"))
        GlobalVariables.PleskModuleLicense = False
        Using server As New RefusingServer("200 OK", "licence refused")
            ParametrosSistema.Item("ServidorLicencias") = server.Address
            Run("CheckLicense")
            Assert.Single(server.Requests)
        End Using
        Assert.False(GlobalVariables.PleskModuleLicense)
        Assert.False(IO.File.Exists(Path.Combine(ProgramFolder, "PLSKMOD")))
    End Sub

    <Fact>
    Public Sub APromotionalCodeIsNotValidWhenTheServerCannotBeReached()
        Dim closed As New TcpListener(IPAddress.Loopback, 0)
        closed.Start()
        Dim port As Integer = CType(closed.LocalEndpoint, IPEndPoint).Port
        closed.Stop()
        ParametrosSistema.Item("ServidorLicencias") = "http://127.0.0.1:" & port
        GlobalVariables.RetryTimeoutLicense = 0
        ' ValidateLicense moves the expiry date 30 days on before it asks, so the date alone
        ' would pass.
        Assert.False(CBool(Run("CheckIfPromocionalCodeIsValid", "PLSKSERV", PromoFile())))
        Assert.True(GlobalVariables.PromocionalCodeExpiredDate > DateTime.Now)
    End Sub

    <Fact>
    Public Sub APromotionalCodeEndsWithTheDayTheServerGives()
        ' The server's answer to the activation is the code's last day, here long past.
        Using server As New RefusingServer("200 OK", """2001-02-03""")
            ParametrosSistema.Item("ServidorLicencias") = server.Address
            Assert.False(CBool(Run("CheckIfPromocionalCodeIsValid", "PLSKSERV", PromoFile())))
            Assert.StartsWith("POST /service/license/activate/?status=PROMO-1&", server.Requests.Single())
        End Using
        Assert.Equal(New DateTime(2001, 2, 3, 23, 59, 59), GlobalVariables.PromocionalCodeExpiredDate)
    End Sub

End Class
