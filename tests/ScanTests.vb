Imports System.Reflection

Public Class ScanTests

    <Fact>
    Public Sub RunProcessAsyncGivesExitCodeOutputAndErrorApart()
        Dim info As New System.Diagnostics.ProcessStartInfo("/bin/sh", "-c ""echo out; echo err 1>&2; exit 3""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Dim result As ResultsProcessAsync = ProcessAyncHelper.RunProcessAsync(info, Nothing, -1, "/srv/a.txt").Result
        Assert.Equal(3, result.StatusCode)
        Assert.Equal("out", result.Response.Trim())
        Assert.Equal("err", result.ErrorMessage.Trim())
        Assert.Equal("/srv/a.txt", result.FileName)
    End Sub

    ' isPathExclude reads no hidden value; only _ignoredPathsByRoot (filled by the service start)
    ' is set here, on a service object built without its constructor.
    Private Shared Function ServiceWithIgnored(rules As Dictionary(Of String, List(Of String))) As Service
        Dim svc As Service = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Service)), Service)
        GC.SuppressFinalize(svc)
        GetType(Service).GetField("_ignoredPathsByRoot", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(svc, rules)
        Return svc
    End Function

    <Fact>
    Public Sub PathWithoutExtensionIsExcluded()
        Dim svc As Service = ServiceWithIgnored(New Dictionary(Of String, List(Of String)))
        Assert.True(svc.isPathExclude("/srv/data/README"))
        Assert.False(svc.isPathExclude("/srv/data/a.log"))
    End Sub

    <Fact>
    Public Sub NewFileIsExcludedByAgeOnlyOnABackslashPath()
        ' tests/run sets MONO_IOMAP=all, so the backslash path reaches the same file.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "scan" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "new.txt"), "x")
        Dim svc As Service = ServiceWithIgnored(New Dictionary(Of String, List(Of String)))
        Assert.True(svc.isPathExclude(folder & "\new.txt"))
        Assert.False(svc.isPathExclude(folder & "/new.txt"))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub WildcardKeyIsARegexWithEmptyOrListedExtensions()
        Dim svc As Service = ServiceWithIgnored(New Dictionary(Of String, List(Of String)) From {
            {"/srv/.*/cache", New List(Of String)}})
        Assert.True(svc.isPathExclude("/srv/app/cache/a.log"))
        Assert.False(svc.isPathExclude("/srv/cache/a.log"))

        svc = ServiceWithIgnored(New Dictionary(Of String, List(Of String)) From {
            {"/srv/.*/cache", New List(Of String) From {".tmp"}}})
        Assert.True(svc.isPathExclude("/srv/app/cache/A.TMP"))
        Assert.False(svc.isPathExclude("/srv/app/cache/a.log"))
    End Sub

    <Fact>
    Public Sub PlainKeyMatchesAnywhereAndTheFirstMatchDecides()
        Dim svc As Service = ServiceWithIgnored(New Dictionary(Of String, List(Of String)) From {
            {"/SRV/", New List(Of String) From {".tmp"}},
            {"/data", New List(Of String)}})
        Assert.True(svc.isPathExclude("/mnt/srv/data/a.tmp"))
        ' The first key matches but does not list ".log", so the second key is never tried.
        Assert.False(svc.isPathExclude("/mnt/srv/data/a.log"))
        Assert.True(svc.isPathExclude("/mnt/data/a.log"))
    End Sub

    <Fact>
    Public Sub APlainFileIsNoSQLMimeType()
        ' This runtime maps no extension to a MIME type holding "sql", so only the plain case is tried.
        Dim svc As Service = ServiceWithIgnored(New Dictionary(Of String, List(Of String)))
        Assert.False(CBool(GetType(Service).GetMethod("RexSQLMatchMimeType", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(svc, {"/srv/a.txt"})))
    End Sub

    <Fact>
    Public Sub VirusFoundIsReadAsTheVirusCount()
        ' UpdateScanStats's type names are hidden values (all ""), so its first branch takes every
        ' call and never reaches VirusFound; the counters are tried on LoggerStatsClam itself.
        Dim stats As New LoggerStatsClam
        stats.VirusFound()
        stats.VirusFound()
        Assert.Equal(2.0, stats.ScanStatsVirus)
        Assert.Equal(0.0, stats.ScanStatsDeleted)
    End Sub

End Class
