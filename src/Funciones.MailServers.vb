' Reads settings for two mail servers and provides text-file helpers. One server's data comes from
' an XML file in the folder returned by SmarterMailPath, where nested elements are walked to get a
' path or a flag. The other's data comes from HKLM registry keys; a second key path is tried when
' the first is absent. IsFilterMailEnable relies on IsMEInstalled, which may call
' MailEnableVersion, and MailEnableCountAccount builds on GetMailEnablePostOffices.
' ReadFileandClose backs GetSettingFile, and most exceptions are caught and turned into a fixed
' return value instead of being rethrown.
Imports System.Configuration.Install
Imports System.IO
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.ServiceProcess
Imports System.Text
Imports Microsoft.Win32
Imports System.Web.Script.Serialization
Imports System.IO.Compression
Imports Singletons

Partial Public Module Funciones

    ''' <summary>
    ''' Returns an empty string when SmarterMailPath gives nothing. Otherwise it loads the XML file
    ''' at that folder plus a fixed name and returns the text of an element two levels down. A
    ''' missing element makes Element return Nothing, so .Value throws, and with no Try here the
    ''' exception reaches the caller.
    ''' </summary>
    Function GetSmarterMailPostOffices() As String
        Dim cmd As String = SmarterMailPath()
        Return If(String.IsNullOrWhiteSpace(cmd), String.Empty, XDocument.Load(cmd & StringTable.GetString(7932)).Element(StringTable.GetString(7993)).Element(StringTable.GetString(8010)).Value)
    End Function

    ''' <summary>
    ''' Uses the same file and root element as GetSmarterMailPostOffices but goes one level deeper.
    ''' CBool converts the element text, so text that is neither a Boolean literal nor a number
    ''' throws InvalidCastException to the caller.
    ''' </summary>
    Function IsFilterSmarterMail() As Boolean
        Dim cmd As String = SmarterMailPath()
        Return If(String.IsNullOrWhiteSpace(cmd), False, CBool(XDocument.Load(cmd & StringTable.GetString(7932)).Element(StringTable.GetString(7993)).Element(StringTable.GetString(8053)).Element(StringTable.GetString(8080)).Value))
    End Function
    Function IsFilterMailEnable(ByVal CheckFilter As String) As Boolean
        ' The installation check runs first, and when it fails the method returns a fixed result
        ' without opening any registry key.
        If Not IsMEInstalled(ResourceBlob.ReadInt32(1728) <> 0) Then
            Return ResourceBlob.ReadInt32(1732) <> 0
        End If
        Dim key As RegistryKey = Nothing
        With Registry.LocalMachine
            Try
                ' Two key paths are tried in turn. If both are absent, key stays Nothing, the
                ' GetValue below throws, and the Catch returns its fixed result.
                key = .OpenSubKey(StringTable.GetString(8119), ResourceBlob.ReadInt32(1736) <> 0)
                If IsNothing(key) Then
                    key = .OpenSubKey(StringTable.GetString(8246), ResourceBlob.ReadInt32(1740) <> 0)
                End If
                ' A match on this first value ends the check early with its own result, before the
                ' per-filter key is read.
                If key.GetValue(StringTable.GetString(2079), ResourceBlob.ReadInt32(1744)).ToString = StringTable.GetString(2094) Then
                    Return ResourceBlob.ReadInt32(1752) <> 0
                End If
                ' Closed before key is reused, because the Finally only closes whichever key is
                ' held last.
                key.Close()
                ' CheckFilter is appended to the base path, so each filter name selects its own
                ' subkey under either of the two roots.
                key = .OpenSubKey(StringTable.GetString(8349) & CheckFilter, ResourceBlob.ReadInt32(1756) <> 0)
                If IsNothing(key) Then
                    key = .OpenSubKey(StringTable.GetString(8479) & CheckFilter, ResourceBlob.ReadInt32(1760) <> 0)
                End If
                If key.GetValue(StringTable.GetString(8584), ResourceBlob.ReadInt32(1764)).ToString = StringTable.GetString(2094) Then
                    Return ResourceBlob.ReadInt32(1772) <> 0
                End If
                Return ResourceBlob.ReadInt32(1776) <> 0
            Catch ex As Exception
                Return ResourceBlob.ReadInt32(1780) <> 0
            Finally
                ' Runs on every exit, including the early Returns inside the Try.
                If key IsNot Nothing Then key.Close()
            End Try
        End With
    End Function

    Function MailEnableVersion() As String
        Try
            With Registry.LocalMachine
                Dim key As RegistryKey = .OpenSubKey(StringTable.GetString(8597), ResourceBlob.ReadInt32(1784) <> 0)
                If key Is Nothing Then
                    key = .OpenSubKey(StringTable.GetString(8712), ResourceBlob.ReadInt32(1788) <> 0)
                    If key Is Nothing Then Return String.Empty
                End If
                ' Reading first with a Nothing default separates a missing value from a present
                ' one, so the CStr below never receives Nothing.
                If IsNothing(key.GetValue(StringTable.GetString(8803), Nothing)) = True Then Return String.Empty
                Return CStr(key.GetValue(StringTable.GetString(8803)))
            End With
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' The same two key paths and value used by MailEnableVersion decide the first two outcomes.
    ''' With checkservice set, the answer depends on whether either of two named services exists.
    ''' Otherwise, when IsVersionCheckEnabled is true, the trimmed version string is compared with a
    ''' fixed value, and each branch returns its own blob-read result.
    ''' </summary>
    Function IsMEInstalled(Optional checkservice As Boolean = False) As Boolean
        Try
            With Registry.LocalMachine
                Dim key As RegistryKey = .OpenSubKey(StringTable.GetString(8597), ResourceBlob.ReadInt32(1792) <> 0)
                If key Is Nothing Then
                    key = .OpenSubKey(StringTable.GetString(8712), ResourceBlob.ReadInt32(1796) <> 0)
                    If key Is Nothing Then
                        Return ResourceBlob.ReadInt32(1800) <> 0
                    End If
                End If
                If IsNothing(key.GetValue(StringTable.GetString(8803), Nothing)) = True Then
                    Return ResourceBlob.ReadInt32(1804) <> 0
                End If
                If checkservice Then
                    If SystemOS.Services.Exists(StringTable.GetString(8828)) OrElse SystemOS.Services.Exists(StringTable.GetString(8845)) Then
                        Return ResourceBlob.ReadInt32(1808) <> 0
                    Else
                        Return ResourceBlob.ReadInt32(1812) <> 0
                    End If
                Else
                    If IsVersionCheckEnabled() Then
                        If MailEnableVersion().Trim = StringTable.GetString(8858) Then
                            Return ResourceBlob.ReadInt32(1820) <> 0
                        Else
                            Return ResourceBlob.ReadInt32(1824) <> 0
                        End If
                    Else
                        Return ResourceBlob.ReadInt32(1828) <> 0
                    End If
                End If
            End With
        Catch ex As Exception
        End Try
        ' Reached only when something in the Try throws, since every path inside it returns.
        Return ResourceBlob.ReadInt32(1832) <> 0
    End Function
    Function GetMailEnablePostOffices() As String
        Try
            With Registry.LocalMachine
                ' If both keys are missing, MEkey is Nothing, GetValue throws, and the Catch leads
                ' to String.Empty; a missing value instead yields the empty default.
                Dim MEkey As RegistryKey = .OpenSubKey(StringTable.GetString(740), ResourceBlob.ReadInt32(1836) <> 0)
                If MEkey Is Nothing = True Then
                    MEkey = .OpenSubKey(StringTable.GetString(675), ResourceBlob.ReadInt32(1840) <> 0)
                End If
                Return MEkey.GetValue(StringTable.GetString(8879), "").ToString
            End With
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function
    Function MailEnableCountAccount(ByVal email As String) As Long
        Try
            ' Blank input, or an address where InStr finds no separator, returns a fixed value
            ' before any disk access.
            If String.IsNullOrWhiteSpace(email) OrElse InStr(ResourceBlob.ReadInt32(1844), email, StringTable.GetString(72), CType(ResourceBlob.ReadInt32(1848), CompareMethod)) = 0 Then
                Return ResourceBlob.ReadInt32(1852)
            Else
                Dim e As String() = Split(email, StringTable.GetString(72), ResourceBlob.ReadInt32(1856), CType(ResourceBlob.ReadInt32(1860), CompareMethod))
                ' Appends the trimmed part chosen by index to the post office folder and counts
                ' its subdirectories. GetMailEnablePostOffices is called twice, so the registry is
                ' read twice. A missing folder falls through to the final Return.
                If My.Computer.FileSystem.DirectoryExists(GetMailEnablePostOffices() & StringTable.GetString(370) & e(ResourceBlob.ReadInt32(1864)).Trim) Then Return My.Computer.FileSystem.GetDirectories(GetMailEnablePostOffices() & StringTable.GetString(370) & e(ResourceBlob.ReadInt32(1868)).Trim).LongCount()
            End If
        Catch ex As Exception
            Return ResourceBlob.ReadInt32(1876)
        End Try
        Return ResourceBlob.ReadInt32(1872)
    End Function
    Function GetSettingFile(ByVal filesetting As String) As String()
        Try
            ' Passing Nothing as the encoding makes ReadFileandClose fall back to GetISO. A
            ' missing or unreadable file comes back as an empty string, which becomes an empty
            ' array below.
            Dim pathfileconfFS As String = ReadFileandClose(GetConfigFolder() & filesetting & StringTable.GetString(8898), Nothing)
            Return If(String.IsNullOrWhiteSpace(pathfileconfFS), Array.Empty(Of String)(), Split(pathfileconfFS, StringTable.GetString(8907), ResourceBlob.ReadInt32(1880), CType(ResourceBlob.ReadInt32(1884), CompareMethod)))
        Catch ex As Exception
            Return Array.Empty(Of String)()
        End Try
    End Function
    Function ReadFileandClose(pathfile As String, Optional encode As Text.Encoding = Nothing) As String
        Dim _read As String = String.Empty
        Try
            If encode Is Nothing Then encode = GetISO(ResourceBlob.ReadInt32(1888) <> 0)
            ' Mode, access and share come from blob integers cast to their enums. On an exception,
            ' _read is still empty unless ReadToEnd had already finished, so callers cannot tell a
            ' failed read from an empty file.
            Using fs As Stream = File.Open(pathfile, CType(ResourceBlob.ReadInt32(1892), FileMode), CType(ResourceBlob.ReadInt32(1896), FileAccess), CType(ResourceBlob.ReadInt32(1900), FileShare))
                Using b As New StreamReader(fs, encode)
                    _read = b.ReadToEnd
                End Using
            End Using
            Return _read
        Catch ex As Exception
            Return _read
        End Try
    End Function
    Function WriteFileandClose(strFileName As String, valueString As String, Optional append As Boolean = False) As Boolean
        Try
            ' Overwrites the file unless append is set. Leaving the Using flushes and closes the
            ' writer before the success result is returned, and any exception, such as a bad path
            ' or denied access, returns the other blob-read result.
            Using sw As StreamWriter = New StreamWriter(strFileName, append, GetISO(ResourceBlob.ReadInt32(1904) <> 0))
                sw.Write(valueString)
            End Using
            Return ResourceBlob.ReadInt32(1908) <> 0
        Catch ex As Exception
            Return ResourceBlob.ReadInt32(1912) <> 0
        End Try
    End Function
End Module
