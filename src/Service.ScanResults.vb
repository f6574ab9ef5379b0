' Drains finished scan tasks from the shared GlobalVariables.ScanTaskList, turning each task's
' ResultsProcessAsync result into scan statistics, log entries and, for some failures, a new entry
' in _fileList. Tasks that are faulted, canceled or completed are disposed and removed in place by
' index, while tasks still running stay in the list for a later call. The shared counter
' GlobalVariables.ClamRefused is raised by refused results and reassigned by others; reaching its
' thresholds removes the current task, calls CheckFaultScan and ends the pass early. The local Tag
' records the step reached so the catch block can report where a failure occurred.
Imports System.IO
Imports Singletons

Partial Public Class Service
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' An exception anywhere in the pass stops the loop and is only logged, never rethrown; if it
    ''' happens before RemoveAt, the current task stays in the list and is examined again on the
    ''' next call.
    ''' </summary>
    Private Sub ProcessScanTasks()
        Dim Tag As String = A.StringConstants.GetString(22243)
        Try

            ' An empty list returns at once, before any loop bounds are derived from Count.
            If GlobalVariables.ScanTaskList.Count = 0 Then Exit Sub
            ' RemoveAt(idx) inside the body moves each later entry down one slot, so which entries
            ' a pass visits depends on the direction these bounds and step give the loop.
            For idx As Integer = (GlobalVariables.ScanTaskList.Count - A.IntConstants.ReadInt32(11568)) To A.IntConstants.ReadInt32(11820) Step A.IntConstants.ReadInt32(11816)
                Tag = A.StringConstants.GetString(22278) & CStr(idx) & A.StringConstants.GetString(22291) & CStr(GlobalVariables.ScanTaskList.Count)
                Dim Task As Task(Of ResultsProcessAsync) = GlobalVariables.ScanTaskList.ElementAt(idx)
                ' Faulted and canceled tasks are handled first because reading Result on them
                ' would throw an AggregateException.
                If Task.IsFaulted OrElse Task.IsCanceled Then
                    Tag = A.StringConstants.GetString(22298)
                    LogTaskEvent(A.StringConstants.GetString(22339), CStr(Task.Id), Nothing)
                    ' Dispose is allowed here because faulted and canceled are finished task
                    ' states; disposing a task that is still running throws
                    ' InvalidOperationException.
                    Task.Dispose()
                    Task = Nothing
                    GlobalVariables.ScanTaskList.RemoveAt(idx)
                Else
                    Tag = A.StringConstants.GetString(22352)
                    ' A task that has not finished is left in the list untouched, so it is checked
                    ' again on a later call.
                    If Task.IsCompleted Then
                        If Task.Result.StatusCode = 0 Then
                            Tag = A.StringConstants.GetString(22375)
                            ' Success reassigns the shared refusal counter that the refused branch
                            ' further down increments.
                            GlobalVariables.ClamRefused = A.IntConstants.ReadInt32(11572)
                            UpdateScanStats(A.StringConstants.GetString(15242))
                        ElseIf Task.Result.StatusCode = A.IntConstants.ReadInt32(11576) Then
                            Tag = A.StringConstants.GetString(22396)
                            GlobalVariables.ClamRefused = A.IntConstants.ReadInt32(11580)
                            LogTaskEvent(A.StringConstants.GetString(22417) & CStr(Task.Result.StatusCode), Task.Result.Response, Nothing)
                            ' Only a response containing this marker goes on to the match
                            ' handling; otherwise just the event above is logged.
                            If InStr(A.IntConstants.ReadInt32(11584), Task.Result.Response, A.StringConstants.GetString(15266), CType(A.IntConstants.ReadInt32(11588), CompareMethod)) > A.IntConstants.ReadInt32(11592) Then
                                Tag = A.StringConstants.GetString(19792)
                                UpdateScanStats(A.StringConstants.GetString(15255))
                                ' The file path and the match name are taken from the split pieces
                                ' by index, so a response that splits into too few pieces throws
                                ' IndexOutOfRangeException, which the catch logs with the current
                                ' Tag.
                                Dim Words() As String = Split(Task.Result.Response, A.StringConstants.GetString(22432), A.IntConstants.ReadInt32(11596), CType(A.IntConstants.ReadInt32(11600), CompareMethod))
                                Dim filePath As String = Words(A.IntConstants.ReadInt32(11604))
                                Dim matchFile As String = Words(Words.Length - A.IntConstants.ReadInt32(11608)).Replace(A.StringConstants.GetString(22437), "").Trim()
                                ' Whether the file still exists is only written to the log and
                                ' does not change what happens to the task.
                                Dim fileExists As Boolean = File.Exists(filePath)
                                GlobalVariables.LogApp.Log(CType(A.IntConstants.ReadInt32(11612), Logger.TipoMensaje), A.StringConstants.GetString(22450) & matchFile, A.StringConstants.GetString(22467) & A.StringConstants.GetString(15054) & matchFile & filePath & (A.StringConstants.GetString(22484) & fileExists.ToString()), GlobalVariables.LogDebug)
                            End If
                        Else
                            If Task.Result.StatusCode = A.IntConstants.ReadInt32(11640) Then
                                Tag = A.StringConstants.GetString(22501)
                                UpdateScanStats(A.StringConstants.GetString(15065))
                                GlobalVariables.LogApp.Log(CType(A.IntConstants.ReadInt32(11644), Logger.TipoMensaje), A.StringConstants.GetString(22524), A.StringConstants.GetString(22467) & A.StringConstants.GetString(22583) & Task.Result.FileName.ToString() & (A.StringConstants.GetString(22484) & File.Exists(Task.Result.FileName.ToString()).ToString()), GlobalVariables.LogDebug)
                            ElseIf Task.Result.StatusCode = A.IntConstants.ReadInt32(11668) Then
                                Tag = A.StringConstants.GetString(22594)
                                UpdateScanStats(A.StringConstants.GetString(15242))
                                GlobalVariables.LogApp.Log(CType(A.IntConstants.ReadInt32(11672), Logger.TipoMensaje), A.StringConstants.GetString(22617) & Task.Result.FileName.ToString(), A.StringConstants.GetString(22467) & A.StringConstants.GetString(22650) & Task.Result.FileName.ToString() & (A.StringConstants.GetString(22484) & File.Exists(Task.Result.FileName.ToString()).ToString()), GlobalVariables.LogDebug)
                            Else
                                Tag = A.StringConstants.GetString(22667)
                                ' ErrorMessage and Response are joined so the substring tests
                                ' below match text from either one.
                                Dim Msg As String = Task.Result.ErrorMessage & A.StringConstants.GetString(1647) & Task.Result.Response
                                Tag = A.StringConstants.GetString(22688)
                                ' The marker tests run in order and the first match decides the
                                ' branch; only this refused branch moves the counter toward the
                                ' thresholds that end the pass early.
                                If InStr(A.IntConstants.ReadInt32(11696), Msg, A.StringConstants.GetString(22717), CType(A.IntConstants.ReadInt32(11700), CompareMethod)) > A.IntConstants.ReadInt32(11704) Then
                                    LogTaskEvent(A.StringConstants.GetString(22417) & CStr(Task.Result.StatusCode), Msg, Nothing)
                                    Tag = A.StringConstants.GetString(22717)
                                    UpdateScanStats(A.StringConstants.GetString(15065))
                                    GlobalVariables.ClamRefused += A.IntConstants.ReadInt32(11708)
                                    ' The task is removed here because Exit Sub skips the shared
                                    ' disposal and removal at the end of the loop body; tasks not
                                    ' yet visited wait for the next call.
                                    If GlobalVariables.ClamRefused = A.IntConstants.ReadInt32(11712) Then
                                        Task.Dispose()
                                        Task = Nothing
                                        GlobalVariables.ScanTaskList.RemoveAt(idx)
                                        CheckFaultScan(A.IntConstants.ReadInt32(11716))
                                        Exit Sub
                                    End If
                                    ' Past the second threshold the task is dropped, the
                                    ' administrator notified, CheckFaultScan run and the counter
                                    ' reassigned, with isPausedByPerformance set once before and
                                    ' once after those calls.
                                    If GlobalVariables.ClamRefused > A.IntConstants.ReadInt32(11720) Then
                                        Task.Dispose()
                                        Task = Nothing
                                        GlobalVariables.ScanTaskList.RemoveAt(idx)
                                        GlobalVariables.isPausedByPerformance = CBool(A.IntConstants.ReadInt32(11724))
                                        NotifyAdministrator(A.StringConstants.GetString(9412), Nothing)
                                        CheckFaultScan(A.IntConstants.ReadInt32(11728))
                                        GlobalVariables.ClamRefused = A.IntConstants.ReadInt32(11732)
                                        GlobalVariables.isPausedByPerformance = CBool(A.IntConstants.ReadInt32(11736))
                                        Exit Sub
                                    End If
                                ElseIf InStr(A.IntConstants.ReadInt32(11740), Msg, A.StringConstants.GetString(22754), CType(A.IntConstants.ReadInt32(11744), CompareMethod)) > A.IntConstants.ReadInt32(11748) OrElse
                                       InStr(A.IntConstants.ReadInt32(11752), Msg, A.StringConstants.GetString(22781), CType(A.IntConstants.ReadInt32(11756), CompareMethod)) > A.IntConstants.ReadInt32(11760) Then
                                    Tag = A.StringConstants.GetString(22754)
                                    ' A result whose file still exists goes into _fileList unless
                                    ' its path is listed in DenyScan; a missing file or a Nothing
                                    ' file name is only counted.
                                    If Not IsNothing(Task.Result.FileName) AndAlso File.Exists(Task.Result.FileName.ToString()) Then
                                        If GlobalVariables.DenyScan.Contains(Task.Result.FileName.ToString()) Then
                                            UpdateScanStats(A.StringConstants.GetString(15065))
                                        Else
                                            _fileList.Add(Task.Result.FileName.ToString())
                                        End If
                                    Else
                                        UpdateScanStats(A.StringConstants.GetString(15065))
                                    End If
                                ElseIf InStr(A.IntConstants.ReadInt32(11764), Msg, A.StringConstants.GetString(22808), CType(A.IntConstants.ReadInt32(11768), CompareMethod)) > A.IntConstants.ReadInt32(11772) Then
                                    LogTaskEvent(A.StringConstants.GetString(22417) & CStr(Task.Result.StatusCode), Msg, Nothing)
                                    Tag = A.StringConstants.GetString(22847)
                                    UpdateScanStats(A.StringConstants.GetString(15242))
                                    GlobalVariables.ClamRefused = A.IntConstants.ReadInt32(11776)
                                Else
                                    Tag = A.StringConstants.GetString(22876)
                                    ' FileName is held as Object and checked for Nothing before
                                    ' any conversion, since calling ToString on Nothing would
                                    ' throw a NullReferenceException.
                                    Dim TestFilename As Object = Task.Result.FileName
                                    If IsNothing(TestFilename) Then
                                        UpdateScanStats(A.StringConstants.GetString(15065))
                                    Else
                                        Tag = A.StringConstants.GetString(22895) & TestFilename.ToString()
                                        If File.Exists(CStr(TestFilename)) Then
                                            ' In both RexSQLMatchMimeType outcomes a path already
                                            ' in _fileList is counted and reassigns the refusal
                                            ' counter, while a new path is added; the Contains
                                            ' check means this block never adds the same path
                                            ' twice.
                                            If RexSQLMatchMimeType(CStr(TestFilename)) Then
                                                If _fileList.Contains(Task.Result.FileName.ToString()) Then
                                                    UpdateScanStats(A.StringConstants.GetString(15242))
                                                    GlobalVariables.ClamRefused = A.IntConstants.ReadInt32(11780)
                                                Else
                                                    _fileList.Add(Task.Result.FileName.ToString())
                                                End If
                                            Else
                                                Tag = A.StringConstants.GetString(22922)
                                                If _fileList.Contains(Task.Result.FileName.ToString()) Then
                                                    UpdateScanStats(A.StringConstants.GetString(15065))
                                                    GlobalVariables.ClamRefused = A.IntConstants.ReadInt32(11784)
                                                    ' Only a failed match on a path seen before writes
                                                    ' this extra log entry and task event, giving the
                                                    ' file name, its existence and the task's error
                                                    ' message.
                                                    GlobalVariables.LogApp.Log(CType(A.IntConstants.ReadInt32(11788), Logger.TipoMensaje), A.StringConstants.GetString(22969) & Task.Result.FileName.ToString(), A.StringConstants.GetString(22467) & A.StringConstants.GetString(22650) & Task.Result.FileName.ToString() & (A.StringConstants.GetString(22484) & File.Exists(Task.Result.FileName.ToString()).ToString()), GlobalVariables.LogDebug)
                                                    LogTaskEvent(A.StringConstants.GetString(23000) & Task.Result.StatusCode.ToString(), CStr(Task.Id) & A.StringConstants.GetString(23013) & Task.Result.ErrorMessage & A.StringConstants.GetString(7384), Nothing)
                                                Else
                                                    _fileList.Add(Task.Result.FileName.ToString())
                                                End If
                                            End If
                                        Else
                                            ' A file that has disappeared since the scan is
                                            ' counted with the same stats key as a StatusCode of
                                            ' 0.
                                            UpdateScanStats(A.StringConstants.GetString(15242))
                                            GlobalVariables.ClamRefused = A.IntConstants.ReadInt32(11812)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Each completed result that did not exit early reaches this shared
                        ' cleanup, so every branch above ends with the task disposed and removed.
                        Tag = A.StringConstants.GetString(23018)
                        ' The Nothing check keeps Dispose from being called through a reference
                        ' that an earlier path already cleared.
                        If Not IsNothing(Task) Then
                            Task.Dispose()
                            Task = Nothing
                        End If
                        GlobalVariables.ScanTaskList.RemoveAt(idx)
                    End If
                End If
            Next
        Catch ex As Exception
            ' The last Tag value is appended to the log details to show which step failed; the
            ' caller sees a normal return and any unvisited tasks stay queued.
            GlobalVariables.LogApp.Log(CType(A.IntConstants.ReadInt32(11824), Logger.TipoMensaje), A.StringConstants.GetString(23035) & ex.Message, A.StringConstants.GetString(17337) & A.StringConstants.GetString(22467) & Tag, CBool(A.IntConstants.ReadInt32(11844)))
        End Try
    End Sub

End Class
