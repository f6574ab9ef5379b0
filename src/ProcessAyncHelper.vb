' Runs an external process asynchronously, gathers its redirected output and error text, and
' returns the exit code and the text in a ResultsProcessAsync. Each line the process writes is
' also raised as a shared OutputData or ErrorData event, with the process Id and the caller's
' AddParam. A single TaskCompletionSource takes whichever outcome comes first: normal exit,
' timeout, cancellation or a start failure. DataFinish is raised once on every path out of
' RunProcessAsync, whether it returns or throws.
Imports System.Threading
Imports System.Text

Public NotInheritable Class ProcessAyncHelper

    Implements IDisposable

    Public Shared Event OutputData(ByVal Taskid As String, ByVal Data As String, ByVal AddParam As Object)
    Public Shared Event ErrorData(ByVal Taskid As String, ByVal Data As String, ByVal AddParam As Object)
    Public Shared Event DataFinish(ByVal AddParam As Object)
    Private disposedValue As Boolean


    ''' <summary>
    ''' Returns Nothing if the token is already cancelled or the timeout (in milliseconds) expires.
    ''' It throws TaskCanceledException if the token fires while the process runs, and rethrows the
    ''' start error if the process could not start.
    ''' </summary>
    Public Shared Async Function RunProcessAsync(ByVal startInfoProcess As ProcessStartInfo,
                                       Optional ByVal token As CancellationToken = Nothing,
                                       Optional ByVal timeout As Integer = -1,
                                       Optional ByVal AddParam As Object = Nothing
                                       ) As Task(Of ResultsProcessAsync)

        Dim started As Boolean = False
        ' The TrySet calls let only the first outcome stick, so a later exit cannot overwrite a
        ' cancellation or an earlier failure.
        Dim _completionSource As New TaskCompletionSource(Of ResultsProcessAsync)()

        If Not token.IsCancellationRequested Then
            Using _process As Process = New Process() With {.StartInfo = startInfoProcess, .EnableRaisingEvents = True}
                Try
                    started = _process.Start()
                Catch ex As Exception
                    _completionSource.TrySetException(ex)
                End Try

                If started Then
                    Dim _outputBuilder As New StringBuilder()
                    Dim _errorBuilder As New StringBuilder()

                    ' If the token fires, the process is killed and the result is marked
                    ' cancelled. The ended process then also completes waitTask, but its
                    ' TrySetResult has no effect.
                    Dim registration = token.Register(
                        Sub()
                            Try
                                _process.Kill()
                            Catch
                            End Try
                            _completionSource.TrySetCanceled(token)
                        End Sub)

                    If _process.StartInfo.RedirectStandardError Then
                        AddHandler _process.ErrorDataReceived,
                            Sub(e, f)
                                If f.Data IsNot Nothing Then
                                    _errorBuilder.AppendLine(f.Data)
                                    ' This runs on a thread-pool callback, so handlers of these
                                    ' shared events must not assume the caller's thread.
                                    RaiseEvent ErrorData(_process.Id.ToString(), f.Data, AddParam)
                                End If
                            End Sub

                        _process.BeginErrorReadLine()
                    End If

                    If _process.StartInfo.RedirectStandardOutput Then
                        AddHandler _process.OutputDataReceived,
                            Sub(e, f)
                                If f.Data IsNot Nothing Then
                                    _outputBuilder.AppendLine(f.Data)
                                    RaiseEvent OutputData(_process.Id.ToString(), f.Data, AddParam)
                                End If
                            End Sub

                        _process.BeginOutputReadLine()
                    End If

                    ' With the default timeout of -1 this delay never completes, so only process
                    ' exit or the token can end the wait.
                    Dim delay = Task.Delay(timeout)
                    Dim waitTask = Task.Run(Sub() _process.WaitForExit())

                    If Await Task.WhenAny(delay, waitTask) Is delay Then
                        ' timeout logic
                        Try
                            _process.Kill()
                        Catch
                        End Try
                        _completionSource.TrySetResult(Nothing)
                    Else
                        ' Task completed within timeout.
                        ' Consider that the process has exited.
                        Await waitTask
                        ' The builders are read only after the parameterless WaitForExit, which
                        ' waits for the redirected streams to finish as well as for the process.
                        _completionSource.TrySetResult(New ResultsProcessAsync(_process.ExitCode, _outputBuilder.ToString(), _errorBuilder.ToString(), AddParam))
                    End If
                Else
                    ' Start returned False without throwing: no process ran.
                    _completionSource.TrySetException(New InvalidOperationException("Process not started: " & startInfoProcess.FileName))
                End If
            End Using
        Else
            _completionSource.TrySetResult(Nothing)
        End If

        ' A cancelled result is checked before a faulted one. DataFinish is raised before the
        ' exception leaves the method.
        If _completionSource.Task.IsCanceled Then
            RaiseEvent DataFinish(AddParam)
            Throw New TaskCanceledException(_completionSource.Task)
        End If

        If _completionSource.Task.IsFaulted Then
            RaiseEvent DataFinish(AddParam)
            ' Throws the inner exception rather than the AggregateException, so callers see the
            ' original start error.
            Throw _completionSource.Task.Exception.InnerException
        End If

        RaiseEvent DataFinish(AddParam)

        Return _completionSource.Task.Result

    End Function

    ''' <summary>
    ''' Only sets the flag. All process state is local to RunProcessAsync, so an instance holds
    ''' nothing to release.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)
        If Not disposedValue Then

            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' No cambie este código. Coloque el código de limpieza en el método "Dispose(disposing As Boolean)".
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
