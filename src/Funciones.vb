' Helper functions that build folder paths from the plesk_dir and plesk_vhosts environment
' variables, from GetPleskVarPath, GetPleskTempPath and GetPleskInstallDir, and from registry
' values under HKEY_LOCAL_MACHINE. Most lookups return an empty string instead of throwing, so
' callers must test for empty. isExpiredPleskLicense reads the XML files in the license folder
' under the var path and reports whether a demo or type "1" license is within ten days of its
' expiration date.
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Configuration.Install
Imports System.IO
Imports System.Management
Imports System.Reflection
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Xml
Imports System.DirectoryServices.ActiveDirectory
Imports System.DirectoryServices.DirectoryServicesCOMException

Partial Public Module Funciones

    Function GetPleskAdminPath() As String

        ' The result is built by plain concatenation, so plesk_dir must end with a backslash. If
        ' the variable is unset, VB's & treats Nothing as empty and the result is just
        ' "admin\bin".
        Return Environment.GetEnvironmentVariable("plesk_dir") & "admin\bin"
    End Function

    Function GetPathVarFirewallManager() As String

        Dim vPath As String = GetPleskVarPath()

        If String.IsNullOrWhiteSpace(vPath) = True Then Return String.Empty

        ' Replace removes every occurrence of "var" in the path, not only the last folder name.
        vPath = vPath.Replace("var", String.Empty)

        ' The trimmed path is returned only when an Additional\FirewallManager folder exists
        ' beneath it.
        If Directory.Exists(vPath & "Additional\FirewallManager") = True Then
            Return vPath
        Else
            Return String.Empty
        End If
    End Function

    Function GetPathSetupFirewallManager() As String
        Try
            Dim rFirewallManager As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\SharedAccess\Parameters\FirewallPolicy\RestrictedServices\Static\System")

            If rFirewallManager Is Nothing Then Return String.Empty

            Dim vPath As Object = rFirewallManager.GetValue("ImagePath")

            ' The ImagePath value comes back as Object and is used as a path only when it is
            ' non-blank and names an existing directory.
            If String.IsNullOrWhiteSpace(vPath) = True Then Return String.Empty

            If Directory.Exists(vPath) = True Then
                Return vPath
            Else
                Return String.Empty
            End If

        Catch ex As Exception
            ' Failures are logged at Information level, and callers get the same empty string as
            ' for a missing key.
            WriteToEvent(ex.ToString(), EventLogEntryType.Information)
            Return String.Empty
        End Try
    End Function

    Function GetPathSetup() As String

        Return GetAppPath() & "setup"
    End Function

    Function GetPathTemp() As String
        Dim vPath As String = GetPleskTempPath()

        If String.IsNullOrWhiteSpace(vPath) = False Then

            If vPath.EndsWith("temp") = False Then
                vPath = vPath & "temp"
            End If
        End If

        ' On 64-bit systems the value computed above is discarded, and the path comes from
        ' plesk_dir instead.
        If Is64Bit() = True Then vPath = Environment.GetEnvironmentVariable("plesk_dir") & "temp"

        Return vPath
    End Function

    Function GetPathTempLog() As String
        Dim vPath As String = GetPleskTempPath()

        If String.IsNullOrWhiteSpace(vPath) = False Then

            If vPath.EndsWith("temp") = False Then
                vPath = vPath & "temp"
            End If
        End If

        ' This matches GetPathTemp, except that on 64-bit systems it uses GetPleskInstallDir
        ' rather than plesk_dir.
        If Is64Bit() = True Then vPath = GetPleskInstallDir() & "temp"

        Return vPath
    End Function

    Function GetPathBin() As String
        Return Environment.GetEnvironmentVariable("plesk_dir") & "bin\clamav"
    End Function

    Function GetPathVar() As String
        Return Environment.GetEnvironmentVariable("plesk_dir") & "var\clamav"
    End Function

    Function GetPathDomains() As String
        Return Environment.GetEnvironmentVariable("plesk_vhosts") & "temp"
    End Function

    Function MailEnableSetting(setting As String) As String
        Try
            ' The Boolean argument of OpenSubKey is the writable flag, so the key is opened for
            ' writing whenever Is64Bit() is True. The Wow6432Node location is tried first, then
            ' the plain SOFTWARE location.
            Dim rMailEnableSERVER As RegistryKey = Registry.LocalMachine.OpenSubKey(Path.Combine(Path.Combine("SOFTWARE", "Wow6432Node"), "Mail Enable"), Is64Bit())

            If rMailEnableSERVER Is Nothing Then
                rMailEnableSERVER = Registry.LocalMachine.OpenSubKey(Path.Combine("SOFTWARE", "Mail Enable"), is64bit())
            End If

            ' If neither key exists, this call throws, and the Catch turns that into an empty
            ' string.
            Return Convert.ToString(rMailEnableSERVER.GetValue(setting))

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Function MailEnableAppPath() As String
        Try
            Dim rMailEnableSERVER As RegistryKey = Registry.LocalMachine.OpenSubKey(Path.Combine(Path.Combine("SOFTWARE", "Wow6432Node"), "Mail Enable"), Is64Bit())

            If rMailEnableSERVER Is Nothing Then
                rMailEnableSERVER = Registry.LocalMachine.OpenSubKey(Path.Combine("SOFTWARE", "Mail Enable"), is64bit())
            End If

            ' A missing AppPath value yields "" through the GetValue default, while a missing key
            ' reaches the Catch.
            Return CStr(rMailEnableSERVER.GetValue("AppPath", ""))
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Function isExpiredPleskLicense() As Boolean
        Try
            Dim vPathLicense As String = Path.Combine(GetPleskVarPath(), "license")

            If Directory.Exists(vPathLicense) = False Then Return False

            ' Each file in the license folder is parsed in turn. The first file that has a demo
            ' number or expiration type "1" decides the result.
            For Each Archivo As FileInfo In (New DirectoryInfo(vPathLicense)).GetFiles()
                Dim vNumber As String = Nothing
                Dim vExpirationType As String = Nothing
                Dim vExpirationDate As String = Nothing

                Using dReader As XmlReader = New XmlTextReader(Path.Combine(vPathLicense, Archivo.Name))
                    Do While dReader.Read()
                        If dReader.IsStartElement() Then

                            If dReader.Name = "key" AndAlso dReader.GetAttribute("name") = "number" Then
                                ' When the first ReadString returns only whitespace, the reader
                                ' advances one node and reads again. Blank results end up as
                                ' Nothing.
                                vNumber = dReader.ReadString()
                                If String.IsNullOrWhiteSpace(vNumber) Then _
                                    dReader.Read()

                                vNumber = dReader.ReadString()
                                If String.IsNullOrWhiteSpace(vNumber) Then
                                    vNumber = Nothing
                                End If
                            End If

                            If dReader.Name = "key" AndAlso dReader.GetAttribute("name") = "expiration-type" Then
                                vExpirationType = dReader.ReadString()
                                If String.IsNullOrWhiteSpace(vExpirationType) Then _
                                    dReader.Read()

                                vExpirationType = dReader.ReadString()
                                If String.IsNullOrWhiteSpace(vExpirationType) Then
                                    vExpirationType = Nothing
                                End If

                            End If

                            If dReader.Name = "key" AndAlso dReader.GetAttribute("name") = "expiration-date" Then
                                vExpirationDate = dReader.ReadString()
                                If String.IsNullOrWhiteSpace(vExpirationDate) Then _
                                    dReader.Read()

                                vExpirationDate = dReader.ReadString()
                                If String.IsNullOrWhiteSpace(vExpirationDate) Then
                                    vExpirationDate = Nothing
                                End If
                            End If

                        End If
                        ' Scanning of this file stops as soon as both the number and the
                        ' expiration type hold text.
                        If String.IsNullOrWhiteSpace(vNumber) = 0 And String.IsNullOrWhiteSpace(vExpirationType) = 0 Then Exit Do
                    Loop
                End Using

                ' A file with neither a number nor an expiration type ends the scan of the whole
                ' folder, and the function returns False.
                If String.IsNullOrWhiteSpace(vNumber) = True And String.IsNullOrWhiteSpace(vExpirationType) = True Then _
                    Exit For

                If vNumber = "Demo" OrElse vExpirationType.ToLower = "1" Then

                    ' The expiration date is read as yyyyMMdd: characters 0–3 are the year, 4–5
                    ' the month and 6–7 the day, each converted implicitly to Integer.
                    Dim vExpirationDay As New DateTime(vExpirationDate.Substring(0, 4), vExpirationDate.Substring(4, 2), vExpirationDate.Substring(6, 2))

                    ' The license counts as expired from ten days before its expiration day
                    ' onward. For example, if it expires in 5 days, day minus 10 is already in the
                    ' past, so the result is True.
                    If vExpirationDay.AddDays(-10) < Date.Now() Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Next
            Return False

        Catch ex As Exception
            WriteToEvent(ex.ToString(), EventLogEntryType.Information)
            ' Any parse or I/O failure is logged and reported as an expired license.
            Return True
        End Try

    End Function

End Module
