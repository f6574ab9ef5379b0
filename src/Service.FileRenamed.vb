' Handles a file rename event and decides whether the renamed file should be queued for scanning.
' OnFileRenamed runs a chain of early-return filters: first settings and setup state, then
' excluded folders, diagnostic or paused modes, the application's own directory and recent tasks,
' and last the old and new extensions. Deferred paths are remembered in _fileList so repeated
' events log only once. Skipped files only update scan statistics, while accepted ones are logged
' with WriteScan and passed to AddFileToScan. step_progress is updated as the filters advance, so
' the exception log records the stage that failed.
Imports System.IO
Imports System.ServiceProcess
Imports Singletons

Partial Public Class Service
    Inherits ServiceBase

    ''' <summary>
    ''' The signature matches a RenamedEventHandler delegate; e is the sender and is not used, and
    ''' only f's FullPath and OldFullPath are read.
    ''' </summary>
    Private Sub OnFileRenamed(ByVal e As Object, ByVal f As RenamedEventArgs)
        ' step_progress never affects control flow; it only fills one detail slot in the Catch
        ' block, so each reassignment below marks how far the handler got.
        Dim step_progress As String = StringTable.GetString(21129)
        Dim directorioOperacion As String
        Dim nombreArchivo As String
        Dim extAnterior As String
        Dim extFile As String

        Try
            ' Nothing is processed unless verbose logging is on and setup has completed.
            If Not AppSettings.IsVerboseLogging OrElse Not GlobalVariables.SetupCompleted Then Return

            ' Each InStr test in this method takes its start position, compare method and
            ' threshold from ResourceBlob, so whether it matches depends on those stored values.
            If InStr(ResourceBlob.ReadInt32(11036), f.FullPath, StringTable.GetString(20388), CType(ResourceBlob.ReadInt32(11040), CompareMethod)) > ResourceBlob.ReadInt32(11044) Then Return

            ' Directory and name are lowercased so they line up with the lowercased folder entries
            ' and name comparisons below, whatever case the event reports.
            directorioOperacion = LCase(Path.GetDirectoryName(f.FullPath))
            nombreArchivo = LCase(Path.GetFileName(f.FullPath))

            step_progress = StringTable.GetString(21182)

            ' The first matching excluded folder ends the handler; the debug line is skipped only
            ' when the file name equals one name built from StringTable.
            For Each rutaLista As String In _excludedFolders
                If InStr(ResourceBlob.ReadInt32(11048), directorioOperacion, LCase(rutaLista), CType(ResourceBlob.ReadInt32(11052), CompareMethod)) > ResourceBlob.ReadInt32(11056) Then
                    If AppSettings.DebugEnabled Then
                        If String.Compare(nombreArchivo, String.Concat(LCase(StringTable.GetString(18569).Replace(ChrW(ResourceBlob.ReadInt32(11060)), String.Empty)), StringTable.GetString(15026)), ResourceBlob.ReadInt32(11064) <> 0) <> 0 Then
                            AppSettings.Log.Debug(StringTable.GetString(21211), String.Concat(rutaLista, StringTable.GetString(21256), f.FullPath), Nothing)
                        End If
                    End If
                    Return
                End If
            Next

            If AppSettings.DebugEnabled Then
                ' This uses the same name test as the folder loop, with the ignore-case flag of
                ' String.Compare read from ResourceBlob.
                If String.Compare(nombreArchivo, String.Concat(LCase(StringTable.GetString(18569).Replace(ChrW(ResourceBlob.ReadInt32(11068)), String.Empty)), StringTable.GetString(15026)), ResourceBlob.ReadInt32(11072) <> 0) <> 0 Then
                    AppSettings.Log.Debug(StringTable.GetString(21265), f.FullPath, Nothing)
                End If
            End If

            step_progress = StringTable.GetString(20638)

            ' _fileList keeps each deferred path once, so a path renamed repeatedly in diagnostic
            ' mode produces a single WriteScan entry.
            If AppSettings.DiagnosticMode > ResourceBlob.ReadInt32(11076) Then
                If Not _fileList.Contains(f.FullPath) Then
                    WriteScan(StringTable.GetString(20659), f.FullPath, Nothing)
                    _fileList.Add(f.FullPath)
                End If
                Return
            End If

            ' While paused for performance, the path is deferred the same way instead of being
            ' queued.
            If GlobalVariables.isPausedByPerformance Then
                If Not _fileList.Contains(f.FullPath) Then
                    WriteScan(StringTable.GetString(21280), f.FullPath, Nothing)
                    _fileList.Add(f.FullPath)
                End If
                Return
            End If

            If InStr(ResourceBlob.ReadInt32(11080), directorioOperacion, LCase(My.Application.Info.DirectoryPath), CType(ResourceBlob.ReadInt32(11084), CompareMethod)) > ResourceBlob.ReadInt32(11088) Then Return

            step_progress = StringTable.GetString(20815)

            ' A path present as a key in RecentTaskList is deferred the same way.
            If GlobalVariables.RecentTaskList.ContainsKey(f.FullPath) Then
                If Not _fileList.Contains(f.FullPath) Then
                    WriteScan(StringTable.GetString(21357), f.FullPath, Nothing)
                    _fileList.Add(f.FullPath)
                End If
                Return
            End If

            step_progress = StringTable.GetString(20877)
            ' Every event reaching this point is counted here, whether or not it is queued later.
            ScanStatsWriter.UpdateScanStats(StringTable.GetString(20898))

            ' A directory matching either of two stored strings is queued at once, bypassing every
            ' extension rule below.
            If InStr(ResourceBlob.ReadInt32(11092), directorioOperacion, StringTable.GetString(21420), CType(ResourceBlob.ReadInt32(11096), CompareMethod)) > ResourceBlob.ReadInt32(11100) OrElse InStr(ResourceBlob.ReadInt32(11104), directorioOperacion, StringTable.GetString(21443), CType(ResourceBlob.ReadInt32(11108), CompareMethod)) > ResourceBlob.ReadInt32(11112) Then
                WriteScan(StringTable.GetString(21466), String.Concat(f.OldFullPath, StringTable.GetString(21493), f.FullPath), Nothing)
                AddFileToScan(f.FullPath)
                Return
            End If

            step_progress = StringTable.GetString(21500)
            ' Both extensions are lowercased, so a case-only rename such as report.TXT to
            ' report.txt gives .txt twice.
            extAnterior = LCase(Path.GetExtension(f.OldFullPath))
            step_progress = StringTable.GetString(21513)
            extFile = LCase(Path.GetExtension(f.FullPath))

            ' A rename between two extensionless names is never scanned.
            If String.IsNullOrEmpty(extAnterior) Then
                If String.IsNullOrEmpty(extFile) Then
                    ScanStatsWriter.UpdateScanStats(StringTable.GetString(15242))
                    Return
                End If
            End If

            If String.IsNullOrEmpty(extAnterior) Then
                ' For a file that gains an extension, the size read at the old path is compared
                ' with a ResourceBlob limit; only below it does an excluded new extension cause a
                ' skip.
                If SystemOS.File.Size(f.OldFullPath) < ResourceBlob.ReadInt32(11116) Then
                    If _excludedExtensions.Contains(extFile) Then
                        ScanStatsWriter.UpdateScanStats(StringTable.GetString(15242))
                        Return
                    End If
                End If
            End If

            ' When the new extension equals one StringTable value, a file that passes
            ' VericateWindowsFile is skipped.
            If String.Compare(extFile, StringTable.GetString(18551), ResourceBlob.ReadInt32(11120) <> 0) = 0 Then
                If SystemOS.File.VericateWindowsFile(f.FullPath) Then
                    ScanStatsWriter.UpdateScanStats(StringTable.GetString(15242))
                    Return
                End If
            End If

            ' Reached only when the earlier String.IsNullOrEmpty checks did not return. Here a new
            ' extension that is in _includedExtensions, or not in _excludedExtensions, is sent to scan.
            If String.IsNullOrEmpty(extAnterior) Then
                If _includedExtensions.Contains(extFile) OrElse Not _excludedExtensions.Contains(extFile) Then
                    WriteScan(StringTable.GetString(21466), String.Concat(f.OldFullPath, StringTable.GetString(21493), f.FullPath), Nothing)
                    AddFileToScan(f.FullPath)
                    Return
                End If
            End If

            ' Dropping the extension goes further only when the old extension was in
            ' _includedExtensions.
            If String.IsNullOrEmpty(extFile) Then
                If Not _includedExtensions.Contains(extAnterior) Then
                    ScanStatsWriter.UpdateScanStats(StringTable.GetString(15242))
                    Return
                End If
            End If

            step_progress = StringTable.GetString(20909)

            ' A new extension listed in _includedExtensions always triggers a scan from here on.
            If _includedExtensions.Contains(extFile) Then
                WriteScan(StringTable.GetString(21466), String.Concat(f.OldFullPath, StringTable.GetString(21493), f.FullPath), Nothing)
                AddFileToScan(f.FullPath)
                Return
            End If

            ' `AndAlso` binds tighter than `OrElse`. This reads as "String.Compare returns 0,
            ' or both extensions are in _excludedExtensions".
            If String.Compare(extAnterior, extFile, ResourceBlob.ReadInt32(11124) <> 0) = 0 OrElse _excludedExtensions.Contains(extAnterior) AndAlso _excludedExtensions.Contains(extFile) Then
                ScanStatsWriter.UpdateScanStats(StringTable.GetString(15242))
                Return
            End If

            step_progress = StringTable.GetString(21526)

            ' `And` does not short-circuit, so isPathExclude runs for both paths even when
            ' the first call returns False.
            If isPathExclude(f.OldFullPath) And isPathExclude(f.FullPath) Then
                ScanStatsWriter.UpdateScanStats(StringTable.GetString(15242))
                Return
            End If

            ' A rename that passes every filter, such as one between two different non-excluded
            ' extensions, is logged with a StringTable label different from the earlier queueing
            ' paths and then queued.
            WriteScan(StringTable.GetString(21553), String.Concat(f.OldFullPath, StringTable.GetString(21493), f.FullPath), Nothing)
            AddFileToScan(f.FullPath)

        Catch ex As Exception
            ' The exception is logged and not rethrown, so it does not propagate out of the
            ' handler.
            Dim logApp As Logger = GlobalVariables.LogApp
            Dim tipo As Integer = ResourceBlob.ReadInt32(11128)
            Dim mensaje As String = String.Concat(StringTable.GetString(21566), Logger.GetMessage(ex))
            ' The array size and each slot index come from ResourceBlob; the slots hold two fixed
            ' strings, the stack trace and step_progress.
            Dim detalles(ResourceBlob.ReadInt32(11132) - 1) As String
            detalles(ResourceBlob.ReadInt32(11136)) = StringTable.GetString(17337)
            detalles(ResourceBlob.ReadInt32(11140)) = StringTable.GetString(21613)
            detalles(ResourceBlob.ReadInt32(11144)) = Convert.ToString(ex.StackTrace)
            detalles(ResourceBlob.ReadInt32(11148)) = step_progress
            ' The message type and the final Boolean argument are also read from ResourceBlob
            ' before Reg is called.
            logApp.Reg(CType(tipo, Logger.TipoMensaje), mensaje, detalles.ToList(), ResourceBlob.ReadInt32(11152) <> 0)
        End Try

    End Sub

End Class
