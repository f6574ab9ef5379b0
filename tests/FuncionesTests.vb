Imports Microsoft.Win32

Public Class FuncionesTests

    ''' <summary>
    ''' Registry path under HKLM that the Plesk checks read; the tests create it and remove the
    ''' whole Software\Plesk tree in Finally blocks, so they need rights to write HKLM.
    ''' </summary>
    Private Const PleskKey As String = "Software\Plesk\PSA Config\Config"

    Private Shared Function NewFolder() As String
        ' A random name under the temp folder, ending in a separator, so callers build paths by
        ' plain concatenation such as root & "db/".
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub ResetConfClamWritesClamdAndFreshclamConf()
        Dim root As String = NewFolder()
        ' These settings are shared state; each run points them at a fresh folder, so the files
        ' checked below can only come from this call.
        Singletons.AppSettings.ClamDatabasePath = root & "db/"
        Singletons.AppSettings.ClamTempPath = root & "tmp/"
        Singletons.AppSettings.ClamConfigPath = root
        Singletons.AppSettings.ClamBinPath = root & "bin/"
        GlobalVariables.SurgemailRoot = root

        ResetConfClam()

        Dim clamd As String() = File.ReadAllLines(root & "clamd.conf")
        Assert.Contains("DatabaseDirectory " & root & "db/", clamd)
        Assert.Contains("TemporaryDirectory " & root & "tmp/", clamd)
        ' No LogFile setting is stored, so the default log under ClamBinPath is written.
        Assert.Contains("LogFile " & root & "bin/clamd.log", clamd)
        ' ResetConfClam must also create the database and temp folders, not just name them in the
        ' files.
        Assert.True(Directory.Exists(root & "db/") AndAlso Directory.Exists(root & "tmp/"))
        Dim freshclam As String() = File.ReadAllLines(root & "freshclam.conf")
        Assert.Contains("DatabaseDirectory " & root & "db/", freshclam)
        Assert.Contains("NotifyClamd " & root & "clamd.conf", freshclam)
    End Sub

    <Fact>
    Public Sub PleskExtSettingWritesThenReadsAValue()
        Dim root As String = NewFolder()
        Directory.CreateDirectory(root & "Dbase/Global/Backend")
        File.WriteAllText(root & "Dbase/Global/Backend/DataMail.xml", "{ ""SurgeMail_Host"" : ""old"", ""Mail"" : { ""Port"" : ""25"" }, ""Domains"" : [ ] }")
        ' SurgemailRoot is given without its trailing separator here, unlike the Clam test, so the
        ' test expects PleskExtSetting to add the separator before Dbase.
        GlobalVariables.SurgemailRoot = root.TrimEnd(Path.DirectorySeparatorChar)

        Assert.Equal("old", PleskExtSetting("SurgeMail_Host"))
        ' A dotted name walks into nested objects: "Mail.Port" reads Port inside Mail, giving
        ' "25".
        Assert.Equal("25", PleskExtSetting("Mail.Port"))
        ' A key absent from the file reads as an empty string, not as an error.
        Assert.Equal(String.Empty, PleskExtSetting("SurgeMail_Port"))
        ' The text written back lacks the outer wrapping, which comes from hidden strings, so
        ' only the write itself is checked.
        Assert.Equal("OK", PleskExtSetting("SurgeMail_Host", "localhost"))
        Assert.Contains("localhost", File.ReadAllText(root & "Dbase/Global/Backend/DataMail.xml"))
    End Sub

    <Fact>
    Public Sub IsPleskInstalledFollowsTheProductVersionValue()
        Try
            ' CreateSubKey opens the key if it exists and creates it otherwise; the value alone
            ' decides the check, as its removal below shows.
            Registry.LocalMachine.CreateSubKey(PleskKey).SetValue("PRODUCT_VERSION", "18.0")
            Assert.True(IsPleskInstalled())
            Registry.LocalMachine.OpenSubKey(PleskKey, True).DeleteValue("PRODUCT_VERSION")
            Assert.False(IsPleskInstalled())
        Finally
            ' False in DeleteSubKeyTree means no exception is thrown when the tree is already
            ' gone.
            Registry.LocalMachine.DeleteSubKeyTree("Software\Plesk", False)
        End Try
    End Sub

    <Fact>
    Public Sub DemoLicenceCountsAsExpiredOnlyWithinTenDaysOfItsDate()
        Dim root As String = NewFolder()
        Directory.CreateDirectory(root & "var/license")
        Try
            Registry.LocalMachine.CreateSubKey(PleskKey).SetValue("PRODUCT_ROOT_D", root)
            ' Three days ahead is inside the ten-day window, so the demo licence already counts as
            ' expired; sixty days ahead is outside it.
            WriteDemoLicence(root, Date.Today.AddDays(3))
            Assert.True(isExpiredPleskLicense())
            WriteDemoLicence(root, Date.Today.AddDays(60))
            Assert.False(isExpiredPleskLicense())
        Finally
            Registry.LocalMachine.DeleteSubKeyTree("Software\Plesk", False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the minimal key.xml the check reads, with an expiration date in yyyyMMdd form and a
    ''' number of Demo, under PRODUCT_ROOT_D/var/license.
    ''' </summary>
    Private Shared Sub WriteDemoLicence(root As String, expires As Date)
        File.WriteAllText(root & "var/license/key.xml",
            "<license><key name=""expiration-date""><value>" & expires.ToString("yyyyMMdd") & "</value></key>" &
            "<key name=""number""><value>Demo</value></key></license>")
    End Sub

End Class
