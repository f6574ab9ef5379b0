Imports System.Reflection
Imports System.Text

''' <summary>
''' Runs an action with GlobalVariables.LogApp writing every level to its file, and returns the text
''' the action added to the files of the log's folder.
''' </summary>
Friend Module LogCapture

    Friend Function Capture(action As Action) As String
        Dim log As Logger = GlobalVariables.LogApp
        Dim folder As String = CStr(GetType(Logger).GetField("sLogFolder", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(log))
        Dim sizes As New Dictionary(Of String, Long)
        For Each f As String In Directory.GetFiles(folder)
            sizes(f) = New FileInfo(f).Length
        Next
        Dim debugBefore As Boolean = GlobalVariables.LogDebug
        Dim tipoBefore As Logger.TipoLog = log.Tipo
        Dim nivelBefore As Logger.TipoMensaje = log.Nivel
        log.Enable = True
        log.Tipo = Logger.TipoLog.FILE
        log.Nivel = Logger.TipoMensaje.HIDE
        GlobalVariables.LogDebug = True
        Try
            action()
        Finally
            GlobalVariables.LogDebug = debugBefore
            log.Tipo = tipoBefore
            log.Nivel = nivelBefore
        End Try
        Dim added As New StringBuilder()
        For Each f As String In Directory.GetFiles(folder)
            Dim before As Long = If(sizes.ContainsKey(f), sizes(f), 0)
            If New FileInfo(f).Length > before Then
                Using stream As New FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    stream.Seek(before, SeekOrigin.Begin)
                    added.Append(New StreamReader(stream).ReadToEnd())
                End Using
            End If
        Next
        Return added.ToString()
    End Function

    Friend Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(target, value)
    End Sub

End Module

Public Class LoadWatchTests

    ''' <summary>
    ''' One tick of the real OnPerformanceTimerElapsed after the phase counter stood at phaseBefore,
    ''' over the given readings; the licence is marked as checked so the tick does not ask for it.
    ''' </summary>
    Private Function RunTick(phaseBefore As Integer, performance As Performance) As String
        Dim svc As New Service(New String() {})
        Dim cleanup As New Timers.Timer(60000)
        LogCapture.SetField(svc, "_performanceTimer", cleanup)
        Dim performanceBefore As Performance = GlobalVariables.ServerPerformance
        GlobalVariables.ServerPerformance = performance
        GlobalVariables.isShowPerformance = True
        GlobalVariables.isLoadLicense = True
        GlobalVariables.PleskModuleLicenseReCheck = Date.Now.AddHours(1)
        Global.Singletons.AppSettings.PerformancePhase = phaseBefore
        Try
            Dim handler As MethodInfo = GetType(Service).GetMethod("OnPerformanceTimerElapsed", BindingFlags.NonPublic Or BindingFlags.Instance)
            Return LogCapture.Capture(Sub() handler.Invoke(svc, New Object() {Nothing, Nothing}))
        Finally
            GlobalVariables.ServerPerformance = performanceBefore
            cleanup.Dispose()
            svc.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub ATickLogsTheCpuAndRamReadings()
        ' Phase 5 moves to phase 0, which takes a reading before it logs it.
        Dim performance As New Performance(False, False)
        Dim text As String = RunTick(5, performance)
        Assert.Matches("SERVER PERFORMANCE: CPU: -?\d+% - RAM: \d+%\.", text)
        ' The tick turned the counters on: the machine's RAM has been read.
        Assert.True(performance.TotalRAM > 0)
    End Sub

    <Fact>
    Public Sub OnlyALoadAbove98Pauses()
        ' Phase 1 takes no reading before the checks, so they read these values.
        Dim performance As New Performance(False, False)
        LogCapture.SetField(performance, "_cpuPercent", 99)
        LogCapture.SetField(performance, "_ramPercent", 98)
        Dim text As String = RunTick(0, performance)
        Assert.Contains("Server PAUSE TRUE Causa: CPU > 98%. 99%.", text)
        Assert.DoesNotContain("Causa: RAM", text)
        Assert.False(GlobalVariables.isPausedByPerformance)
    End Sub

    <Fact>
    Public Sub BetweenReadsTheNumberOfTheCpuAndRamTexts()
        Dim performance As New Performance(False, False)
        LogCapture.SetField(performance, "_cpuPercent", -1)
        LogCapture.SetField(performance, "_ramPercent", 99)
        Assert.Equal(-1, cStrings.Between(cFunctions.GetCPUPerformance(performance)))
        Assert.Equal(99, cStrings.Between(cFunctions.GetRAMPerformance(performance)))
    End Sub

    <Fact>
    Public Sub IsFileOlderThanTurnsAtTheGivenAge()
        Dim eightHours As New TimeSpan(0, 8, 0, 0)
        Dim marker As String = Path.GetTempFileName()
        File.SetLastWriteTime(marker, Date.Now.AddHours(-8).AddMinutes(1))
        Assert.False(cCommon.IsFileOlderThan(marker, eightHours))
        File.SetLastWriteTime(marker, Date.Now.AddHours(-8).AddMinutes(-1))
        Assert.True(cCommon.IsFileOlderThan(marker, eightHours))
        ' A removed marker counts as old, so diagnostic mode ends.
        File.Delete(marker)
        Assert.True(cCommon.IsFileOlderThan(marker, eightHours))
    End Sub

End Class
