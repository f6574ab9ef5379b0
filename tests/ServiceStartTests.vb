Imports System.Reflection

Public Class ServiceStartTests

    ''' <summary>
    ''' Starts the real Service as the start does (New Service(args), then OnStart), puts a task in
    ''' its quarantine folder and waits for the monitor timer's DetectNewTask to take it; then OnStop.
    ''' </summary>
    <Fact>
    Public Sub TheStartSetsTheQuarantineMonitorGoing()
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim svc As New Service(New String() {})
        Dim folder As String = Path.Combine(Path.GetTempPath(), "start-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim task As String = Path.Combine(folder, "mail1.na")
        File.WriteAllText(task, "20240101|1|mail1")
        Try
            Dim text As String = LogCapture.Capture(
                Sub()
                    GetType(Service).GetMethod("OnStart", flags).Invoke(svc, New Object() {New String() {}})
                    GetType(Service).GetField("quarantine_folder", flags).SetValue(svc, folder)
                    Dim deadline As Date = Date.Now.AddSeconds(12)
                    Do While File.Exists(task) AndAlso Date.Now < deadline
                        Threading.Thread.Sleep(100)
                    Loop
                    GetType(Service).GetMethod("OnStop", flags).Invoke(svc, Nothing)
                End Sub)
            Assert.Contains("OnStart: setup completed", text)
            Assert.Contains("Check Recent Task Name: mail1", text)
            Assert.Contains("OnStop: service stopped", text)
            Assert.False(File.Exists(task))
            Assert.True(File.Exists(Path.Combine(folder, "mail1")))
        Finally
            GlobalVariables.SetupCompleted = False
            GlobalVariables.RecentTaskList.Remove(Path.Combine(folder, "mail1"))
            svc.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The WMI watch's reload, ScanFiles(name, drive, path), on a Service whose lists hold entries.
    ''' </summary>
    <Fact>
    Public Sub ANewConfigurationFileLoadsTheListsAgain()
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim svc As New Service(New String() {})
        Dim rules As New Dictionary(Of String, List(Of String)) From {{"C:\old", New List(Of String)}}
        LogCapture.SetField(svc, "_ignoredPathsByRoot", rules)
        Dim lists As New List(Of List(Of String))
        For Each name As String In {"excludedPaths", "_excludedFolders", "_excludedExtensions", "_includedExtensions"}
            Dim list As New List(Of String) From {"old"}
            LogCapture.SetField(svc, name, list)
            lists.Add(list)
        Next
        GetType(Service).GetMethod("ScanFiles", flags, Nothing, {GetType(String), GetType(String), GetType(String)}, Nothing).Invoke(svc, {"c:\conf\new.cfg", "c:", "\conf\"})
        ' The setting files cannot be read here (their extension and ReadFileandClose's file mode
        ' are hidden values), so the reload shows as lists emptied of what they held.
        Assert.Empty(rules)
        Assert.All(lists, Sub(list) Assert.Empty(list))
        svc.Dispose()
    End Sub

    ''' <summary>
    ''' The daily step of the scan timer's tick (OnScanTimerElapsed) empties the ClamTempPath folder;
    ''' here the folder holds a file, so its delete (not recursive here) fails each time.
    ''' </summary>
    <Fact>
    Public Sub ADailyFolderThatCannotBeDeletedIsReportedAndTheTickEnds()
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim svc As New Service(New String() {})
        Dim folder As String = Path.Combine(Path.GetTempPath(), "user-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "kept.txt"), "x")
        Dim userBefore As String = Global.Singletons.AppSettings.ClamTempPath
        Dim dailyBefore As Boolean = GlobalVariables.is24horas
        Dim closed As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        closed.Start()
        ParametrosSistema.Item("ServidorLicencias") = "http://127.0.0.1:" & CType(closed.LocalEndpoint, Net.IPEndPoint).Port
        closed.Stop()
        Global.Singletons.AppSettings.ClamTempPath = folder
        GlobalVariables.is24horas = True
        Dim tick As New Threading.Thread(Sub() GetType(Service).GetMethod("OnScanTimerElapsed", flags).Invoke(svc, New Object() {Nothing, Nothing}))
        Dim ended As Boolean
        Try
            Dim text As String = LogCapture.Capture(
                Sub()
                    tick.Start()
                    ended = tick.Join(30000)
                End Sub)
            Assert.True(ended)
            Assert.Contains("Directory not empty", text)
        Finally
            ' Lets a tick still trying to delete the folder end.
            File.Delete(Path.Combine(folder, "kept.txt"))
            tick.Join()
            Global.Singletons.AppSettings.ClamTempPath = userBefore
            GlobalVariables.is24horas = dailyBefore
            svc.Dispose()
        End Try
    End Sub

End Class
