Partial Public Class Service
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Separates the fields of a task file: field 2 is the mail's name, 3 the receiver, 4 the sender.
    ''' </summary>
    Private Const TaskFieldSeparator As Char = "|"c

    Private Function getContent(taskPath As String) As String
        Return IO.File.ReadAllText(taskPath)
    End Function

    ''' <summary>
    ''' Builds the mail a task stands for: the task's text under the task's name without ".na", only
    ''' where no file of that name exists; a mail already there is left as it is. The mail is recorded
    ''' in RecentTaskList, so the file watchers hold it until CleanRecentTask drops it.
    ''' </summary>
    Private Sub CreateMail(taskPath As String)
        Dim mailPath As String = IO.Path.ChangeExtension(taskPath, Nothing)
        If Not IO.File.Exists(mailPath) Then IO.File.Copy(taskPath, mailPath)
        GlobalVariables.RecentTaskList(mailPath) = DateTime.Now
    End Sub

    Private Sub DeleteNA(taskPath As String)
        IO.File.Delete(taskPath)
    End Sub

    ''' <summary>
    ''' The scan of a task: its arguments in the order of SimpleScan's constructor; the status is
    ''' the number the last argument starts with (Val), 0 when it starts with none.
    ''' </summary>
    Private Function NewSimpleScan(checkPath As String, log As String, outputFormat As String, statusSystem As String) As SimpleScan
        Return New SimpleScan(checkPath, log, outputFormat, CInt(Val(statusSystem)))
    End Function

End Class

Namespace QuarantineTasks
    ''' <summary>
    ''' Service.TaskMonitor.vb imports this, so RegEx does not hide System.Text.RegularExpressions.Regex from the
    ''' other Service files.
    ''' </summary>
    Public Module TaskFields

        ''' <summary>
        ''' Sanitizer for task fields: keeps letters, digits, spaces and the characters of an address
        ''' (@ . _ + -), so line breaks and path characters are dropped.
        ''' </summary>
        Public Function RegEx(field As String) As String
            Return System.Text.RegularExpressions.Regex.Replace(field, "[^\w@.+\- ]", String.Empty).Trim()
        End Function

    End Module
End Namespace
