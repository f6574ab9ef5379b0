' Collects the executables that Windows is set to launch at startup by reading registry autorun
' values, and returns each distinct path once. One function walks the current user's Run key, then
' a list of machine-wide run keys, then the subkeys of a machine RunServices key. It normalises
' every value the same way: quotes are removed, the text is cut just after the first ".exe", and
' certain constant tokens are replaced by an environment variable's value. A single dictionary
' keyed by the lowercased path is shared by all three passes, so an entry seen earlier keeps its
' casing and later duplicates are dropped.
Imports Microsoft.Win32

Partial Public Class SystemOS
    Partial Public Class Windows
        Shared Function RunAppOnSartupList() As List(Of String)
            ' Keyed by the lowercased path, with the path as found as the value; this makes the
            ' result unique regardless of case.
            Dim add_startup_programs As New Dictionary(Of String, String)
            Dim openUsers As New List(Of String)
            ' Only the per-user Run key is read under HKEY_CURRENT_USER; the machine-wide keys are
            ' listed separately in openMachine.
            openUsers.Add("Software\Microsoft\Windows\CurrentVersion\Run")


            Dim openMachine As New List(Of String)
            openMachine.Add("SOFTWARE\Microsoft\Windows\CurrentVersion\Run")
            openMachine.Add("SOFTWARE\Microsoft\Windows\CurrentVersion\RunOnce")
            openMachine.Add("SOFTWARE\Microsoft\Windows\CurrentVersion\RunOnceEx")
            openMachine.Add("SYSTEM\CurrentControlSet\Control\SafeBoot\AlternateShell")
            ' The Wow6432Node paths exist only on 64-bit Windows; where a key is absent,
            ' OpenSubKey returns Nothing and that location is skipped.
            openMachine.Add("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Run")
            openMachine.Add("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\RunOnce")

            Dim startup_locations As List(Of String) = openUsers

            Dim swRegKey As RegistryKey = Nothing

            For Each sLocation As String In startup_locations
                ' Opened read-only (False); a missing key yields Nothing and falls into the empty
                ' If branch.
                swRegKey = Registry.CurrentUser.OpenSubKey(sLocation, False)
                If swRegKey Is Nothing Then
                Else
                    Dim ii As String
                    For Each ii In swRegKey.GetValueNames
                        Dim ProgramName As String = ii
                        If ProgramName IsNot Nothing Then
                            ' Example: the value "C:\Apps\tool.exe" -min has its quotes removed
                            ' and is trimmed, giving C:\Apps\tool.exe -min before the .exe search.
                            Dim temp_prog As String = Trim(Replace(CStr(swRegKey.GetValue(ProgramName)), Chr(34), String.Empty))
                            If InStr(1, temp_prog.ToLower, ".exe") <> 0 Then
                                ' Continuing the example, .exe is found at position 13, so Left
                                ' keeps 12 characters and .exe is re-appended, giving
                                ' C:\Apps\tool.exe with the arguments dropped; the suffix is
                                ' always written lowercase, so TOOL.EXE comes back as TOOL.exe.
                                Dim temp_str1 As String = Left(temp_prog, InStr(1, temp_prog.ToLower, ".exe") - 1) & ".exe"
                                If InStr(1, temp_str1, Singletons.StringConstants.GetString(51521)) > 0 Then
                                    ' Every occurrence of the constant token is replaced with the
                                    ' value of the environment variable named by another constant.
                                    temp_str1 = Replace(temp_str1, Singletons.StringConstants.GetString(51521), Environ(Singletons.StringConstants.GetString(51538)))
                                End If
                                ' The first entry wins: user entries are processed before machine
                                ' entries, so a path found in both keeps the user key's casing.
                                If Not add_startup_programs.ContainsKey(temp_str1.ToLower) Then
                                    add_startup_programs.Add(temp_str1.ToLower, temp_str1)
                                End If
                            End If
                        End If
                    Next
                    ' Each key is closed before the next location is opened into the same
                    ' variable.
                    swRegKey.Close()
                End If
            Next

            'take the open user programs and do the open machine
            startup_locations = openMachine

            For Each sLocation As String In startup_locations
                ' The normalisation is the same as in the user pass, applied to each machine key
                ' in list order.
                swRegKey = Registry.LocalMachine.OpenSubKey(sLocation, False)
                If swRegKey Is Nothing Then
                Else
                    Dim ii As String
                    For Each ii In swRegKey.GetValueNames
                        Dim ProgramName As String = ii
                        If ProgramName IsNot Nothing Then
                            Dim temp_prog As String = Trim(Replace(CStr(swRegKey.GetValue(ProgramName)), Chr(34), String.Empty))
                            If InStr(1, temp_prog.ToLower, ".exe") <> 0 Then
                                Dim temp_str1 As String = Left(temp_prog, InStr(1, temp_prog.ToLower, ".exe") - 1) & ".exe"
                                If InStr(1, temp_str1, Singletons.StringConstants.GetString(51521)) > 0 Then
                                    temp_str1 = Replace(temp_str1, Singletons.StringConstants.GetString(51521), Environ(Singletons.StringConstants.GetString(51538)))
                                End If
                                If Not add_startup_programs.ContainsKey(temp_str1.ToLower) Then
                                    add_startup_programs.Add(temp_str1.ToLower, temp_str1)
                                End If
                            End If
                        End If
                    Next
                    swRegKey.Close()
                End If
            Next

            ' Unlike the run keys, RunServices is read per subkey, and each subkey supplies at
            ' most one program.
            Dim swStKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\RunServices", False)
            Dim ssr As String
            ' Current systems have no RunServices key; then only the Run keys above count.
            For Each ssr In If(swStKey Is Nothing, New String() {}, swStKey.GetSubKeyNames)
                Dim swSubKey As RegistryKey = swStKey.OpenSubKey(ssr)
                ' Only subkeys whose value named by this constant trims to exactly services.exe go
                ' on; subkeys lacking that value are ignored.
                Dim kkk As Object = swSubKey.GetValue(Singletons.StringConstants.GetString(17613), Nothing)
                If Not kkk Is Nothing Then
                    If Trim(CStr(kkk)) = "services.exe" Then
                        ' The second value holds the command line that is turned into a path; it
                        ' must contain .exe in any case.
                        Dim vvvv As Object = swSubKey.GetValue(Singletons.StringConstants.GetString(51618), Nothing)
                        If Not vvvv Is Nothing Then
                            If InStr(1, CStr(vvvv).ToLower, ".exe") <> 0 Then
                                ' Commands that contain this token together with "debugger", or
                                ' together with "srvany.exe", are left out of the list.
                                If InStr(1, CStr(vvvv), Singletons.StringConstants.GetString(51637)) > 0 Then
                                    If InStr(1, CStr(vvvv), "debugger") > 0 Then
                                        Continue For
                                    End If
                                End If
                                If InStr(1, CStr(vvvv), Singletons.StringConstants.GetString(51637)) > 0 Then
                                    If InStr(1, CStr(vvvv), "srvany.exe") > 0 Then
                                        Continue For
                                    End If
                                End If
                                vvvv = Trim(Replace(CStr(vvvv), Chr(34), ""))
                                ' The command is cut at the first .exe exactly as in the run-key
                                ' passes, after the quotes are removed on the line above.
                                Dim temp_prog As String = Left(CStr(vvvv), InStr(1, CStr(vvvv).ToLower, ".exe") - 1) & ".exe"
                                If InStr(1, temp_prog, Singletons.StringConstants.GetString(51521)) > 0 Then
                                    temp_prog = Replace(temp_prog, Singletons.StringConstants.GetString(51521), Environ(Singletons.StringConstants.GetString(51538)))
                                End If
                                ' A second token is mapped to the same environment value as the
                                ' first.
                                If InStr(1, temp_prog, Singletons.StringConstants.GetString(51664)) > 0 Then
                                    temp_prog = Replace(temp_prog, Singletons.StringConstants.GetString(51664), Environ(Singletons.StringConstants.GetString(51538)))
                                End If
                                ' Mid compares a slice whose position and length are read from
                                ' IntConstants against a constant string; the third token is
                                ' replaced only when they match.
                                If Mid(temp_prog, Singletons.IntConstants.ReadInt32(23752), Singletons.IntConstants.ReadInt32(23756)) = Singletons.StringConstants.GetString(370) Then
                                    If InStr(1, temp_prog, Singletons.StringConstants.GetString(51689)) > 0 Then
                                        temp_prog = Replace(temp_prog, Singletons.StringConstants.GetString(51689), Environ(Singletons.StringConstants.GetString(51538)))
                                    End If
                                End If
                                ' When this slice matches, a slice of the environment value is
                                ' prepended to the path.
                                If Mid(temp_prog, Singletons.IntConstants.ReadInt32(23776), Singletons.IntConstants.ReadInt32(23780)) = Singletons.StringConstants.GetString(370) Then
                                    temp_prog = Mid(Environ(Singletons.StringConstants.GetString(51538)), Singletons.IntConstants.ReadInt32(23788), Singletons.IntConstants.ReadInt32(23792)) & temp_prog
                                End If
                                ' Unlike the checks above, this one prepends when the slice does
                                ' not match, so a path without the expected text at that position
                                ' gets a prefix taken from the environment value.
                                If Mid(temp_prog, Singletons.IntConstants.ReadInt32(23796), Singletons.IntConstants.ReadInt32(23800)) <> Singletons.StringConstants.GetString(14998) Then
                                    temp_prog = Mid(Environ(Singletons.StringConstants.GetString(51538)), Singletons.IntConstants.ReadInt32(23808), Singletons.IntConstants.ReadInt32(23812)) & temp_prog
                                End If
                                ' This uses the same dictionary as the run-key passes, so a
                                ' service path already found there is not added again.
                                If Not add_startup_programs.ContainsKey(temp_prog.ToLower) Then
                                    add_startup_programs.Add(temp_prog.ToLower, temp_prog)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            If swStKey IsNot Nothing Then swStKey.Close()
            ' swRegKey still refers to the last key the loops opened, which was already closed
            ' there, or is Nothing if the last open failed.
            If swRegKey IsNot Nothing Then
                swRegKey.Dispose()
            End If
            If swStKey IsNot Nothing Then
                swStKey.Dispose()
            End If

            ' The values keep their original casing; the list is empty when no key yields an .exe
            ' entry.
            Return add_startup_programs.Values.ToList

        End Function
    End Class
End Class
