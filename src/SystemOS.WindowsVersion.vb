' Reads values under HKEY_LOCAL_MACHINE to report the installed .NET Framework 4.5+ release, the
' SQL Server client tools state, and the Windows product type and release, and measures file
' sizes. Each reader opens its key read-only, turns stored values into integers, strings or
' Version objects, and maps them through ordered threshold or Select Case checks onto the enums
' declared at the end of the Windows class. The two .NET helpers and the file size helper catch
' exceptions and answer False, an empty string or 0. The Windows version readers and IsUpdatedOn
' have no handler, so a missing key or unreadable value throws to the caller. No state is kept
' between calls; each method reads the registry afresh.
Imports Microsoft.Win32
Imports System.IO

Partial Public Class SystemOS


    Partial Public Class Windows

        ''' <summary>
        ''' Verifica se existe pelo menos uma versão de 4.5 ou superior instalada no windows
        ''' </summary>
        Public Shared Function NetFrameIsLastInstalled() As Boolean
            ' The Try turns any failure, such as a registry permission error or a Release value
            ' that cannot convert to Integer, into False.
            Try
                ' Full is preferred; Client is opened only when Full is absent.
                Dim key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\", False)
                If (key Is Nothing) Then
                    key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Client\", False)
                End If
                If (key Is Nothing) Then
                    Return False
                End If

                ' The v4 key above only decides whether to go on. Release is read from the
                ' v4 Full key, where .NET 4.5 and later write it, or the v4 Client key.
                key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\", False)
                If (key Is Nothing) Then
                    key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Client\", False)
                End If
                If (key Is Nothing) Then
                    Return False
                End If

                ' CInt of a missing Release (Nothing) gives 0, so a v4 key without Release fails
                ' the check. 378389 is the same floor as the last branch of NetFrameVersion, so
                ' this returns True exactly when that method would return a version name; for
                ' example Release 461814 passes.
                If CInt(key.GetValue("Release")) >= 378389 Then
                    key.Close()
                    Return True
                End If

                ' Reached when Release is below the 4.5 floor.
                Return False
            Catch
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Obtém a versão 4.5 ou superior do .NET Framework instalada no windows
        ''' </summary>
        Public Shared Function NetFrameVersion() As String
            ' Any exception, including a Release value that is not numeric, yields an empty string
            ' instead of a version name.
            Try
                Dim key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\", False)
                If (key Is Nothing) Then
                    key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Client\", False)
                End If
                If (key Is Nothing) Then
                    Return String.Empty
                End If

                key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\", False)
                If (key Is Nothing) Then
                    key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Client\", False)
                End If
                If (key Is Nothing) Then
                    Return String.Empty
                End If

                ' A missing Release converts to 0 and falls through every branch below.
                Dim value = CInt(key.GetValue("Release"))
                key.Close()
                key.Dispose()
                ' The branches run from the highest threshold down, so the first match is the
                ' newest version whose floor the value reaches; reordering them would misreport.
                ' Example: Release 394806 fails 461814, 461308 and 460798, then passes 394802 and
                ' returns "4.6.2". Any value above 461814 also returns "4.7.2", the newest name
                ' listed.
                If value >= 461814 Then
                    Return "4.7.2"
                ElseIf value >= 461308 Then
                    Return "4.7.1"
                ElseIf value >= 460798 Then
                    Return "4.7"
                ElseIf value >= 394802 Then
                    Return "4.6.2"
                ElseIf value >= 394254 Then
                    Return "4.6.1"
                ElseIf value >= 393295 Then
                    Return "4.6"
                ElseIf value >= 379893 Then
                    Return "4.5.2"
                ElseIf value >= 378675 Then
                    Return "4.5.1"
                ElseIf value >= 378389 Then
                    Return "4.5"
                End If

                ' Reached for a Release below 378389, including the 0 from a missing value.
                Return String.Empty
            Catch
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Starts from False and sets True in only two cases: a SQLServer2014 component entry whose
        ''' client tools CurrentVersion is below 12.0.2500, or, when no SQLServer2014 subkey exists,
        ''' a SQLServer2012 InstalledInstanceId between 1100 and 1500 inclusive. Any missing key or
        ''' value along the way leaves False. There is no Try, so a value that Version.Parse or CInt
        ''' cannot read throws to the caller.
        ''' </summary>
        Public Shared Function IsUpdatedOn() As Boolean
            Dim result As Boolean = False
            Dim key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\ComponentDetect")
            If (Not IsNothing(key)) Then
                Dim subKey = key.OpenSubKey("SQLServer2014")
                If (Not IsNothing(subKey)) Then
                    ' The instance id read here is inserted into the SQL Server path to reach that
                    ' instance's ClientSetup key.
                    Dim productId = subKey.GetValue("InstalledInstanceId", Nothing)
                    If (Not IsNothing(productId)) Then
                        Dim subKeyUpdate = Registry.LocalMachine.OpenSubKey($"SOFTWARE\Microsoft\Microsoft SQL Server\{productId}\Tools\ClientSetup")
                        If (Not IsNothing(subKeyUpdate)) Then
                            Dim productVersion = subKeyUpdate.GetValue("CurrentVersion", Nothing)
                            If (Not IsNothing(productVersion)) Then
                                ' Result becomes True only when the comparison is False, that is,
                                ' when the recorded version is lower. Example: "12.0.2000" is
                                ' below "12.0.2500", so result becomes True; "12.0.4100" leaves it
                                ' False.
                                If (CBool(Version.Parse(productVersion) >= Version.Parse("12.0.2500"))) = False Then
                                    result = True
                                End If
                            End If
                        End If
                    End If
                Else
                    subKey = key.OpenSubKey("SQLServer2012")
                    If (Not IsNothing(subKey)) Then
                        ' CInt of a missing value gives 0, which lies outside the accepted range
                        ' and leaves False.
                        Dim productVersion As Integer = CInt(subKey.GetValue("InstalledInstanceId", Nothing))
                        If (productVersion >= 1100) AndAlso (productVersion <= 1500) Then
                            result = True
                        End If
                    End If
                End If
            End If
            ' Key is Nothing when the ComponentDetect key does not exist, hence the check before
            ' Dispose.
            If (Not IsNothing(key)) Then key.Dispose()
            Return result
        End Function

        ''' <summary>
        ''' Maps the registry's major, minor and build numbers onto the server release enum.
        ''' Example: CurrentMajorVersionNumber 10 with CurrentBuildNumber "20348" gives Windows2022;
        ''' an older system with only CurrentVersion "6.3" gives major 6, minor 3 and so
        ''' Windows2012R2.
        ''' </summary>
        Private Shared Function GetServerVersion() As TypeWindowsServerVersion
            Dim key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
            ' The CurrentVersion key must exist, or this throws. Windows before 10 has no number
            ' values, only the CurrentVersion text ("6.1"); without that too, 0 ends as Unknown.
            Dim version() As String = Split(CStr(key.GetValue("CurrentVersion", "0.0")), ".")
            Dim major As Integer = CInt(key.GetValue("CurrentMajorVersionNumber", version(0)))
            Dim minor As Integer = CInt(key.GetValue("CurrentMinorVersionNumber", version(1)))
            ' CurrentBuildNumber is read as text and CLng converts it; a missing value converts to
            ' 0, which makes major 10 fall through to Unknown.
            Dim build As Long = CLng((key.GetValue("CurrentBuildNumber")))
            key.Dispose()
            Select Case major
                Case 4
                    Return TypeWindowsServerVersion.WindowsNT40
                ' Major 5 with a minor other than 0 or 2, such as 1, matches neither branch and
                ' ends as Unknown.
                Case 5
                    If (minor = 0) Then
                        Return TypeWindowsServerVersion.Windows2000
                    ElseIf (minor = 2) Then
                        Return TypeWindowsServerVersion.Windows2003
                    End If
                Case 6
                    If (minor = 0) Then
                        Return TypeWindowsServerVersion.Windows2008
                    ElseIf (minor = 1) Then
                        Return TypeWindowsServerVersion.Windows2008R2
                    ElseIf (minor = 2) Then
                        Return TypeWindowsServerVersion.Windows2012
                    ElseIf (minor = 3) Then
                        Return TypeWindowsServerVersion.Windows2012R2
                    End If
                Case 10
                    ' Major 10 is split by build: 26100 and above is Windows2025, 20348 is
                    ' Windows2022, 17763 is Windows2019, 14393 to 17762 is Windows2016, and lower
                    ' builds fall through to Unknown.
                    If (build >= 26100) Then
                        Return TypeWindowsServerVersion.Windows2025
                    ElseIf (build >= 20348) Then
                        Return TypeWindowsServerVersion.Windows2022
                    ElseIf (build >= 17763) Then
                        Return TypeWindowsServerVersion.Windows2019
                    ElseIf (build >= 14393) Then
                        Return TypeWindowsServerVersion.Windows2016
                    End If
            End Select
            Return TypeWindowsServerVersion.Unknown
        End Function

        ''' <summary>
        ''' Maps the same registry numbers onto the desktop release enum. Example: major 10 with
        ''' build "19045" gives Windows10, build "22631" gives Windows11, and an older system with
        ''' only CurrentVersion "6.1" gives Windows7.
        ''' </summary>
        Private Shared Function GetDesktopVersion() As TypeWindowsDesktopVersion
            Dim key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
            ' Same registry reads as GetServerVersion. The key must exist; before Windows 10 the
            ' CurrentVersion text gives the numbers, and missing values become 0, giving Unknown.
            Dim version() As String = Split(CStr(key.GetValue("CurrentVersion", "0.0")), ".")
            Dim major As Integer = CInt(key.GetValue("CurrentMajorVersionNumber", version(0)))
            Dim minor As Integer = CInt(key.GetValue("CurrentMinorVersionNumber", version(1)))
            Dim build As Long = CLng((key.GetValue("CurrentBuildNumber")))
            key.Dispose()
            Select Case major
                Case 5
                    If (minor = 1) Then
                        Return TypeWindowsDesktopVersion.WindowsXP
                    ElseIf (minor = 2) Then
                        Return TypeWindowsDesktopVersion.WindowsXPx64
                    End If
                Case 6
                    If (minor = 0) Then
                        Return TypeWindowsDesktopVersion.WindowsVista
                    ElseIf (minor = 1) Then
                        Return TypeWindowsDesktopVersion.Windows7
                    ElseIf (minor = 2) Then
                        Return TypeWindowsDesktopVersion.Windows8
                    ElseIf (minor = 3) Then
                        Return TypeWindowsDesktopVersion.Windows81
                    End If
                Case 10
                    ' Windows 11 also reports major 10; its builds start at 22000.
                    If (build >= 22000) Then
                        Return TypeWindowsDesktopVersion.Windows11
                    End If
                    Return TypeWindowsDesktopVersion.Windows10
                ' This case is taken only if the registry itself reports a major number of 11.
                Case 11
                    Return TypeWindowsDesktopVersion.Windows11
            End Select
            Return TypeWindowsDesktopVersion.Unknown
        End Function

        ''' <summary>
        ''' Equals is an ordinal, case-sensitive comparison, so only exactly "ServerNT" gives
        ''' Server; any other ProductType, and the "WinNT" default used when the value is missing,
        ''' gives Client. The ProductOptions key must exist or the call throws.
        ''' </summary>
        Private Shared Function GetWindowsVersion() As TypeWindowsVersion
            Dim key = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\ProductOptions")
            Dim productType As String = CStr(key.GetValue("ProductType", "WinNT"))
            key.Dispose()
            If (productType.Equals("ServerNT")) Then
                Return TypeWindowsVersion.Server
            Else
                Return TypeWindowsVersion.Client
            End If
        End Function

        ''' <summary>
        ''' Returns the EditionID text, or the empty default when that value is absent; the
        ''' CurrentVersion key must exist or the call throws.
        ''' </summary>
        Private Shared Function GetRegistryDefaultString() As String
            Dim key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
            Return CStr(key.GetValue("EditionID", ""))
        End Function

        ''' <summary>
        ''' Result of GetWindowsVersion, chosen from the ProductType registry value.
        ''' </summary>
        Public Enum TypeWindowsVersion
            Client
            Server
        End Enum

        ''' <summary>
        ''' Unknown is declared first, so it is the enum's default value 0 and the result whenever
        ''' no major/minor/build case matches.
        ''' </summary>
        Public Enum TypeWindowsServerVersion
            Unknown
            WindowsNT40
            Windows2000
            Windows2003
            Windows2008
            Windows2008R2
            Windows2012
            Windows2012R2
            Windows2016
            Windows2019
            Windows2022
            Windows2025
        End Enum

        ''' <summary>
        ''' Unknown is declared first, so it is the default value 0 and the result for any major
        ''' number other than 5, 6, 10 or 11.
        ''' </summary>
        Public Enum TypeWindowsDesktopVersion
            Unknown
            WindowsXP
            WindowsXPx64
            WindowsVista
            Windows7
            Windows8
            Windows81
            Windows10
            Windows11
        End Enum


        Public Enum TypeWindowsGroup
            Admin
            RemoteDesktop
        End Enum

    End Class

    Partial Public Class [File]


        ''' <summary>
        ''' Obter o tamanho de um arquivo
        ''' </summary>
        ''' <param name="FullFilePath">caminho completo do arquivo</param>
        Public Shared Function Size(FullFilePath As String) As Long
            ' Exists returns False for a missing file, a null or empty path, or a path the caller
            ' cannot access, so all of these give 0, the same result as an empty file.
            If (IO.File.Exists(FullFilePath)) = False Then Return 0
            Try
                ' The FileStream constructor with only a FileAccess argument shares the file for
                ' reading, so a file another process holds open for writing fails to open and the
                ' Catch returns 0; the Using block closes the stream after Length is read.
                Using fi As New FileStream(FullFilePath, FileMode.Open, FileAccess.Read)
                    Return fi.Length
                End Using
            Catch ex As Exception
                Return 0
            End Try
        End Function

    End Class


End Class
