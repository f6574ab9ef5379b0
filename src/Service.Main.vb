' Starts the Windows service: when debug logging is on, Main logs the diagnostic mode and the
' command-line arguments, then builds the services array, places a Service built from args in it
' and passes it to ServiceBase.Run. The two timer handlers forward elapsed events to
' ProcessScanTasks and _OnTimerUpdateClamAV.
Imports Singletons

Partial Public Class Service
    Inherits System.ServiceProcess.ServiceBase

    <System.Diagnostics.DebuggerNonUserCode()>
    <MTAThread()>
    Public Shared Sub Main(ByVal args As String())
        If AppSettings.DebugEnabled OrElse GlobalVariables.LogDebug Then
            Logger.Debug(AppSettings.Log, StringTable.GetString(17337), StringTable.GetString(26715) & AppSettings.DiagnosticMode, Nothing)
        End If

        If AppSettings.DebugEnabled OrElse GlobalVariables.LogDebug Then
            Logger.Debug(AppSettings.Log, StringTable.GetString(17337), StringTable.GetString(29806) & String.Join(ChrW(ResourceBlob.ReadInt32(14628)), args), Nothing)
        End If

        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ' The array length and the slot index both come from ResourceBlob values, so the index
        ' must fall inside the allocated bounds or this assignment throws
        ' IndexOutOfRangeException.
        ServicesToRun = New System.ServiceProcess.ServiceBase(ResourceBlob.ReadInt32(14632) - 1) {}
        ServicesToRun(ResourceBlob.ReadInt32(14636)) = New Service(args)
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.CanHandlePowerEvent = False
        Me.CanShutdown = False
        Me.ServiceName = StringTable.GetString(15691)
    End Sub

    Private Sub OnFirstTimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Me.ProcessScanTasks()

    End Sub

    Private Sub OnSecondTimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Me._OnTimerUpdateClamAV()

    End Sub

End Class
