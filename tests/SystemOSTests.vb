Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' xUnit builds a new instance for each test and calls Dispose after it, so createdKeys only ever
''' holds keys made by that one test.
''' </summary>
Public Class SystemOSTests
    Implements IDisposable

    Private ReadOnly createdKeys As New List(Of String)

    ''' <summary>
    ''' Opens (creating if needed) a machine key; keys this test created are removed afterwards.
    ''' </summary>
    Private Function MachineKey(path As String) As RegistryKey
        ' A path is recorded only when the key was missing, so Dispose never deletes keys that
        ' existed before the test.
        If Registry.LocalMachine.OpenSubKey(path) Is Nothing Then createdKeys.Add(path)
        ' CreateSubKey opens an existing key for writing or creates it; the caller owns the
        ' returned key and must dispose it.
        Return Registry.LocalMachine.CreateSubKey(path)
    End Function

    ''' <summary>
    ''' SystemOS.Windows reads these keys when first used.
    ''' </summary>
    Private Sub WindowsKeys()
        ' Disposed at once, since only the keys' existence matters here.
        MachineKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion").Dispose()
        MachineKey("SYSTEM\CurrentControlSet\Control\ProductOptions").Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each path As String In createdKeys
            ' False stops a path from throwing when it is already gone, for example when it was
            ' removed with a parent key deleted earlier.
            Registry.LocalMachine.DeleteSubKeyTree(path, False)
        Next
    End Sub

    <Fact>
    Public Sub UnixDatesGoBothWaysAndRefuseDatesBefore1970()
        ' One day after the epoch is 86400 seconds.
        Assert.Equal(86400UI, SystemOS.ConvertDateToUnix(New DateTime(1970, 1, 2)))
        Assert.Equal(New DateTime(2023, 11, 14, 22, 13, 20), SystemOS.ConvertUnixToDate(1700000000UI))
        Assert.Equal(1700000000UI, SystemOS.ConvertDateToUnix(SystemOS.ConvertUnixToDate(1700000000UI)))
        ' A date before 1970 gives a negative second count, which the unsigned result cannot hold,
        ' so an OverflowException is raised.
        Assert.Throws(Of OverflowException)(Sub() SystemOS.ConvertDateToUnix(New DateTime(1969, 12, 31)))
    End Sub

    <Fact>
    Public Sub HashIsLowercaseMD5OfTheAsciiBytes()
        ' The result is the 32-character lowercase hex form of the digest.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", SystemOS.Hash("abc"))
        ' Non-ASCII characters encode as "?", so they hash alike.
        Assert.Equal(SystemOS.Hash("?"), SystemOS.Hash("é"))
    End Sub

    <Fact>
    Public Sub ServicePathDropsQuotesArgumentsAndTheNTPrefixAndEndsItsFolderWithABackslash()
        Const name As String = "ElriZoTestService"
        ' GetPath closes the key, and Mono shares one handle a key path, so each value is
        ' written through a key opened afresh.
        Dim imagePath = Function(value As String) As String
                            Using k As RegistryKey = MachineKey("SYSTEM\CurrentControlSet\Services\" & name)
                                k.SetValue("ImagePath", value)
                            End Using
                            ' With True, GetPath returns the executable's path; without it, as
                            ' asserted below, it returns the executable's folder.
                            Return SystemOS.Services.GetPath(name, True)
                        End Function
        ' In a quoted path, the quotes and everything after the closing quote are dropped.
        Assert.Equal("C:\App\svc.exe", imagePath("""C:\App\svc.exe"" -run"))
        ' An unquoted path is kept whole, arguments included.
        Assert.Equal("C:\App\svc.exe -k net", imagePath("C:\App\svc.exe -k net"))
        ' The "\??\" prefix is removed.
        Assert.Equal("C:\Drivers\x.sys", imagePath("\??\C:\Drivers\x.sys"))
        ' A service with no key gives an empty string rather than an error.
        Assert.Equal(String.Empty, SystemOS.Services.GetPath(name & "Missing", True))
        ' The folder ends with a backslash also when its name holds no dot.
        imagePath("""C:\Program Files\App\svc.exe"" -run")
        Assert.EndsWith("App\", SystemOS.Services.GetPath(name))
    End Sub

    <Fact>
    Public Sub BiosNamesTheFirstKnownPlatformAndIsVMFollowsIt()
        Using k As RegistryKey = MachineKey("SYSTEM\ControlSet001\Control\SystemInformation")
            k.SetValue("BIOSManufacturer", "Dell Inc.")
            k.SetValue("SystemManufacturer", "innotek GmbH")
            ' Either manufacturer value can name a virtual platform, and IsVM is true whenever
            ' BIOS names one.
            Assert.Equal("innotek GmbH", SystemOS.Machine.BIOS())
            Assert.True(SystemOS.Machine.IsVM())
            ' VMware is checked before VirtualBox.
            k.SetValue("BIOSManufacturer", "VMware, Inc.")
            Assert.Equal("VMware, Inc.", SystemOS.Machine.BIOS())
            k.SetValue("BIOSManufacturer", "Dell Inc.")
            k.SetValue("SystemManufacturer", "Dell Inc.")
            ' When no known platform matches, the literal text "Null" is returned and IsVM is
            ' false.
            Assert.Equal("Null", SystemOS.Machine.BIOS())
            Assert.False(SystemOS.Machine.IsVM())
        End Using
    End Sub

    <Theory>
    <InlineData(461814, "4.7.2")>
    <InlineData(461813, "4.7.1")>
    <InlineData(460797, "4.6.2")>
    <InlineData(378389, "4.5")>
    <InlineData(378388, "")>
    Public Sub NetFrameVersionMapsReleaseThresholds(release As Integer, expected As String)
        ' Makes sure the keys SystemOS.Windows reads on first use exist.
        WindowsKeys()
        ' .NET 4.5 and later write Release under v4\Full; there is no v4.5 key.
        Using k As RegistryKey = MachineKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full")
            ' The thresholds tested: 461814 maps to 4.7.2 and one less to 4.7.1; 378389 is the
            ' lowest mapped value (4.5), and 378388 gives an empty string.
            k.SetValue("Release", release)
        End Using
        Assert.Equal(expected, SystemOS.Windows.NetFrameVersion())
        ' In every case tested, NetFrameIsLastInstalled is true exactly when a version was found.
        Assert.Equal(expected <> "", SystemOS.Windows.NetFrameIsLastInstalled())
    End Sub

    <Theory>
    <InlineData(10, "6.3", "17763", SystemOS.Windows.TypeWindowsDesktopVersion.Windows10, SystemOS.Windows.TypeWindowsServerVersion.Windows2019)>
    <InlineData(10, "6.3", "20348", SystemOS.Windows.TypeWindowsDesktopVersion.Windows10, SystemOS.Windows.TypeWindowsServerVersion.Windows2022)>
    <InlineData(10, "6.3", "26100", SystemOS.Windows.TypeWindowsDesktopVersion.Windows11, SystemOS.Windows.TypeWindowsServerVersion.Windows2025)>
    <InlineData(0, "6.1", "7601", SystemOS.Windows.TypeWindowsDesktopVersion.Windows7, SystemOS.Windows.TypeWindowsServerVersion.Windows2008R2)>
    Public Sub WindowsVersionFollowsTheVersionNumbersOrTextAndTheBuild(major As Integer, currentVersion As String, build As String,
                                                                      desktop As SystemOS.Windows.TypeWindowsDesktopVersion,
                                                                      server As SystemOS.Windows.TypeWindowsServerVersion)
        WindowsKeys()
        ' Windows before 10 writes no number values, only the CurrentVersion text.
        Using k As RegistryKey = MachineKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
            k.SetValue("CurrentVersion", currentVersion)
            k.SetValue("CurrentBuildNumber", build)
            ' A major of 0 marks the pre-10 case; False lets the deletes pass when the values are
            ' already absent.
            If major = 0 Then
                k.DeleteValue("CurrentMajorVersionNumber", False)
                k.DeleteValue("CurrentMinorVersionNumber", False)
            Else
                k.SetValue("CurrentMajorVersionNumber", major)
                k.SetValue("CurrentMinorVersionNumber", 0)
            End If
        End Using
        ' Both methods are private and shared, so they are reached through reflection; the boxed
        ' enum result is compared with the expected member.
        Dim version = Function(name As String) GetType(SystemOS.Windows).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
        ' With major 10, the build chooses the version: 17763 gives Windows10 and Windows2019,
        ' 20348 gives Windows2022, and 26100 gives Windows11 and Windows2025.
        Assert.Equal(desktop, version("GetDesktopVersion"))
        Assert.Equal(server, version("GetServerVersion"))
    End Sub

    <Fact>
    Public Sub StartupListNeedsNoRunServicesKey()
        WindowsKeys()
        ' Confirms the key is absent, so the test shows the list comes back empty instead of
        ' failing.
        Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\RunServices"))
        Assert.Empty(SystemOS.Windows.RunAppOnSartupList())
    End Sub

    <Fact>
    Public Sub CertificateFieldIsReadFromTheSignersSubject()
        ' A reference assembly that the build fetched, signed by Microsoft.
        Dim signed As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".nuget", "packages",
                                            "microsoft.netframework.referenceassemblies.net48", "1.0.3", "build", ".NETFramework", "v4.8", "System.dll")
        ' The second argument names a subject field: "o" gives the organization and "C" the
        ' country.
        Assert.Equal("Microsoft Corporation", SystemOS.File.GetCertificateFile(signed, "o"))
        Assert.Equal("US", SystemOS.File.GetCertificateFile(signed, "C"))
    End Sub

    <Fact>
    Public Sub ExeOutputIsReadWhileItRunsAndItsLimitEndsTheCall()
        ' More output than a pipe holds: the program ends only if it is read meanwhile.
        Dim run = Threading.Tasks.Task.Run(Function() SystemOS.CallExeAndWaitExit("seq", "100000"))
        ' Finishing within 30 seconds shows the output is read while the program runs, since
        ' otherwise the full pipe would block it.
        Assert.True(run.Wait(30000))
        ' The output ends with the last number and its newline, so nothing is cut off.
        Assert.EndsWith(vbLf & "100000" & vbLf, run.Result)
        Dim watch = Diagnostics.Stopwatch.StartNew()
        SystemOS.CallExeAndWaitExit("sleep", "20", "500")
        ' The "500" limit ends the wait long before the 20-second sleep would finish.
        Assert.True(watch.Elapsed < TimeSpan.FromSeconds(10))
    End Sub

    <Fact>
    Public Sub IsDirectoryOnlyForExistingFolders()
        ' GetTempFileName creates an empty file, so tmp exists but is not a folder.
        Dim tmp As String = Path.GetTempFileName()
        Try
            Assert.True(SystemOS.Paths.isDirectory(Path.GetTempPath()))
            Assert.False(SystemOS.Paths.isDirectory(tmp))
            Assert.False(SystemOS.Paths.isDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())))
        Finally
            IO.File.Delete(tmp)
        End Try
    End Sub

    <Fact>
    Public Sub FileSizeIsTheLengthOrZeroWhenMissing()
        Dim tmp As String = Path.GetTempFileName()
        Try
            IO.File.WriteAllBytes(tmp, New Byte() {1, 2, 3, 4, 5})
            Assert.Equal(5L, SystemOS.File.Size(tmp))
        Finally
            IO.File.Delete(tmp)
        End Try
        ' Once the file is deleted, Size returns 0 instead of throwing.
        Assert.Equal(0L, SystemOS.File.Size(tmp))
    End Sub

End Class
