Imports System.IO
Imports System.Management
Imports System.Timers
Imports Singletons

Partial Public Class Service
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' The folder DetectNewTask scans for .na task files.
    ''' </summary>
    Friend quarantine_folder As String = String.Empty

    Public Sub New(ByVal args As String())
        InitializeComponent()
        _ignoredPathsByRoot = New Dictionary(Of String, List(Of String))
        _extensionMap = New Dictionary(Of String, List(Of String))
        _excludedNames = New List(Of String)
        currentRules = New Dictionary(Of String, List(Of String))
        excludedPaths = New List(Of String)
        _fileList = New List(Of String)
        _fileStates = New Dictionary(Of String, Boolean)
        _excludedFolders = New List(Of String)
        _excludedExtensions = New List(Of String)
        _includedExtensions = New List(Of String)
        ignoredFiles = New List(Of String)
        fileStates2 = New Dictionary(Of String, Boolean)
        _directoryWatchers = New Dictionary(Of String, FileSystemWatcher)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' A service has no console: its log goes to the file (Logger.vb), from Info up.
        GlobalVariables.LogApp.Tipo = Logger.TipoLog.FILE
        GlobalVariables.LogApp.Nivel = Logger.TipoMensaje.Informacion
        GlobalVariables.LogApp.Log(Logger.TipoMensaje.Informacion, "OnStart: setting up the service", GlobalVariables.LogDebug)

        ' ClamAV's folders; its temporary folder is a folder of its own under the temp path, as
        ' OnScanTimerElapsed deletes it.
        AppSettings.ClamBinPath = GetPathBin() & "\"
        AppSettings.ClamConfigPath = GetPathBin() & "\"
        AppSettings.ClamTempPath = GetPathTemp() & "\clamav\"
        AppSettings.ClamDatabasePath = GetPathVar() & "\"
        quarantine_folder = GetAppPath() & "quarantine"
        Directory.CreateDirectory(quarantine_folder)
        GlobalVariables.LogApp.Log(Logger.TipoMensaje.Informacion, "Folders: ClamAV " & AppSettings.ClamBinPath & ", quarantine " & quarantine_folder, GlobalVariables.LogDebug)

        ScanFiles(Nothing, Nothing, Nothing)
        ' The include, exclude and scan logs are written when debug logging is on, as in Main.
        _includeEnabled = AppSettings.DebugEnabled OrElse GlobalVariables.LogDebug
        _excludeEnabled = _includeEnabled
        _scanEnabled = _includeEnabled
        GlobalVariables.LogApp.Log(Logger.TipoMensaje.Informacion, "Settings loaded: " & _ignoredPathsByRoot.Count & " exclude rules, " & currentRules.Count & " include rules", GlobalVariables.LogDebug)

        GlobalVariables.VersionApp = My.Application.Info.Version.ToString()
        GlobalVariables.MachineName = Environment.MachineName
        GlobalVariables.UserAgent = My.Application.Info.AssemblyName & "/" & GlobalVariables.VersionApp
        GlobalVariables.OSVersion = Environment.OSVersion.ToString()
        GlobalVariables.NameServer = Net.Dns.GetHostName()
        GlobalVariables.NetServer = String.Join(",", SystemOS.Machine.GetNetworks())
        GlobalVariables.MemoryRAM = CStr(My.Computer.Info.TotalPhysicalMemory \ 1048576) & " MB"
        GlobalVariables.VersionPlesk = PleskVersion()
        Try
            GlobalVariables.Procesor = SystemOS.Machine.NameCPU()
        Catch ex As Exception
            GlobalVariables.LogApp.Log(Logger.TipoMensaje.Warning, "Processor name not read: " & ex.Message, GlobalVariables.LogDebug)
        End Try
        GlobalVariables.LogApp.Log(Logger.TipoMensaje.Informacion, "Machine: " & GlobalVariables.MachineName & ", " & GlobalVariables.OSVersion & ", " & GlobalVariables.MemoryRAM, GlobalVariables.LogDebug)

        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException

        Try
            For Each folder As String In SystemOS.Paths.ListTempPath().Union(SystemOS.Paths.ListDomainTempPath())
                Dim watcher As New FileSystemWatcher(folder) With {.IncludeSubdirectories = True}
                AddHandler watcher.Created, AddressOf OnFileCreated
                AddHandler watcher.Changed, AddressOf OnWatchedFileChanged
                AddHandler watcher.Renamed, AddressOf OnFileRenamed
                AddHandler watcher.Error, AddressOf OnWatcherError
                watcher.EnableRaisingEvents = True
                _directoryWatchers(folder) = watcher
            Next
        Catch ex As Exception
            GlobalVariables.LogApp.Log(Logger.TipoMensaje.Warning, "Folder watch not set up: " & ex.Message, GlobalVariables.LogDebug)
        End Try
        GlobalVariables.LogApp.Log(Logger.TipoMensaje.Informacion, "Watching " & _directoryWatchers.Count & " folders", GlobalVariables.LogDebug)

        ' Under Mono a ManagementEventWatcher throws and its finalizer later ends the process.
        If Type.GetType("Mono.Runtime") Is Nothing Then
            Dim folder As String = GetConfigFolder()
            _processWatcher = New ManagementEventWatcher(New WqlEventQuery("__InstanceCreationEvent", New TimeSpan(0, 0, 10),
                "TargetInstance ISA 'CIM_DataFile' AND TargetInstance.Drive = '" & Path.GetPathRoot(folder).TrimEnd("\"c) & "' AND TargetInstance.Path = '" & folder.Substring(2).Replace("\", "\\") & "'"))
            AddHandler _processWatcher.EventArrived, AddressOf OnWmiEventArrived
            _processWatcher.Start()
            GlobalVariables.LogApp.Log(Logger.TipoMensaje.Informacion, "WMI watch started", GlobalVariables.LogDebug)
        End If

        ' Periods: 14.5 s as Service.LoadWatch.vb's comments give; the scan tick an hour, as it acts
        ' once in a given hour.
        _performanceTimer = NewTimer(14500, AddressOf OnPerformanceTimerElapsed, AddressOf CleanRecentTask, AddressOf CleanRecentNoExe)
        _taskTimer = NewTimer(5000, AddressOf DetectNewTask)
        _heartbeatTimer = NewTimer(5000, AddressOf OnFirstTimerElapsed)
        ' OnScanTimerElapsed stops, resets and restarts _scanTimer, so that timer is its own.
        _scanTimer = NewTimer(3600000, AddressOf OnScanTimerElapsed)
        _licenseTimer = NewTimer(3600000, AddressOf OnSecondTimerElapsed)
        GlobalVariables.LogApp.Log(Logger.TipoMensaje.Informacion, "Timers started", GlobalVariables.LogDebug)

        GlobalVariables.SetupCompleted = True
        GlobalVariables.LogApp.Log(Logger.TipoMensaje.Informacion, "OnStart: setup completed", GlobalVariables.LogDebug)
    End Sub

    Protected Overrides Sub OnStop()
        GlobalVariables.LogApp.Log(Logger.TipoMensaje.Informacion, "OnStop: stopping the watchers and timers", GlobalVariables.LogDebug)
        For Each watcher As FileSystemWatcher In _directoryWatchers.Values
            watcher.EnableRaisingEvents = False
            watcher.Dispose()
        Next
        _directoryWatchers.Clear()
        If _processWatcher IsNot Nothing Then
            _processWatcher.Stop()
            _processWatcher.Dispose()
        End If
        For Each timer As Timers.Timer In {_performanceTimer, _taskTimer, _heartbeatTimer, _scanTimer, _licenseTimer}
            If timer IsNot Nothing Then
                timer.Stop()
                timer.Dispose()
            End If
        Next
        GlobalVariables.LogApp.Log(Logger.TipoMensaje.Informacion, "OnStop: service stopped", GlobalVariables.LogDebug)
    End Sub

    Private Function NewTimer(interval As Double, ParamArray handlers As ElapsedEventHandler()) As Timers.Timer
        Dim timer As New Timers.Timer(interval)
        For Each handler As ElapsedEventHandler In handlers
            AddHandler timer.Elapsed, handler
        Next
        timer.Start()
        Return timer
    End Function

    Private Sub LoadSettingRules(rules As Dictionary(Of String, List(Of String)), filesetting As String)
        rules.Clear()
        For Each line As String In GetSettingFile(filesetting)
            Dim parts As String() = line.Split("|"c)
            rules(parts(0)) = If(parts.Length > 1, parts(1).Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToList(), New List(Of String))
        Next
    End Sub

    Sub StopTimer(ByVal timer As Timers.Timer)
        timer.Stop()
    End Sub

    Sub StartTimer(ByVal timer As Timers.Timer)
        timer.Start()
    End Sub

    ''' <summary>
    ''' Asks the service to stop, logging the reason.
    ''' </summary>
    Sub RequestStop(ByVal reason As String)
        GlobalVariables.LogApp.Log(Logger.TipoMensaje.Warning, "Stop requested: " & reason, True)
        Me.Stop()
    End Sub

    ''' <summary>
    ''' Starts ClamAV's service when it is not running; restart resets it even when it runs.
    ''' </summary>
    Sub RequestStart(ByVal restart As Boolean)
        ' Waits up to 60 s for the service.
        If restart Then CheckFaultScan(60) Else ActivateFlexClamProc(60)
    End Sub

    ''' <summary>
    ''' Logs, on each performance tick, that the service runs and its memory.
    ''' </summary>
    Sub MonitorService(ByVal svc As Service)
        GlobalVariables.LogApp.Log(Logger.TipoMensaje.Informacion, "Service " & svc.ServiceName & " running, memory " & CStr(Process.GetCurrentProcess().WorkingSet64 \ 1048576) & " MB", GlobalVariables.LogDebug)
    End Sub

    Sub StopService(ByVal svc As Service)
        GlobalVariables.LogApp.Log(Logger.TipoMensaje.Warning, "Stopping the service " & svc.ServiceName, True)
        svc.Stop()
    End Sub

    Private Sub _OnTimerUpdateClamAV()
        UpdateRunner.Invoke()
    End Sub

    ''' <summary>
    ''' Loads the configuration files, each list emptied first: OnStart calls it, and the WMI watch
    ''' again for a file created in the configuration folder (Name is CIM_DataFile's whole path, which
    ''' the drive and path are parts of).
    ''' </summary>
    Private Sub ScanFiles(ByVal name As String, ByVal drive As String, ByVal path As String)
        ' The settings files; a rule line is a path, then after "|"
        ' its extensions separated by ",".
        LoadSettingRules(_ignoredPathsByRoot, "ExcludeRules")
        LoadSettingRules(currentRules, "IncludeRules")
        excludedPaths.Clear()
        excludedPaths.AddRange(GetSettingFile("ExcludeNoExt"))
        _excludedFolders.Clear()
        _excludedFolders.AddRange(GetSettingFile("ExcludeFolders"))
        _excludedExtensions.Clear()
        _excludedExtensions.AddRange(GetSettingFile("ExcludeExtensions"))
        _includedExtensions.Clear()
        _includedExtensions.AddRange(GetSettingFile("IncludeExtensions"))
    End Sub

End Class
