' Periodically scans the quarantine folder for pending ".na" task files and, for each one, builds
' a mail, deletes the file and starts a SimpleScan when the task has enough fields. Each task file
' is split into fields by TaskFieldSeparator: field 2 is a name, field 3 the receiver and field 4
' the sender. The task timer is stopped for the whole pass and restarted on both the normal and
' the error path. A separate cleanup drops recent-task entries older than five minutes.
Imports System.IO
Imports System.Net.Mail
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.Threading
Imports ElriZo.QuarantineTasks

Partial Public Class Service
    Inherits ServiceProcess.ServiceBase

#Region "Monitor"


    Public Sub DetectNewTask(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Logger.WriteLog(LogApp, Logger.TipoMensaje.Informacion, "Monitor Tick", LogDebug)

        ' Holds the value returned by the last WriteLog call and is passed into later log calls.
        Dim Msg As String = ""

        Try
            'Disables Monitoring Timer
            StopTimer(_taskTimer)

            'Checking Recent Task
            Dim tmpArray() As String = IO.Directory.GetFiles(quarantine_folder, "*.na", IO.SearchOption.AllDirectories)

            For nTarea = 0 To tmpArray.Length - 1
                Dim Nombre As String = tmpArray(nTarea)

                Msg = Logger.WriteLog(LogApp, Logger.TipoMensaje.Informacion, $"Check Recent Task: {Nombre}", LogDebug)
                ' Each file has its own Try, so a failing task is logged and the loop moves on to
                ' the next file.
                Try
                    ' A file listed by GetFiles can be gone by the time it is reached; a missing
                    ' file is only logged as a warning.
                    If IO.File.Exists(Nombre) Then

                        Dim taskText As String = getContent(Nombre)

                        ' toma le nombre del mail de la carpeta
                        Dim name As String() = taskText.Split(TaskFieldSeparator)

                        ' A task with fewer than three fields throws here and goes to the per-task
                        ' Catch before CreateMail or DeleteNA run.
                        Msg = Logger.WriteLog(LogApp, Logger.TipoMensaje.Informacion, $"Check Recent Task Name: {name(2)}", Msg, LogDebug)
                        'After Sanitize
                        CreateMail(Nombre)
                        ' The mail is created and the file deleted before the field count is
                        ' checked, so a task with three or four fields is removed without a scan.
                        DeleteNA(Nombre)

                        If name.Length > 4 Then

                            Dim sender_name As String = RegEx(name(4))
                            Dim receiver_name As String = RegEx(name(3))
                            Dim SubTaskNumber As Integer
                            Dim Tag As String

                            If receiver_name Like "*@*.*" Then
                                SubTaskNumber = 1
                                Tag = "$" & RegEx(name(2))

                                If Not GlobalVariables.PleskModuleLicense AndAlso SubTaskNumber > 10 Then

                                    Msg = Logger.WriteLog(LogApp, Logger.TipoMensaje.Informacion, $"Recipient is an unregistered user {Tag}", Msg, LogDebug)
                                    'Log skipped recipient !
                                    Continue For
                                End If
                            Else
                                receiver_name = RegEx(name(2))
                                Tag = String.Empty
                            End If

                            Msg = Logger.WriteLog(LogApp, Logger.TipoMensaje.Informacion, $"Receiver Name {receiver_name}", Msg, LogDebug)
                            Msg = Logger.WriteLog(LogApp, Logger.TipoMensaje.Informacion, $"Sender Name {sender_name}", Msg, LogDebug)

                            Dim scan As SimpleScan

                            ' Fields 3 and 4 are passed as read, not through RegEx. The last
                            ' argument is the RegEx result of field 2 followed by "$".
                            scan = NewSimpleScan(name(3), Tag, name(4), $"{RegEx(name(2))}$")
                            scan.Execute(GlobalVariables.PleskModuleLicense)

                        End If
                    Else
                        Logger.WriteLog(LogApp, Logger.TipoMensaje.Advertencia, $"Check Recent Task Not Found: {Nombre}", Msg, LogDebug)
                    End If

                Catch ex As Exception
                    Logger.WriteLog(LogApp, Logger.TipoMensaje.Advertencia, $"Recent Task Error: {Logger.GetMessage(ex)}", Msg, LogDebug)
                    Logger.LogError(ex)
                End Try

            Next

            Logger.WriteLog(LogApp, Logger.TipoMensaje.Aviso, "Task Pending to Check. Waiting next window...", Msg, LogDebug)

            'Iniciate monitor timer again 
            StartTimer(_taskTimer)
        Catch ex As Exception
            Logger.WriteLog(LogApp, Logger.TipoMensaje.Error, $"Monitoring Error: {ex.Message}", Msg, LogDebug)
            Logger.LogError(ex)
            ' Restarting here keeps monitoring alive after a failure outside the per-task handler.
            StartTimer(_taskTimer)
        End Try

        Logger.WriteLog(LogApp, Logger.TipoMensaje.Informacion, $"Monitor Tick End", LogDebug)

    End Sub

#End Region


    ''' <summary>
    ''' Limpiem la llista de tasques recents de les que ha detectat el monitor, i que el worker ja ha processat
    ''' </summary>
    Public Sub CleanRecentTask()
        Try
            ' Walking backwards keeps the indexes of unvisited entries valid when an entry is
            ' removed.
            For i As Long = GlobalVariables.RecentTaskList.Count - 1 To 0 Step -1

                Dim fechaOriginal As Date = GlobalVariables.RecentTaskList.Values(i)

                ' An entry stamped at 10:00 is removed at 10:06 but kept at exactly 10:05, because
                ' the test is strictly greater than five minutes.
                If DateTime.Now.Subtract(fechaOriginal).TotalMinutes > 5 Then

                    GlobalVariables.RecentTaskList.Remove(GlobalVariables.RecentTaskList.Keys(i))

                End If

            Next
        Catch ex As Exception
            ' An error ends the pass, so remaining entries wait for the next call.
            Logger.WriteLog(LogApp, Logger.TipoMensaje.Error, $"Clean Recent Task Error: {Logger.GetMessage(ex)}", LogDebug)
        End Try
    End Sub



End Class
