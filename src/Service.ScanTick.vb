' Runs the service's periodic work: a timer tick does housekeeping, and a file pass moves queued
' paths from _fileList to the scanner. The tick checks clamfscan, cleans recent tasks and flushes
' hourly stats. On the daily cycle marked by GlobalVariables.is24horas it also rebuilds the temp
' folder, rechecks the license and runs the updater. ScanFiles reads
' GlobalVariables.isPausedByPerformance, which the tick assigns around CheckClamFscan and around
' the service reset. Both methods record a step label in currentStep and send it to LogApp.Reg in
' their Catch blocks.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading
Imports System.Timers
Imports System.Xml.Serialization
Imports Singletons
Partial Public Class Service
    Inherits System.ServiceProcess.ServiceBase
#Region "Cola Correo"
#End Region
#Region "FileScanner"
    ''' <summary>
    ''' Works through _fileList from a computed start index with a computed step. Any exception ends
    ''' the whole pass, and the last step label held in currentStep goes into the error log.
    ''' </summary>
    Private Sub ScanFiles()
        ' This check sits before the Try, so a paused pass returns without touching _fileList and
        ' without writing any log entry.
        If GlobalVariables.isPausedByPerformance Then Exit Sub
        ' currentStep always holds a label for the current step so the catch block can report where the
        ' pass failed. Each step overwrites it before running.
        Dim currentStep As String = StringTable.GetString(23078)
        Try
            ' These early exits are inside the Try but raise no exception, so they end the pass
            ' silently.
            If Not AppSettings.IsVerboseLogging Then Exit Sub
            If AppSettings.DiagnosticMode > ResourceBlob.ReadInt32(11848) Then Exit Sub
            ' maxFiles starts from a stored value, grows at each queued file and is compared with
            ' a stored limit after each unblocked item.
            Dim maxFiles As Integer = ResourceBlob.ReadInt32(11852)
            ' VB evaluates the For start, limit and step once at loop entry, so removing items
            ' inside the loop does not change the bounds.
            For index As Long = _fileList.Count - ResourceBlob.ReadInt32(11856) To ResourceBlob.ReadInt32(11876) Step ResourceBlob.ReadInt32(11872)
                currentStep = String.Concat(StringTable.GetString(23107), CStr(index))
                ' ElementAt throws when index is outside the list, and CInt throws when index is
                ' outside Int32. Either exception ends the pass, and the log shows the index label
                ' set just above.
                Dim filePath As String = _fileList.ElementAt(CInt(index))
                currentStep = String.Concat(StringTable.GetString(23176), filePath)
                ' The result is kept so that the same value drives both the skip test and the
                ' branch on isBlocked below.
                Dim isBlocked As Boolean = SystemOS.File.IsBlocked(filePath)
                currentStep = String.Concat(StringTable.GetString(23176), CStr(isBlocked))
                ' An item stays in the list only when it is unblocked, exists on disk and is a key
                ' in RecentTaskList. For example, an existing unblocked file missing from
                ' RecentTaskList falls through and is queued. A blocked file is removed but
                ' neither queued nor logged.
                If Not isBlocked AndAlso File.Exists(filePath) AndAlso GlobalVariables.RecentTaskList.ContainsKey(filePath) Then
                    Continue For
                End If
                currentStep = String.Concat(StringTable.GetString(23223), CStr(index))
                ' Removal happens before queueing, so if AddFileToScan throws, the item is already
                ' out of _fileList.
                _fileList.RemoveAt(CInt(index))
                currentStep = StringTable.GetString(23272)
                If Not isBlocked Then
                    currentStep = StringTable.GetString(23309)
                    ' Existence is tested again because an item can reach this point either with
                    ' the file present but missing from RecentTaskList, or with the file gone.
                    If File.Exists(filePath) Then
                        ' maxFiles grows only for items that were not sent and still exist.
                        ' The limit check below runs only for unsent items.
                        maxFiles += ResourceBlob.ReadInt32(11860)
                        AddFileToScan(filePath)
                        WriteScan(StringTable.GetString(23348), Path.GetDirectoryName(filePath), Nothing)
                        ' The sleep runs once per queued file and blocks the thread running the
                        ' pass.
                        Threading.Thread.Sleep(ResourceBlob.ReadInt32(11864))
                    Else
                        ' A missing unblocked file is dropped from the list and logged by
                        ' directory, and maxFiles stays unchanged.
                        WriteScan(StringTable.GetString(23379), Path.GetDirectoryName(filePath), Nothing)
                    End If
                    ' The limit is checked only for unblocked items, so a run of blocked items
                    ' never ends the loop early.
                    If maxFiles > ResourceBlob.ReadInt32(11868) Then
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            Dim errorTitle As String = String.Concat(StringTable.GetString(23410), Logger.GetMessage(ex))
            ' The array size is read from a stored value, and the three indices assigned below
            ' must fall inside it, or the Catch itself throws.
            Dim logParts(ResourceBlob.ReadInt32(11884) - 1) As String
            logParts(ResourceBlob.ReadInt32(11888)) = StringTable.GetString(17337)
            logParts(ResourceBlob.ReadInt32(11892)) = StringTable.GetString(23457)
            logParts(ResourceBlob.ReadInt32(11896)) = currentStep
            GlobalVariables.LogApp.Reg(CType(ResourceBlob.ReadInt32(11880), Logger.TipoMensaje), errorTitle, logParts.ToList(), ResourceBlob.ReadInt32(11900) <> 0)
        End Try
    End Sub
#End Region
#Region "Timer"
    ''' <summary>
    ''' Runs one timer tick. Every step updates currentStep first, so a failure is logged with the step it
    ''' happened in. The closing log line runs whether or not the tick failed.
    ''' </summary>
    Private Sub OnScanTimerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' The Catch also logs this same label next to currentStep, so an entry shows both the
        ' tick's starting label and the step where it failed.
        Dim currentStep As String = StringTable.GetString(23478)
        ' RetryDelay moves before the Try, so even a failing tick advances it. Above the stored
        ' cap, it wraps to a stored value.
        AppSettings.RetryDelay = AppSettings.RetryDelay + ResourceBlob.ReadInt32(11904)
        If AppSettings.RetryDelay > ResourceBlob.ReadInt32(11908) Then AppSettings.RetryDelay = ResourceBlob.ReadInt32(11912)
        GlobalVariables.LogApp.Reg(CType(ResourceBlob.ReadInt32(11916), Logger.TipoMensaje), StringTable.GetString(23497), GlobalVariables.LogDebug)
        Try
            GlobalVariables.isPausedByPerformance = ResourceBlob.ReadInt32(11920) <> 0
            currentStep = StringTable.GetString(23548)
            CheckClamFscan(AppSettings.ClamBinPath, AppSettings.DebugEnabled)
            currentStep = StringTable.GetString(23577)
            CleanRecentTask()
            ' If CheckClamFscan or CleanRecentTask throws, this line is skipped, and the flag
            ' keeps the value set before them until a later tick.
            GlobalVariables.isPausedByPerformance = ResourceBlob.ReadInt32(11924) <> 0
            If GlobalVariables.is24horas Then
                currentStep = StringTable.GetString(23610)
                ' Failures are caught inside the loop, so a failed attempt does not end the
                ' tick: it is logged and leaves the loop, and the folder is emptied on a later day.
                Do While Directory.Exists(AppSettings.ClamTempPath)
                    Try
                        ' The recursive flag comes from a stored value.
                        Directory.Delete(AppSettings.ClamTempPath, ResourceBlob.ReadInt32(11928) <> 0)
                    Catch ex As Exception
                        currentStep = String.Concat(StringTable.GetString(23649), Logger.GetMessage(ex))
                        GlobalVariables.LogApp.Log(Logger.TipoMensaje.Error, currentStep, GlobalVariables.LogDebug)
                        Threading.Thread.Sleep(ResourceBlob.ReadInt32(11932))
                        Exit Do
                    End Try
                Loop
                currentStep = StringTable.GetString(23688)
                ' CreateDirectory also succeeds when the folder still exists, so this step runs
                ' even after a failed delete.
                Directory.CreateDirectory(AppSettings.ClamTempPath)
                currentStep = StringTable.GetString(23741)
                ' PleskModuleLicense is read right after CheckLicense, so the branch follows this
                ' tick's license check.
                CheckLicense()
                If GlobalVariables.PleskModuleLicense Then
                    currentStep = StringTable.GetString(23772)
                    ' The executable path is the base directory plus the assembly name plus a
                    ' stored suffix, and a stored argument is passed. The sleep after it delays
                    ' the rest of the tick.
                    SystemOS.CallExeAndFastExit(String.Concat(AppDomain.CurrentDomain.BaseDirectory, My.Application.Info.AssemblyName, StringTable.GetString(18551)), StringTable.GetString(23809))
                    Threading.Thread.Sleep(ResourceBlob.ReadInt32(11936))
                End If
            End If
            currentStep = StringTable.GetString(23834)
            ' Stats flushing and clearing DenyScan run on every tick, not only on the daily cycle.
            ScanStatsWriter.FlushHourlyStats()
            GlobalVariables.DenyScan.Clear()
            currentStep = StringTable.GetString(23881)
            ActualizaTiempos(StringTable.GetString(23926))
            ' The timer is stopped before Interval changes and started after, so the next Elapsed
            ' is timed from now. Interval is a stored base times the new _retryAttempts: a base of
            ' 1000 with 3 attempts gives 3000 ms.
            If _retryAttempts < ResourceBlob.ReadInt32(11940) Then
                currentStep = StringTable.GetString(23937)
                _scanTimer.Stop()
                _retryAttempts = ResourceBlob.ReadInt32(11944)
                _scanTimer.Interval = ResourceBlob.ReadInt32(11948) * _retryAttempts
                _scanTimer.Start()
            End If
            If Not GlobalVariables.is24horas Then
                ' Hour uses local time. ClamDays grows on every tick that falls in the matching
                ' hour, not just once per day.
                If Hour(DateTime.Now) = ResourceBlob.ReadInt32(11952) Then
                    currentStep = StringTable.GetString(23968)
                    _startRequested = ResourceBlob.ReadInt32(11956) <> 0
                    GlobalVariables.ClamDays = GlobalVariables.ClamDays + ResourceBlob.ReadInt32(11960)
                End If
            End If
            If GlobalVariables.ClamDays > ResourceBlob.ReadInt32(11964) Then
                currentStep = StringTable.GetString(23993)
                GlobalVariables.isPausedByPerformance = ResourceBlob.ReadInt32(11968) <> 0
                ' The TimeSpan is built as days, hours, minutes and seconds. ClamDays resets only
                ' when Reset returns True, so a failed reset is tried again on the next tick.
                If SystemOS.Services.Reset(StringTable.GetString(9412), New TimeSpan(ResourceBlob.ReadInt32(11972), ResourceBlob.ReadInt32(11976), ResourceBlob.ReadInt32(11980), ResourceBlob.ReadInt32(11984))) Then
                    GlobalVariables.ClamDays = ResourceBlob.ReadInt32(11988)
                End If
                GlobalVariables.isPausedByPerformance = ResourceBlob.ReadInt32(11992) <> 0
            End If
            If GlobalVariables.is24horas Then
                currentStep = StringTable.GetString(24016)
                GlobalVariables.is24horas = ResourceBlob.ReadInt32(11996) <> 0
                ' currentStep takes the string that Reg returns, so a later failure is reported
                ' against that log text.
                currentStep = GlobalVariables.LogApp.Reg(CType(ResourceBlob.ReadInt32(12000), Logger.TipoMensaje), StringTable.GetString(24035), GlobalVariables.LogDebug)
                UpdateRunner.Invoke()
                GlobalVariables.LogApp.Reg(CType(ResourceBlob.ReadInt32(12004), Logger.TipoMensaje), StringTable.GetString(24096), GlobalVariables.LogDebug)
                currentStep = GlobalVariables.LogApp.Reg(CType(ResourceBlob.ReadInt32(12008), Logger.TipoMensaje), StringTable.GetString(24155), GlobalVariables.LogDebug)
                ' A stopped service produces only a debug entry. No start is attempted here.
                If Not SystemOS.Services.IsRunning(StringTable.GetString(24178)) Then
                    currentStep = StringTable.GetString(24197)
                    GlobalVariables.LogApp.Debug(StringTable.GetString(24228), currentStep, Nothing)
                End If
                GlobalVariables.LogApp.Reg(CType(ResourceBlob.ReadInt32(12012), Logger.TipoMensaje), StringTable.GetString(24235), GlobalVariables.LogDebug)
            End If
            ' This test reads is24horas after the daily branch may have rewritten it in this same
            ' tick.
            If Not GlobalVariables.is24horas Then
                If Hour(DateTime.Now) = ResourceBlob.ReadInt32(12016) Then
                    GlobalVariables.is24horas = ResourceBlob.ReadInt32(12020) <> 0
                End If
            End If
            Select Case AppSettings.RetryDelay
                Case Is <= ResourceBlob.ReadInt32(12024)
                    Select Case AppSettings.RetryDelay
                        Case ResourceBlob.ReadInt32(12028) To ResourceBlob.ReadInt32(12028) + 6
                        Case ResourceBlob.ReadInt32(12032)
                    End Select
                Case ResourceBlob.ReadInt32(12036)
                Case Else
                    Select Case AppSettings.RetryDelay
                        Case ResourceBlob.ReadInt32(12040)
                    End Select
            End Select
            If Not GlobalVariables.is24horas Then
                ' DateAndTime.Timer counts seconds since local midnight. A stored offset is
                ' subtracted and the result compared with a stored double, and the updater runs
                ' only outside the daily branch.
                If DateAndTime.Timer - ResourceBlob.ReadInt32(12044) > ResourceBlob.ReadDouble(12048) Then
                    currentStep = StringTable.GetString(24294)
                    GlobalVariables.LogApp.Reg(CType(ResourceBlob.ReadInt32(12056), Logger.TipoMensaje), String.Concat(StringTable.GetString(24311), Convert.ToString(AppSettings.RetryDelay), StringTable.GetString(24366)), GlobalVariables.LogDebug)
                    UpdateRunner.Invoke()
                    GlobalVariables.LogApp.Reg(CType(ResourceBlob.ReadInt32(12060), Logger.TipoMensaje), String.Concat(StringTable.GetString(24371), Convert.ToString(AppSettings.RetryDelay), StringTable.GetString(24366)), GlobalVariables.LogDebug)
                End If
            End If
        Catch ex As Exception
            Dim errorTitle As String = String.Concat(StringTable.GetString(24426), Logger.GetMessage(ex))
            Dim logParts(ResourceBlob.ReadInt32(12068) - 1) As String
            logParts(ResourceBlob.ReadInt32(12072)) = StringTable.GetString(17337)
            logParts(ResourceBlob.ReadInt32(12076)) = StringTable.GetString(23478)
            logParts(ResourceBlob.ReadInt32(12080)) = currentStep
            ' The severity and the final Boolean argument both come from stored values.
            GlobalVariables.LogApp.Reg(CType(ResourceBlob.ReadInt32(12064), Logger.TipoMensaje), errorTitle, logParts.ToList(), ResourceBlob.ReadInt32(12084) <> 0)
        End Try
        ' The closing entry sits after the Try, so it runs after a caught failure as well.
        GlobalVariables.LogApp.Reg(CType(ResourceBlob.ReadInt32(12088), Logger.TipoMensaje), StringTable.GetString(24471), GlobalVariables.LogDebug)
    End Sub
#End Region
End Class
