''' <summary>
''' Readings of a Performance object for the load watch (OnPerformanceTimerElapsed).
''' </summary>
Public Class cFunctions

    ''' <summary>
    ''' Takes a reading. The first call turns both counters on and starts them (Init reads them);
    ''' later calls reread them with Refresh.
    ''' </summary>
    Public Shared Sub Logger(performance As Performance)
        If performance.TotalRAM = 0 Then
            performance.EnableCPU = True
            performance.EnableRAM = True
            performance.Start()
        Else
            performance.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' The last CPU reading as text, for example "45%".
    ''' </summary>
    Public Shared Function GetCPUPerformance(performance As Performance) As String
        Return performance.CPU & "%"
    End Function

    ''' <summary>
    ''' The last RAM reading as text, for example "75%".
    ''' </summary>
    Public Shared Function GetRAMPerformance(performance As Performance) As String
        Return performance.RAM & "%"
    End Function

End Class

Public Class cStrings

    ''' <summary>
    ''' The number between the start of the text and its "%" sign: "99%" gives 99.
    ''' </summary>
    Public Shared Function Between(text As String) As Integer
        Return CInt(Val(Split(text, "%")(0)))
    End Function

    ''' <summary>
    ''' The exception's type, message, inner exceptions and stack trace.
    ''' </summary>
    Public Shared Function ConstructErrorMessage(ex As Exception) As String
        Return LogUtils.GetExceptionData(ex)
    End Function

End Class

Public Class cCommon

    Public Shared Function FileExists(path As String) As Boolean
        Return Funciones.FileExists(path)
    End Function

    ''' <summary>
    ''' True when the file was last written more than age ago; a missing file counts as older.
    ''' </summary>
    Public Shared Function IsFileOlderThan(path As String, age As TimeSpan) As Boolean
        Return Date.Now.Subtract(IO.File.GetLastWriteTime(path)) > age
    End Function

End Class

Public Class figure_out

    ''' <summary>
    ''' Holds the calling thread for the given number of seconds.
    ''' </summary>
    Public Shared Sub PauseServer(seconds As Integer)
        Threading.Thread.Sleep(seconds * 1000)
    End Sub

End Class

Public Class cSender

    ''' <summary>
    ''' Sends the notice that the server monitoring has ended, from and to GlobalVariables.MailServer,
    ''' through the SMTP server of the application's system.net mailSettings; nothing is sent when
    ''' those settings name no server.
    ''' </summary>
    Public Shared Sub CheckSendMail()
        Using client As New Net.Mail.SmtpClient()
            If client.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network AndAlso String.IsNullOrEmpty(client.Host) Then Exit Sub
            client.Send(GlobalVariables.MailServer, GlobalVariables.MailServer, "Monitorización de Servidor finalizada", GlobalVariables.MachineName)
        End Using
    End Sub

End Class

''' <summary>
''' Performance.Init reports a counter that fails to load through Info.
''' </summary>
Public Module Utils

    ''' <summary>
    ''' Writes the message and its data to the log file under the given code (Logger.Debug).
    ''' </summary>
    Public Sub Info(code As String, message As String, data As List(Of String))
        GlobalVariables.LogApp.Debug(code, message, data)
    End Sub

    ''' <summary>
    ''' A setting's name and value as one data item, for example "EnablePerformanceCounters=False".
    ''' </summary>
    Public Function VarWrap(name As String, value As Object) As List(Of String)
        Return New List(Of String) From {name & "=" & CStr(value)}
    End Function

End Module
