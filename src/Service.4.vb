Imports System.IO
Imports System.ServiceProcess
Imports Singletons

Partial Public Class Service
    Inherits ServiceBase

    Private Sub OnFileRenamed(ByVal e As Object, ByVal f As RenamedEventArgs)
        ' The phase label starts set so that an exception before the first step still logs a
        ' phase.
        Dim step_progress As String = StringTable.GetString(21129)
        Dim directorioOperacion As String
        Dim nombreArchivo As String
        Dim extAnterior As String
        Dim extFile As String

        Try
            ' Renames are dropped entirely unless verbose logging is on and setup has
            ' finished.
            If Not AppSettings.IsVerboseLogging OrElse Not GlobalVariables.SetupCompleted Then Return

            If SingletonHolder001.Invoke(ResourceBlob.ReadInt32(11036), EventArgsReader.Execute(f), StringTable.GetString(20388), CType(ResourceBlob.ReadInt32(11040), CompareMethod)) > ResourceBlob.ReadInt32(11044) Then Return

            directorioOperacion = InstanceHolder124.Execute(SingletonHolder002.Invoke(EventArgsReader.Execute(f)))
            nombreArchivo = InstanceHolder124.Execute(MarkerType007.Invoke(EventArgsReader.Execute(f)))

            step_progress = StringTable.GetString(21182)

            ' The first matching entry ends handling. The debug log is optional, but the
            ' Return runs either way.
            For Each rutaLista As String In _changedFiles
                If SingletonHolder001.Invoke(ResourceBlob.ReadInt32(11048), directorioOperacion, InstanceHolder124.Execute(rutaLista), CType(ResourceBlob.ReadInt32(11052), CompareMethod)) > ResourceBlob.ReadInt32(11056) Then
                    If AppSettings.DebugEnabled Then
                        If MarkerType117.Invoke(nombreArchivo, SingletonHolder021.Invoke(InstanceHolder124.Execute(StringReplacer.Invoke(StringTable.GetString(18569), CharConverter.Invoke(ResourceBlob.ReadInt32(11060)), String.Empty)), StringTable.GetString(15026)), ResourceBlob.ReadInt32(11064) <> 0) <> 0 Then
                            SharedHolder044.Execute(AppSettings.Log, StringTable.GetString(21211), MarkerType005.Invoke(rutaLista, StringTable.GetString(21256), EventArgsReader.Execute(f)), Nothing)
                        End If
                    End If
                    Return
                End If
            Next

            If AppSettings.DebugEnabled Then
                If MarkerType117.Invoke(nombreArchivo, SingletonHolder021.Invoke(InstanceHolder124.Execute(StringReplacer.Invoke(StringTable.GetString(18569), CharConverter.Invoke(ResourceBlob.ReadInt32(11068)), String.Empty)), StringTable.GetString(15026)), ResourceBlob.ReadInt32(11072) <> 0) <> 0 Then
                    SharedHolder044.Execute(AppSettings.Log, StringTable.GetString(21265), EventArgsReader.Execute(f), Nothing)
                End If
            End If

            step_progress = StringTable.GetString(20638)

            ' The port and pause checks come before the directory and task checks, so while
            ' either holds, every rename reaching here is queued rather than scanned.
            If AppSettings.PortNumber > ResourceBlob.ReadInt32(11076) Then
                ' A path already in _fileList is not queued again, so repeated renames of one
                ' file queue it once. The branch returns whether or not it added anything.
                If Not ListContains.Execute(_fileList, EventArgsReader.Execute(f)) Then
                    InstanceHolder022.Invoke(Me, StringTable.GetString(20659), EventArgsReader.Execute(f), Nothing)
                    SharedHolder99.Execute(_fileList, EventArgsReader.Execute(f))
                End If
                Return
            End If

            If GlobalVariables.isPausedByPerformance Then
                If Not ListContains.Execute(_fileList, EventArgsReader.Execute(f)) Then
                    InstanceHolder022.Invoke(Me, StringTable.GetString(21280), EventArgsReader.Execute(f), Nothing)
                    SharedHolder99.Execute(_fileList, EventArgsReader.Execute(f))
                End If
                Return
            End If

            ' Renames under the running assembly's location are dropped before any task or
            ' scan logic runs.
            If SingletonHolder001.Invoke(ResourceBlob.ReadInt32(11080), directorioOperacion, InstanceHolder124.Execute(StringConverter.Execute(LocationReader.Execute(InstanceHolder0122.Execute(AppAssembly.Value)))), CType(ResourceBlob.ReadInt32(11084), CompareMethod)) > ResourceBlob.ReadInt32(11088) Then Return

            step_progress = StringTable.GetString(20815)

            ' Paths found in GlobalVariables.RecentTaskList are queued in the same way rather
            ' than scanned again.
            If InstanceHolder1262.Execute(GlobalVariables.RecentTaskList, EventArgsReader.Execute(f)) Then
                If Not ListContains.Execute(_fileList, EventArgsReader.Execute(f)) Then
                    InstanceHolder022.Invoke(Me, StringTable.GetString(21357), EventArgsReader.Execute(f), Nothing)
                    SharedHolder99.Execute(_fileList, EventArgsReader.Execute(f))
                End If
                Return
            End If

            step_progress = StringTable.GetString(20877)
            ' Stats are updated before any extension check, so every rename reaching this
            ' point is counted, including those ignored below.
            ScanStatsWriter.UpdateScanStats(StringTable.GetString(20898))

            ' Either directory match sends the file to scan without looking at extensions.
            If SingletonHolder001.Invoke(ResourceBlob.ReadInt32(11092), directorioOperacion, StringTable.GetString(21420), CType(ResourceBlob.ReadInt32(11096), CompareMethod)) > ResourceBlob.ReadInt32(11100) OrElse SingletonHolder001.Invoke(ResourceBlob.ReadInt32(11104), directorioOperacion, StringTable.GetString(21443), CType(ResourceBlob.ReadInt32(11108), CompareMethod)) > ResourceBlob.ReadInt32(11112) Then
                InstanceHolder022.Invoke(Me, StringTable.GetString(21466), MarkerType005.Invoke(SharedHolder061.Execute(f), StringTable.GetString(21493), EventArgsReader.Execute(f)), Nothing)
                MarkerType067.Invoke(Me, EventArgsReader.Execute(f))
                Return
            End If

            step_progress = StringTable.GetString(21500)
            ' Each extension lookup has its own phase label, so a failure shows which path
            ' caused it.
            extAnterior = InstanceHolder124.Execute(ExtensionExtractor.Invoke(SharedHolder061.Execute(f)))
            step_progress = StringTable.GetString(21513)
            extFile = InstanceHolder124.Execute(ExtensionExtractor.Invoke(EventArgsReader.Execute(f)))

            ' The extension checks are ordered and each one returns. Moving one can change the
            ' outcome of later ones, since those assume the earlier ones did not match.
            If InstanceHolder44.Invoke(extAnterior) Then
                If InstanceHolder44.Invoke(extFile) Then
                    ScanStatsWriter.UpdateScanStats(StringTable.GetString(15242))
                    Return
                End If
            End If

            If InstanceHolder44.Invoke(extAnterior) Then
                If InstanceHolder132.Execute(SharedHolder061.Execute(f)) < ResourceBlob.ReadInt32(11116) Then
                    If ListContains.Execute(_pendingFiles, extFile) Then
                        ScanStatsWriter.UpdateScanStats(StringTable.GetString(15242))
                        Return
                    End If
                End If
            End If

            If MarkerType117.Invoke(extFile, StringTable.GetString(18551), ResourceBlob.ReadInt32(11120) <> 0) = 0 Then
                If FileExclusionCheck.Invoke(EventArgsReader.Execute(f)) Then
                    ScanStatsWriter.UpdateScanStats(StringTable.GetString(15242))
                    Return
                End If
            End If

            ' Reached only when the earlier InstanceHolder44 checks did not return. Here a new
            ' extension that is in _failedFiles, or not in _pendingFiles, is sent to scan.
            If InstanceHolder44.Invoke(extAnterior) Then
                If ListContains.Execute(_failedFiles, extFile) OrElse Not ListContains.Execute(_pendingFiles, extFile) Then
                    InstanceHolder022.Invoke(Me, StringTable.GetString(21466), MarkerType005.Invoke(SharedHolder061.Execute(f), StringTable.GetString(21493), EventArgsReader.Execute(f)), Nothing)
                    MarkerType067.Invoke(Me, EventArgsReader.Execute(f))
                    Return
                End If
            End If

            If InstanceHolder44.Invoke(extFile) Then
                If Not ListContains.Execute(_failedFiles, extAnterior) Then
                    ScanStatsWriter.UpdateScanStats(StringTable.GetString(15242))
                    Return
                End If
            End If

            step_progress = StringTable.GetString(20909)

            ' A new extension listed in _failedFiles always triggers a scan from here on.
            If ListContains.Execute(_failedFiles, extFile) Then
                InstanceHolder022.Invoke(Me, StringTable.GetString(21466), MarkerType005.Invoke(SharedHolder061.Execute(f), StringTable.GetString(21493), EventArgsReader.Execute(f)), Nothing)
                MarkerType067.Invoke(Me, EventArgsReader.Execute(f))
                Return
            End If

            ' `AndAlso` binds tighter than `OrElse`. This reads as "MarkerType117 returns 0,
            ' or both extensions are in _pendingFiles".
            If MarkerType117.Invoke(extAnterior, extFile, ResourceBlob.ReadInt32(11124) <> 0) = 0 OrElse ListContains.Execute(_pendingFiles, extAnterior) AndAlso ListContains.Execute(_pendingFiles, extFile) Then
                ScanStatsWriter.UpdateScanStats(StringTable.GetString(15242))
                Return
            End If

            step_progress = StringTable.GetString(21526)

            ' `And` does not short-circuit, so SenderAllowCheck runs for both paths even when
            ' the first call returns False.
            If SenderAllowCheck.Invoke(Me, SharedHolder061.Execute(f)) And SenderAllowCheck.Invoke(Me, EventArgsReader.Execute(f)) Then
                ScanStatsWriter.UpdateScanStats(StringTable.GetString(15242))
                Return
            End If

            ' A rename that no rule above has ignored, queued or scanned is logged and sent to
            ' scan.
            InstanceHolder022.Invoke(Me, StringTable.GetString(21553), MarkerType005.Invoke(SharedHolder061.Execute(f), StringTable.GetString(21493), EventArgsReader.Execute(f)), Nothing)
            MarkerType067.Invoke(Me, EventArgsReader.Execute(f))

        Catch ex As Exception
            Dim logApp As Logger = GlobalVariables.LogApp
            Dim tipo As Integer = ResourceBlob.ReadInt32(11128)
            Dim mensaje As String = SingletonHolder021.Invoke(StringTable.GetString(21566), InstanceHolder1392.Execute(ex))
            Dim detalles(ResourceBlob.ReadInt32(11132) - 1) As String
            detalles(ResourceBlob.ReadInt32(11136)) = StringTable.GetString(17337)
            detalles(ResourceBlob.ReadInt32(11140)) = StringTable.GetString(21613)
            detalles(ResourceBlob.ReadInt32(11144)) = SingletonHolder066.Invoke(SharedHolder120.Execute(ex))
            ' step_progress records the last phase reached before the failure.
            detalles(ResourceBlob.ReadInt32(11148)) = step_progress
            DetailLogWriter.Execute(logApp, CType(tipo, Logger.TipoMensaje), mensaje, SingletonHolder087.Invoke(detalles), ResourceBlob.ReadInt32(11152) <> 0)
        End Try

    End Sub

End Class
