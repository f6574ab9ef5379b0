Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Partial Public Module Funciones

    ''' <summary>
    ''' The program's folder, with a trailing separator.
    ''' </summary>
    Function GetAppPath() As String
        Return Singletons.AppSettings.ApplicationPath
    End Function

    ''' <summary>
    ''' The program file itself when withExe is True, otherwise its folder with a trailing
    ''' separator (as SystemOS.Services.GetPath does for a service).
    ''' </summary>
    Function GetProgramPath(pathfile As String, withExe As Boolean) As String
        Return If(withExe, pathfile, Path.GetDirectoryName(pathfile) & Path.DirectorySeparatorChar)
    End Function

    Function GetConfigFolder() As String
        Return GetAppPath()
    End Function

    ReadOnly Property ConfigurationPath As String
        Get
            Return GetAppPath().TrimEnd(Path.DirectorySeparatorChar)
        End Get
    End Property

    ''' <summary>
    ''' Turns the backslashes of a path into this system's separator.
    ''' </summary>
    Function DoSlash(pathfile As String) As String
        Return pathfile.Replace("\"c, Path.DirectorySeparatorChar)
    End Function

    Function BuildPath(folder As String, name As String) As String
        Return Path.Combine(folder, name)
    End Function

    Function FileExists(pathfile As String) As Boolean
        Return File.Exists(pathfile)
    End Function

    Function ReadTextFile(pathfile As String, Optional encode As Encoding = Nothing) As String
        Return ReadFileandClose(pathfile, encode)
    End Function

    ''' <summary>
    ''' ISO-8859-1, or the system's default encoding when iso is False.
    ''' </summary>
    Function GetISO(Optional iso As Boolean = True) As Encoding
        Return If(iso, Encoding.GetEncoding("ISO-8859-1"), Encoding.Default)
    End Function

    ''' <summary>
    ''' Nothing, an empty string or only white space.
    ''' </summary>
    Function IsEmpty(value As Object) As Boolean
        Return value Is Nothing OrElse String.IsNullOrWhiteSpace(value.ToString())
    End Function

    ''' <summary>
    ''' Writes text as UTF-8 without a byte order mark, replacing the file; hidden then hides it.
    ''' </summary>
    Sub FileSaverUTF8(pathfile As String, text As String, hidden As Boolean)
        ' OpenOrCreate and SetLength rather than Create, which Windows refuses on a hidden file.
        Using fs As New FileStream(pathfile, FileMode.OpenOrCreate, FileAccess.Write)
            fs.SetLength(0)
            Using sw As New StreamWriter(fs, New UTF8Encoding(False))
                sw.Write(text)
            End Using
        End Using
        If hidden Then SystemOS.File.SetHideAttribute(pathfile)
    End Sub

    ''' <summary>
    ''' Starts the settings text that RestoreSettings fills in.
    ''' </summary>
    Function vbBuildFlexConfig() As StringBuilder
        Return New StringBuilder()
    End Function

    Function Is64Bit() As Boolean
        Return Environment.Is64BitOperatingSystem
    End Function

    ''' <summary>
    ''' Plesk's folder (PRODUCT_ROOT_D of its registry configuration, ending in a backslash), or
    ''' an empty string.
    ''' </summary>
    Function GetPleskInstallDir() As String
        Try
            Dim registrokey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Plesk\PSA Config\Config", False)
            If registrokey Is Nothing Then
                registrokey = Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node\Plesk\PSA Config\Config", False)
            End If
            Return CStr(registrokey.GetValue("PRODUCT_ROOT_D", String.Empty))
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Function GetPleskVarPath() As String
        Dim installDir As String = GetPleskInstallDir()
        Return If(installDir = String.Empty, String.Empty, installDir & "var")
    End Function

    Function GetPleskTempPath() As String
        Dim installDir As String = GetPleskInstallDir()
        Return If(installDir = String.Empty, String.Empty, installDir & "temp")
    End Function

    ''' <summary>
    ''' The version check applies when MailEnable reports a version.
    ''' </summary>
    Function IsVersionCheckEnabled() As Boolean
        Return Not String.IsNullOrWhiteSpace(MailEnableVersion())
    End Function

    Function CreateHttp(Method_Or_URL As String) As HttpManager
        Return New HttpManager(Method_Or_URL)
    End Function

    Function SurgeMailRunning() As Boolean
        Return SystemOS.Services.IsRunning("surgemail")
    End Function

    ''' <summary>
    ''' True when something answers on SurgeMail's configured host and port.
    ''' </summary>
    Function SurgeMailConfigured(host As String, port As Integer) As Boolean
        Try
            Using client As New Net.Sockets.TcpClient()
                client.Connect(host, port)
                Return client.Connected
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
