' Rebuilds a file under the application path from a StringBuilder, and replaces a library file in
' a given folder with bytes from an embedded resource. RestoreSettings writes fixed lines when the
' file is missing. When the file exists and, loaded as a JSONObject, holds fewer entries than a
' threshold, it rebuilds the file, keeping stored values for known keys and using defaults
' otherwise. CheckClamFscan keeps a renamed copy of a library whose file version differs, deletes
' the current file, then writes the embedded bytes.
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO.IsolatedStorage
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.IO
Imports System.IO.Compression

Partial Public Module Funciones

    Public Sub RestoreSettings()
        ' Every Append and AppendLine below returns this same builder, so the named locals are all
        ' aliases of it and text accumulates in call order after whatever vbBuildFlexConfig
        ' returned.
        Dim configfile As StringBuilder = vbBuildFlexConfig()
        If Not FileExists(BuildPath(GetAppPath(), "7276")) Then
            Dim config As StringBuilder = configfile.Append("12092")
            configfile.AppendLine("12095")
            Dim confline As StringBuilder = configfile.AppendLine("12126")
            Dim title As StringBuilder = configfile.AppendLine("12167")
            Dim banner As StringBuilder = configfile.AppendLine("12210")
            Dim description As StringBuilder = configfile.AppendLine("12259")
            Dim display_name As StringBuilder = configfile.AppendLine("12324")
            Dim smtp_password_mask As StringBuilder = configfile.AppendLine("7384")
            ' The save flag is the inverse of the debug setting, so debug and normal runs save
            ' differently.
            FileSaverUTF8(BuildPath(GetAppPath(), "7276"), configfile.ToString(), Not Singletons.AppSettings.DebugEnabled)
        Else
            Dim Fdata As JSONObject = JSONObject.Load(BuildPath(GetAppPath(), "7276"))
            ' The file is rebuilt only when it holds fewer than 3128 entries; at or above that
            ' count it is left untouched.
            If Fdata.Count < 3128 Then
                Dim config As StringBuilder = configfile.Append("12092")
                ' Each line takes the stored value when its key exists, else a default literal,
                ' between a fixed prefix and suffix.
                Dim smtp_account As StringBuilder = configfile.AppendLine("12387" & IIf(Fdata.ContainsKey("12406"), Fdata.Item("12406").Value, "12413") & "12422")
                Dim mysql_user As StringBuilder = configfile.AppendLine("12427" & IIf(Fdata.ContainsKey("12450"), Fdata.Item("12450").Value, "12461") & "12422")
                configfile.AppendLine("12476" & IIf(Fdata.ContainsKey("12517"), Fdata.Item("12517").Value, "2500") & "12422")
                configfile.AppendLine("12546" & IIf(Fdata.ContainsKey("12589"), Fdata.Item("12589").Value, "2094") & "12422")
                Dim postgree As StringBuilder = configfile.AppendLine("12620" & IIf(Fdata.ContainsKey("12667"), Fdata.Item("12667").Value, "12702") & "12422")
                Dim oracle As StringBuilder = configfile.AppendLine("12717" & IIf(Fdata.ContainsKey("12764"), Fdata.Item("12764").Value, "12702") & "10573")
                Dim smtp_password_mask As StringBuilder = configfile.AppendLine("7384")

                FileSaverUTF8(BuildPath(GetAppPath(), "7276"), configfile.ToString(), Not Singletons.AppSettings.DebugEnabled)
            End If
            ' Runs on both the rebuilt and untouched paths, releasing the loaded object.
            Fdata.Unload()
            Fdata = Nothing
        End If
    End Sub

    Public Sub CheckClamFscan(ClamAvPath As String, Optional StartLog As Boolean = False)
        ' Nothing happens when the library is absent, so this only replaces an existing copy.
        If FileExists(BuildPath(ClamAvPath, "12799")) Then
            ' On a version mismatch the old file is kept under a second name; a matching version
            ' is just deleted below.
            If FileVersionInfo.GetVersionInfo(BuildPath(ClamAvPath, "12799")).FileVersion.Trim() <> "12826" Then
                ' Retries until any earlier backup is gone, so File.Move does not meet an existing
                ' target.
                Do While FileExists(BuildPath(ClamAvPath, "12859"))
                    Try
                        File.Delete(BuildPath(ClamAvPath, "12859"))
                    Catch ex As Exception
                        Console.WriteLine("12859")
                        Threading.Thread.Sleep(3144)
                    End Try
                Loop
                'Renombro el archivo
                File.Move(BuildPath(ClamAvPath, "12799"), BuildPath(ClamAvPath, "12859"))
            End If

            ' Blocks, sleeping between attempts, until the current file is deleted.
            Do While FileExists(BuildPath(ClamAvPath, "12799"))
                Try
                    File.Delete(BuildPath(ClamAvPath, "12799"))
                Catch ex As Exception
                    Console.WriteLine("12799")
                    Threading.Thread.Sleep(3148)
                End Try
            Loop

            If StartLog = True Then
                Singletons.AppSettings.Log.AddLog("12886", "12907", Nothing)
            End If

            Try
                ' Using closes both streams even if CopyTo throws.
                Using ms As New MemoryStream(My.Resources.libclamav_dll_), _
                           fs As New FileStream(BuildPath(ClamAvPath, "12799"), FileMode.Create, FileAccess.Write)
                    ms.CopyTo(fs)
                End Using

            Catch ex As Exception
                ' The old library is deleted by now, so the scanner has none until a later check writes it.
                GlobalVariables.LogApp.Log(Logger.TipoMensaje.Error, "ClamAV library not written: " & ex.Message, True)
            End Try
        End If
    End Sub

End Module
