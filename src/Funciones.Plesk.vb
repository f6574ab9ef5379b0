' Detects installed mail-related software through registry keys under HKLM, falling back to the
' WOW6432Node view for 32-bit entries, and reads a version file. It loads and saves a settings
' document at DataMail.xml through PleskExtSetting, which IsSMInstalled uses for the host and port
' it checks. RestoreSetting overwrites that same file with Plesk.xml from ConfigurationPath. Most
' functions catch every exception and return an empty or false result instead of throwing.
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Partial Public Module Funciones

    Function IsPleskInstalled() As Boolean
        Try
            Dim registrokey As Microsoft.Win32.RegistryKey
            registrokey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Plesk\PSA Config\Config", False)
            If registrokey Is Nothing Then
                registrokey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node\Plesk\PSA Config\Config", False)
            End If
            If registrokey Is Nothing Then
                ' The function is typed Boolean, so the 0 and 1 returns convert to False and True.
                Return 0
            End If
            If IsNothing(registrokey.GetValue("PRODUCT_VERSION")) = True Then
                Return 0
            Else
                Return 1
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Function PleskVersion() As String
        Try
            ' Reads the Version file under the folder built by DoSlash.
            Dim VersionString As String = ReadTextFile(DoSlash("\Plesk") & "Version", Nothing)
            If String.IsNullOrEmpty(VersionString) Then
                Return String.Empty
            End If
            ' Keeps only the text before the first non-breaking space (Chr(160)), cut to 20
            ' characters and trimmed. For example, "1.2.3" & Chr(160) & "build" yields "1.2.3".
            Return Trim(Left(Split(VersionString, Chr(160))(0), 20))
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Function PleskMailServer() As String
        Try
            Dim registrokey As Microsoft.Win32.RegistryKey
            registrokey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\psademon", False)
            If registrokey Is Nothing Then
                registrokey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\Plesk Mail Service\Parameters", False)
            End If
            If registrokey Is Nothing Then
                Return String.Empty
            End If
            ' An empty name reads the key's default value, so a key with only named values gives
            ' an empty result.
            If IsNothing(registrokey.GetValue("")) = True Then
                Return String.Empty
            Else
                Return CStr(registrokey.GetValue(""))
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Function RestoreSetting() As Boolean
        Try
            ' The third argument True overwrites an existing DataMail.xml instead of failing.
            File.Copy(String.Format("{0}\Plesk.xml", ConfigurationPath), String.Format("{0}{1}", GlobalVariables.SurgemailRoot, DoSlash("\Dbase\Global\Backend\DataMail.xml")), True)
            GlobalVariables.LogApp.WriteAndLogEvent("FxSMAVServer Configuration Restored correctly!")
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' With datavalue omitted, this reads a setting and returns its text, or an empty string if it
    ''' is missing or the read fails. With datavalue given, it writes the setting back to the file
    ''' and returns "OK" or "Error".
    ''' </summary>
    Function PleskExtSetting(datakey As String, Optional datavalue As String = Nothing) As String
        Try
            Dim settingsDoc As JSONObject = JSONObject.Load(GlobalVariables.SurgemailRoot & "\Dbase\Global\Backend\DataMail.xml")
            If IsNothing(datavalue) Then
                Dim result As Object = String.Empty
                ' A dotted key reads one nested level: "a.b" reads Item("a").Item("b"). Only the
                ' first two parts are used, so "a.b.c" also reads a.b.
                If InStr(1, datakey, ".") > 0 Then
                    result = settingsDoc.Item(Split(datakey, ".")(0)).Item(Split(datakey, ".")(1)).Value
                Else
                    result = settingsDoc.Item(datakey).Value
                End If
                settingsDoc.Dispose()
                If IsNothing(result) Then result = String.Empty
                Return CStr(result)
            Else
                ' Writes use the full key, dots included, whereas reads split it.
                settingsDoc.SetValue(datakey, datavalue)
                Try
                    ' FileMode.Create truncates the existing file, so the whole document is
                    ' rewritten from settingsDoc.
                    Using _SWDataMail As FileStream = New FileStream(GlobalVariables.SurgemailRoot & "\Dbase\Global\Backend\DataMail.xml", FileMode.Create)
                        Using SWDataMail As StreamWriter = New StreamWriter(_SWDataMail, Encoding.UTF8)
                            SWDataMail.Write(settingsDoc.ToString())
                        End Using
                    End Using
                    settingsDoc.Dispose()
                    Return "OK"
                Catch ex As Exception
                    settingsDoc.Dispose()
                    ' The value is logged as "****" whenever the key contains "pass", ignoring
                    ' case.
                    GlobalVariables.LogApp.WriteAndLogEvent(Logger.TipoMensaje.Error, "Error Saving Plesk Setting. SRV=" & datakey & " VALUE=" & If(InStr(1, datakey, "pass", CompareMethod.Text) > 0, "****", datavalue) & ".")
                    Return "Error"
                End Try
            End If
        Catch ex As Exception
            If IsNothing(datavalue) Then
                Return String.Empty
            Else
                Return "Error"
            End If
        End Try
    End Function

    ''' <summary>
    ''' The return type depends on check. When check is True, it returns a Boolean that is True only
    ''' if the install path exists, the server is running and it is configured for the stored host
    ''' and port. When check is False, it returns a registration status string. It returns False for
    ''' both modes if neither registry key exists.
    ''' </summary>
    Public Function IsSMInstalled(Optional check As Boolean = True) As Object
        Try
            Dim registrokey As Microsoft.Win32.RegistryKey
            registrokey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\surgemail", False)
            If registrokey Is Nothing Then
                registrokey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node\surgemail", False)
            End If
            If registrokey Is Nothing Then
                Return False
            End If
            If IsNothing(registrokey.GetValue("#s_path", Nothing)) = True Then
                If check = True Then Return False Else Return String.Empty
            Else
                If check = True Then
                    If SurgeMailRunning() Then
                        ' CInt throws on an empty or non-numeric port setting, and the outer Catch
                        ' then turns that into False.
                        If SurgeMailConfigured(PleskExtSetting("SurgeMail_Host"), CInt(PleskExtSetting("SurgeMail_Port"))) Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End If
                Dim smConfig As String = ReadTextFile(CStr(registrokey.GetValue("#s_path")) & "\surgemail.ini", Nothing)
                ' A surgemail.ini without "license_key" is reported as unregistered without any
                ' HTTP request.
                If InStr(1, smConfig, "license_key") = 0 Then
                    Return "Not registered"
                End If

                Dim httpManager As HttpManager
                httpManager = CreateHttp("")
                httpManager.Method = "GET"
                httpManager.Url = "https://license.example/check"
                httpManager.PostData = ""

                ' Any status other than 200 is reported as "Connection error". Otherwise the JSON
                ' "status" field maps OK to "Registered", Banned to "Not registered", Error to
                ' "Connection error", and anything else to "Unknown status".
                If httpManager.StatusCode = 200 Then
                    Dim data = New JSONObject("")
                    data.Append(httpManager.Data)
                    Dim opcodes As String = CStr(data.Item("status").Value)
                    If opcodes <> "Error" Then
                        If opcodes = "OK" Then
                            Return "Registered"
                        End If
                        If opcodes = "Banned" Then
                            Return "Not registered"
                        End If
                        Return "Unknown status"
                    Else
                        Return "Connection error"
                    End If
                Else
                    Return "Connection error"
                End If
            End If

        Catch ex As Exception
            If check = True Then
                Return False
            Else
                Return String.Empty
            End If
        End Try
    End Function

    Function SmarterMailPath() As String
        Try
            Dim registrokey As Microsoft.Win32.RegistryKey
            registrokey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\surgemail", False)
            If registrokey Is Nothing Then
                registrokey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node\surgemail", False)
            End If
            ' If neither key exists, registrokey is Nothing and the call throws, so the Catch
            ' returns an empty string.
            Return CType(registrokey.GetValue("#s_path"), String)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

End Module
