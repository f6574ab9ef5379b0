''' <summary>
''' Runs Service.DetectNewTask once over temporary quarantine folders holding ".na" task files with
''' pipe-separated fields. RunTasks places a fresh disabled timer in the service, captures the log
''' text of one pass and reports whether the pass enabled that timer again. Each test then checks
''' what became of the task and mail files, the log text and the shared
''' GlobalVariables.RecentTaskList. Because that list outlives each test, every test removes the
''' keys it added. The last test checks CleanRecentTask's five-minute cutoff on the same list.
''' </summary>
Public Class QuarantineTaskTests

    ''' <summary>
    ''' One run of the real DetectNewTask over a quarantine folder of its own; returns the log text
    ''' it wrote and whether it started its timer again.
    ''' </summary>
    Private Function RunTasks(folder As String, ByRef timerRestarted As Boolean) As String
        Dim svc As New Service(New String() {})
        ' A new Timers.Timer starts disabled, so its Enabled value after the pass shows whether
        ' DetectNewTask started it again; the 60-second interval keeps it from firing during the
        ' test.
        Dim retry As New Timers.Timer(60000)
        LogCapture.SetField(svc, "_taskTimer", retry)
        ' Set after construction, so the pass reads only this test's folder.
        svc.quarantine_folder = folder
        Try
            ' Called directly, with no sender or event arguments, just as the timer's Elapsed
            ' handler would call it, so no timer tick is awaited.
            Dim text As String = LogCapture.Capture(Sub() svc.DetectNewTask(Nothing, Nothing))
            timerRestarted = retry.Enabled
            Return text
        Finally
            ' Both are disposed even when the capture throws.
            retry.Dispose()
            svc.Dispose()
        End Try
    End Function

    Private Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "quarantine-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub AThreeOrFourFieldTaskInASubfolderBecomesItsMailWithoutAScan()
        Dim folder As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(folder, "example.com"))
        Dim task As String = Path.Combine(folder, "example.com", "mail3.na")
        ' The mail takes the task's path without ".na": here example.com/mail3 is created, holding
        ' the task text unchanged.
        File.WriteAllText(task, "20240101|7|mail3")
        ' Four fields hold a receiver but no sender, which the scan reads.
        Dim task4 As String = Path.Combine(folder, "example.com", "mail4.na")
        File.WriteAllText(task4, "20240101|11|mail4|bob@example.com")
        Dim restarted As Boolean
        Dim text As String = RunTasks(folder, restarted)
        Dim mail As String = Path.Combine(folder, "example.com", "mail3")
        Assert.False(File.Exists(task))
        Assert.Equal("20240101|7|mail3", File.ReadAllText(mail))
        Assert.True(GlobalVariables.RecentTaskList.ContainsKey(mail))
        Assert.Contains("Check Recent Task Name: mail3", text)
        Assert.False(File.Exists(task4))
        Assert.Contains("Check Recent Task Name: mail4", text)
        Assert.DoesNotContain("Recent Task Error", text)
        ' No receiver is logged for either task, since no address field is read from them.
        Assert.DoesNotContain("Receiver Name", text)
        Assert.True(restarted)
        ' RecentTaskList is shared by every test, so the keys added here are removed.
        GlobalVariables.RecentTaskList.Remove(mail)
        GlobalVariables.RecentTaskList.Remove(Path.Combine(folder, "example.com", "mail4"))
    End Sub

    <Fact>
    Public Sub AMailBesideItsTaskIsLeftAsItIs()
        Dim folder As String = NewFolder()
        Dim mail As String = Path.Combine(folder, "m5.eml")
        Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes("From: alice" & vbCrLf & vbCrLf & "quarantined")
        File.WriteAllBytes(mail, bytes)
        ' The task is named after an existing mail plus ".na"; the pass removes the task but
        ' leaves the mail's bytes as they were, as asserted below.
        File.WriteAllText(mail & ".na", "20240105|17|m5.eml")
        Dim restarted As Boolean
        RunTasks(folder, restarted)
        Assert.False(File.Exists(mail & ".na"))
        Assert.Equal(bytes, File.ReadAllBytes(mail))
        Assert.True(GlobalVariables.RecentTaskList.ContainsKey(mail))
        GlobalVariables.RecentTaskList.Remove(mail)
    End Sub

    <Fact>
    Public Sub AFiveFieldTaskWithAnAddressNamesItsReceiverAndSender()
        Dim folder As String = NewFolder()
        Dim task As String = Path.Combine(folder, "mail5.na")
        ' A fourth field holding an address and a fifth field make the pass log both a receiver
        ' and a sender name.
        File.WriteAllText(task, "20240101|8|mail5|bob@example.com|alice" & vbCrLf)
        Dim restarted As Boolean
        Dim text As String = RunTasks(folder, restarted)
        Assert.False(File.Exists(task))
        Assert.Contains("Receiver Name bob@example.com", text)
        Assert.Contains("Sender Name alice", text)
        GlobalVariables.RecentTaskList.Remove(Path.Combine(folder, "mail5"))
    End Sub

    <Fact>
    Public Sub ATaskWithTooFewFieldsIsReportedAndKept()
        Dim folder As String = NewFolder()
        Dim task As String = Path.Combine(folder, "short.na")
        ' Only two fields: the task stays in place, no mail is made, an error is logged and the
        ' timer is still restarted, so a later pass sees the task again.
        File.WriteAllText(task, "20240101|9")
        Dim restarted As Boolean
        Dim text As String = RunTasks(folder, restarted)
        Assert.True(File.Exists(task))
        Assert.False(File.Exists(Path.Combine(folder, "short")))
        Assert.Contains("Recent Task Error", text)
        Assert.True(restarted)
    End Sub

    <Fact>
    Public Sub ATaskFileThatVanishesDoesNotStopTheBatch()
        Dim folder As String = NewFolder()
        ' A link whose file is gone: listed by GetFiles, but it cannot be read.
        Diagnostics.Process.Start("ln", "-s """ & Path.Combine(folder, "removed") & """ """ & Path.Combine(folder, "gone.na") & """").WaitForExit()
        Dim task As String = Path.Combine(folder, "next.na")
        File.WriteAllText(task, "20240101|10|next")
        Dim restarted As Boolean
        Dim text As String = RunTasks(folder, restarted)
        Assert.False(File.Exists(task))
        Assert.Contains("Check Recent Task Name: next", text)
        ' The unreadable entry raises no folder-level error, and the next task is still handled.
        Assert.DoesNotContain("Monitoring Error", text)
        Assert.True(restarted)
        GlobalVariables.RecentTaskList.Remove(Path.Combine(folder, "next"))
    End Sub

    <Fact>
    Public Sub AMissingQuarantineFolderIsReportedAndTheMonitorStartsAgain()
        Dim restarted As Boolean
        ' The folder is never created, so reading it fails.
        Dim text As String = RunTasks(Path.Combine(Path.GetTempPath(), "quarantine-" & Guid.NewGuid().ToString("N")), restarted)
        Assert.Contains("Monitoring Error", text)
        ' Even after that failure the timer is enabled again, so monitoring goes on.
        Assert.True(restarted)
    End Sub

    <Fact>
    Public Sub CleanRecentTaskDropsOnlyEntriesOlderThanFiveMinutes()
        Dim svc As New Service(New String() {})
        ' Five minutes and five seconds old: past the cutoff, so it is dropped.
        GlobalVariables.RecentTaskList("older.eml") = Date.Now.AddMinutes(-5).AddSeconds(-5)
        ' Four minutes and 55 seconds old: inside the cutoff, so it is kept.
        GlobalVariables.RecentTaskList("newer.eml") = Date.Now.AddMinutes(-5).AddSeconds(5)
        svc.CleanRecentTask()
        Assert.False(GlobalVariables.RecentTaskList.ContainsKey("older.eml"))
        Assert.True(GlobalVariables.RecentTaskList.ContainsKey("newer.eml"))
        GlobalVariables.RecentTaskList.Remove("newer.eml")
        svc.Dispose()
    End Sub

End Class
