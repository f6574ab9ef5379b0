' Runs one cycle of a periodic load watch each time the timer fires. A six-step phase counter in
' AppSettings picks the extra work a tick does: logging CPU and RAM, stopping the service once
' diagnostic mode has run long enough, turning diagnostic mode on from a marker file, or flushing
' daily stats. A normal tick also applies pending stop and start requests, calls MonitorService
' and ScanFiles, pauses the server through figure_out.PauseServer when CPU or RAM reads above 98,
' and rechecks the license when due. The phase, diagnostic mode, _diagnosticTicks and the pause
' flags carry state from one tick to the next.
Imports System.Timers
Imports Singletons

Partial Public Class Service
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' The signature fits the Elapsed event of System.Timers.Timer, so this runs once per timer
    ''' tick.
    ''' </summary>
    Private Sub OnPerformanceTimerElapsed(sender As Object, e As ElapsedEventArgs)

        LogManager(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, "Iniciando control de performance", GlobalVariables.LogDebug)

        'Incrementamos en uno cada medio minuto
        Dim dbgemsg As String = ""
        ' PerformancePhase cycles through 1, 2, 3, 4, 5, 0 across six ticks, because 6 is reset to 0.
        ' Every Select Case below keys on this phase.
        AppSettings.PerformancePhase += 1
        If AppSettings.PerformancePhase > 5 Then AppSettings.PerformancePhase = 0

        LogManager(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, "Segundos acumulados 14.5 secs: " & AppSettings.PerformancePhase, GlobalVariables.LogDebug)

        ' The phase is advanced before the Try, so a tick that throws still moves the cycle on.
        Try

            ' A pending stop is handled before a pending start, so if both flags are set, one tick
            ' stops and then starts. _stopRequested is cleared only after RequestStop returns, so
            ' if that call throws, the flag stays set and the stop is tried again next tick.
            If (_stopRequested) Then
                Me.RequestStop("Solicitud de parada pendiente tipo a")

                _stopRequested = False
            End If

            If (_startRequested) Then
                ' This flag is cleared before RequestStart runs, so a start that throws is not
                ' retried on later ticks.
                _startRequested = False

                dbgemsg = LogManager(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, "Solicitud de arranque pendiente", GlobalVariables.LogDebug)
                RequestStart(True)
                dbgemsg = LogManager(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, "Solicitud de arranque completada", GlobalVariables.LogDebug)
            End If

            ' dbgemsg holds either a stage tag such as this one or the last LogManager result, and
            ' the catch block logs it to show how far the tick got.
            dbgemsg = "@ T1"
            MonitorService(Me)

            dbgemsg = "@ T1b"
            Select Case (AppSettings.PerformancePhase)
                Case = 0
                    dbgemsg = LogManager(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, "MMTK Inicio", GlobalVariables.LogDebug)
                    cFunctions.Logger(GlobalVariables.ServerPerformance)
                    ' Only the first phase-0 log after isShowPerformance goes True uses the
                    ' multi-line layout. This method never clears the flag, so later logs use the
                    ' single-line form.
                    If GlobalVariables.isShowPerformance = False Then
                        GlobalVariables.isShowPerformance = True
                        LogManager(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, "SERVER PERFORMANCE:" & vbNewLine & "CPU: " & cFunctions.GetCPUPerformance(GlobalVariables.ServerPerformance) & " - RAM: " & Trim(cFunctions.GetRAMPerformance(GlobalVariables.ServerPerformance)) & ".", GlobalVariables.LogDebug)
                    Else
                        LogManager(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, "SERVER PERFORMANCE: CPU: " & cFunctions.GetCPUPerformance(GlobalVariables.ServerPerformance) & " - RAM: " & Trim(cFunctions.GetRAMPerformance(GlobalVariables.ServerPerformance)) & ".", GlobalVariables.LogDebug)
                    End If
                ' Phases 0 and 3 both log performance, so it is logged twice in each six-tick
                ' cycle.
                Case = 3 'A los 3 * 14.5 segundos.
                    dbgemsg = LogManager(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, "MMTK Inicio", GlobalVariables.LogDebug)
                    cFunctions.Logger(GlobalVariables.ServerPerformance)
                    LogManager(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, "SERVER PERFORMANCE: CPU: " & cFunctions.GetCPUPerformance(GlobalVariables.ServerPerformance) & " - RAM: " & Trim(cFunctions.GetRAMPerformance(GlobalVariables.ServerPerformance)) & ".", GlobalVariables.LogDebug)
                Case = 5 'Diag.
                    ' Whenever the marker file exists and is at most eight hours old, this resets
                    ' _diagnosticTicks to 480.
                    ' Diagnostic mode then adds one per tick, so reaching 1041 takes 561 ticks
                    ' without this reset.
                    If cCommon.FileExists("C:\Servidor\Diag.SVD") AndAlso Not cCommon.IsFileOlderThan("C:\Servidor\Diag.SVD", New TimeSpan(0, 8, 0, 0)) Then
                        _diagnosticTicks = 480
                        AppSettings.DiagnosticMode = 480
                    End If

                    ' While the marker stays fresh, the reset above returns _diagnosticTicks to
                    ' 480 on each phase-5 tick. The increment further down then raises it to at
                    ' most 486 before the next reset, so this branch needs the reset to stop
                    ' first.
                    If (_diagnosticTicks > 1040) Then
                        dbgemsg = LogManager(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, "Monitorización de Servidor finalizada.", "Traza: " & dbgemsg & " Se continua.", True)

                        StopService(Me)

                        cSender.CheckSendMail()

                        ' Leaving here skips file scanning, the load checks, the license check and
                        ' the closing log for this tick.
                        Exit Sub
                    End If
            End Select

            dbgemsg = "@ T2"
            ScanFiles()

            dbgemsg = "@ T3"
            ' Both readings are taken once and reused by the two checks below. The phase logging
            ' above took its own readings.
            Dim cpuPerformance As String = cFunctions.GetCPUPerformance(GlobalVariables.ServerPerformance)

            Dim ramPerformance As String = cFunctions.GetRAMPerformance(GlobalVariables.ServerPerformance)

            dbgemsg = "@ T4"
            ' CPU and RAM are tested separately, so a tick with both above 98 calls PauseServer(1)
            ' twice. The pause flag and the stopped timer last only while PauseServer runs, and
            ' both are restored before the next check.
            If cStrings.Between(cpuPerformance) > 98 Then
                GlobalVariables.isPausedByPerformance = True
                StopTimer(_performanceTimer)
                dbgemsg = LogManager(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, "Server PAUSE TRUE " & "Causa: CPU > 98%. " & cpuPerformance & ".", GlobalVariables.LogDebug)
                figure_out.PauseServer(1)

                GlobalVariables.isPausedByPerformance = False
                StartTimer(_performanceTimer)
                cFunctions.Logger(GlobalVariables.ServerPerformance)
            End If

            dbgemsg = "@ T5"
            If cStrings.Between(ramPerformance) > 98 Then
                GlobalVariables.isPausedByPerformance = True
                StopTimer(_performanceTimer)
                dbgemsg = LogManager(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, "Server PAUSE TRUE " & "Causa: RAM > 98%. " & ramPerformance & ".", GlobalVariables.LogDebug)
                figure_out.PauseServer(1)

                GlobalVariables.isPausedByPerformance = False
                StartTimer(_performanceTimer)
                cFunctions.Logger(GlobalVariables.ServerPerformance)
            End If

            dbgemsg = "@ T6"
            ' Phases 0 and 2 turn on diagnostic mode from a marker file at most eight hours old,
            ' the age at which the mode ends below. Phases 1 and 3 flush the daily stats.
            Select Case (AppSettings.PerformancePhase)
                Case = 0
                    If AppSettings.DiagnosticMode <> 480 Then
                        If cCommon.FileExists("C:\Servidor\Diag.SVD") AndAlso Not cCommon.IsFileOlderThan("C:\Servidor\Diag.SVD", New TimeSpan(0, 8, 0, 0)) Then
                            AppSettings.DiagnosticMode = 480
                        End If
                    End If
                Case = 1
                    ScanStatsWriter.FlushDailyStats()
                Case = 2
                    If AppSettings.DiagnosticMode <> 480 Then
                        If cCommon.FileExists("C:\Servidor\Diag.SVD") AndAlso Not cCommon.IsFileOlderThan("C:\Servidor\Diag.SVD", New TimeSpan(0, 8, 0, 0)) Then
                            AppSettings.DiagnosticMode = 480
                        End If
                    End If
                Case = 3
                    ScanStatsWriter.FlushDailyStats()
                Case = 4

                Case = 5

            End Select

            ' The tick that finds the marker stale is still counted, because the increment runs
            ' before the age check. Setting DiagnosticMode to 0 leaves _diagnosticTicks unchanged.
            If AppSettings.DiagnosticMode = 480 Then
                _diagnosticTicks += 1
                dbgemsg = LogManager(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, "Modo de diagnóstico activo.", GlobalVariables.LogDebug)
                If cCommon.IsFileOlderThan("C:\Servidor\Diag.SVD", New TimeSpan(0, 8, 0, 0)) Then
                    AppSettings.DiagnosticMode = 0
                End If
            End If

            ' Date.Compare returns less than zero when the recheck time is earlier than Now, so an
            ' overdue recheck or a license that was never loaded triggers CheckPleskLicense on any
            ' phase.
            If Not GlobalVariables.isLoadLicense OrElse Date.Compare(GlobalVariables.PleskModuleLicenseReCheck, Now) < 0 Then
                CheckPleskLicense(True)
            End If

        Catch ex As Exception
            ' Any stage that throws ends up here. The error is logged with the trace marker and
            ' not rethrown, so the closing log line below still runs.
            LogManager(GlobalVariables.LogApp, Logger.TipoMensaje.Error, "Ejecución de Servicio de Control con errores. " & vbNewLine & vbNewLine &
                       "---------------------------------------------" & vbNewLine & "MENSAJE DE PROGRAMACIÓN: " & vbNewLine &
                       "---------------------------------------------" & vbNewLine & cStrings.ConstructErrorMessage(ex),
                       "Traza: " & dbgemsg, True)

        End Try

        ' Reached after a normal tick or a caught error, but not after the early exit in phase 5.
        LogManager(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, "Finalizando control de prestaciones.", GlobalVariables.LogDebug)
    End Sub

End Class
