Imports Microsoft.Win32

Public Class SystemOSTests
    Implements IDisposable

    Private ReadOnly createdKeys As New List(Of String)

    ''' <summary>
    ''' Opens (creating if needed) a machine key; keys this test created are removed afterwards.
    ''' </summary>
    Private Function MachineKey(path As String) As RegistryKey
        If Registry.LocalMachine.OpenSubKey(path) Is Nothing Then createdKeys.Add(path)
        Return Registry.LocalMachine.CreateSubKey(path)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each path As String In createdKeys
            Registry.LocalMachine.DeleteSubKeyTree(path, False)
        Next
    End Sub

    <Fact>
    Public Sub UnixDatesGoBothWaysAndRefuseDatesBefore1970()
        Assert.Equal(86400UI, SystemOS.ConvertDateToUnix(New DateTime(1970, 1, 2)))
        Assert.Equal(New DateTime(2023, 11, 14, 22, 13, 20), SystemOS.ConvertUnixToDate(1700000000UI))
        Assert.Equal(1700000000UI, SystemOS.ConvertDateToUnix(SystemOS.ConvertUnixToDate(1700000000UI)))
        Assert.Throws(Of OverflowException)(Sub() SystemOS.ConvertDateToUnix(New DateTime(1969, 12, 31)))
    End Sub

    <Fact>
    Public Sub HashIsLowercaseMD5OfTheAsciiBytes()
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", SystemOS.Hash("abc"))
        ' Non-ASCII characters encode as "?", so they hash alike.
        Assert.Equal(SystemOS.Hash("?"), SystemOS.Hash("é"))
    End Sub

    <Fact>
    Public Sub ServicePathDropsQuotesArgumentsAndTheNTPrefix()
        Const name As String = "ElriZoTestService"
        ' GetPath closes the key, and Mono shares one handle a key path, so each value is
        ' written through a key opened afresh.
        Dim imagePath = Function(value As String) As String
                            Using k As RegistryKey = MachineKey("SYSTEM\CurrentControlSet\Services\" & name)
                                k.SetValue("ImagePath", value)
                            End Using
                            Return SystemOS.Services.GetPath(name, True)
                        End Function
        Assert.Equal("C:\App\svc.exe", imagePath("""C:\App\svc.exe"" -run"))
        Assert.Equal("C:\App\svc.exe -k net", imagePath("C:\App\svc.exe -k net"))
        Assert.Equal("C:\Drivers\x.sys", imagePath("\??\C:\Drivers\x.sys"))
        Assert.Equal(String.Empty, SystemOS.Services.GetPath(name & "Missing", True))
    End Sub

    <Fact>
    Public Sub BiosNamesTheFirstKnownPlatformAndIsVMFollowsIt()
        Using k As RegistryKey = MachineKey("SYSTEM\ControlSet001\Control\SystemInformation")
            k.SetValue("BIOSManufacturer", "Dell Inc.")
            k.SetValue("SystemManufacturer", "innotek GmbH")
            Assert.Equal("innotek GmbH", SystemOS.Machine.BIOS())
            Assert.True(SystemOS.Machine.IsVM())
            ' VMware is checked before VirtualBox.
            k.SetValue("BIOSManufacturer", "VMware, Inc.")
            Assert.Equal("VMware, Inc.", SystemOS.Machine.BIOS())
            k.SetValue("BIOSManufacturer", "Dell Inc.")
            k.SetValue("SystemManufacturer", "Dell Inc.")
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
        ' SystemOS.Windows reads these keys when first used.
        MachineKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion").Dispose()
        MachineKey("SYSTEM\CurrentControlSet\Control\ProductOptions").Dispose()
        MachineKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full").Dispose()
        Using k As RegistryKey = MachineKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4.5")
            k.SetValue("Release", release)
        End Using
        Assert.Equal(expected, SystemOS.Windows.NetFrameVersion())
    End Sub

    <Fact>
    Public Sub IsDirectoryOnlyForExistingFolders()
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
        Assert.Equal(0L, SystemOS.File.Size(tmp))
    End Sub

End Class
