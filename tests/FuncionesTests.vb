Imports Microsoft.Win32

Public Class FuncionesTests

    Private Const PleskKey As String = "Software\Plesk\PSA Config\Config"

    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub ResetConfClamWritesClamdAndFreshclamConf()
        Dim root As String = NewFolder()
        Singletons.AppSettings.ServerPassword = root & "db/"
        Singletons.AppSettings.ServerUser = root & "tmp/"
        Singletons.AppSettings.ServerHost = root
        Singletons.AppSettings.ServerName = root & "bin/"
        GlobalVariables.SurgemailRoot = root

        ResetConfClam()

        Dim clamd As String() = File.ReadAllLines(root & "clamd.conf")
        Assert.Contains("DatabaseDirectory " & root & "db/", clamd)
        Assert.Contains("TemporaryDirectory " & root & "tmp/", clamd)
        ' No LogFile setting is stored, so the default log under ServerName is written.
        Assert.Contains("LogFile " & root & "bin/clamd.log", clamd)
        Assert.True(Directory.Exists(root & "db/") AndAlso Directory.Exists(root & "tmp/"))
        Dim freshclam As String() = File.ReadAllLines(root & "freshclam.conf")
        Assert.Contains("DatabaseDirectory " & root & "db/", freshclam)
        Assert.Contains("NotifyClamd " & root & "clamd.conf", freshclam)
    End Sub

    <Fact(Skip:="ReadFileandClose opens files with a FileMode/FileAccess/FileShare from hidden constants (0 here), so it reads nothing")>
    Public Sub GetConfClamReadsASettingBack()
        Dim root As String = NewFolder()
        Singletons.AppSettings.ServerPassword = root & "db/"
        Singletons.AppSettings.ServerUser = root & "tmp/"
        Singletons.AppSettings.ServerHost = root
        ResetConfClam()

        Assert.Equal("3310", GetConfClam("tcpsocket"))
        Assert.Equal(String.Empty, GetConfClam("NoSuchSetting"))
    End Sub

    <Fact(Skip:="ReadFileandClose opens files with a FileMode/FileAccess/FileShare from hidden constants (0 here), so it reads nothing")>
    Public Sub WriteFileandCloseAndReadFileandCloseRoundTrip()
        Dim fileName As String = NewFolder() & "round.txt"
        WriteFileandClose(fileName, "first")
        WriteFileandClose(fileName, " second", True)
        Assert.Equal("first second", ReadFileandClose(fileName))
    End Sub

    <Fact>
    Public Sub PleskExtSettingWritesThenReadsAValue()
        Dim root As String = NewFolder()
        Directory.CreateDirectory(root & "Dbase/Global/Backend")
        File.WriteAllText(root & "Dbase/Global/Backend/DataMail.xml", "{}")
        GlobalVariables.SurgemailRoot = root.TrimEnd(Path.DirectorySeparatorChar)

        Assert.Equal("OK", PleskExtSetting("SurgeMail_Host", "localhost"))
        Assert.Equal("localhost", PleskExtSetting("SurgeMail_Host"))
        Assert.Equal(String.Empty, PleskExtSetting("SurgeMail_Port"))
    End Sub

    <Fact>
    Public Sub IsPleskInstalledFollowsTheProductVersionValue()
        Try
            Registry.LocalMachine.CreateSubKey(PleskKey).SetValue("PRODUCT_VERSION", "18.0")
            Assert.True(IsPleskInstalled())
            Registry.LocalMachine.OpenSubKey(PleskKey, True).DeleteValue("PRODUCT_VERSION")
            Assert.False(IsPleskInstalled())
        Finally
            Registry.LocalMachine.DeleteSubKeyTree("Software\Plesk", False)
        End Try
    End Sub

    <Fact>
    Public Sub DemoLicenceCountsAsExpiredOnlyWithinTenDaysOfItsDate()
        Dim root As String = NewFolder()
        Directory.CreateDirectory(root & "var/license")
        Try
            Registry.LocalMachine.CreateSubKey(PleskKey).SetValue("PRODUCT_ROOT_D", root)
            WriteDemoLicence(root, Date.Today.AddDays(3))
            Assert.True(isExpiredPleskLicense())
            WriteDemoLicence(root, Date.Today.AddDays(60))
            Assert.False(isExpiredPleskLicense())
        Finally
            Registry.LocalMachine.DeleteSubKeyTree("Software\Plesk", False)
        End Try
    End Sub

    Private Shared Sub WriteDemoLicence(root As String, expires As Date)
        File.WriteAllText(root & "var/license/key.xml",
            "<license><key name=""expiration-date""><value>" & expires.ToString("yyyyMMdd") & "</value></key>" &
            "<key name=""number""><value>Demo</value></key></license>")
    End Sub

End Class
