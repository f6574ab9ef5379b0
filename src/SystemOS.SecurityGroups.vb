' Reports local Windows security settings: which accounts may log on through Remote Desktop,
' whether the current user holds the administrator role, the SIDs of built-in groups, and the
' names in a local group. RDPListLogon exports the policy with secedit, reads the two remote logon
' rights, and hands group SIDs to GetListUsersGroup, which lists members through the WinNT
' directory provider. GetGuestAccountSID walks the Guests group the same way, finding the group's
' localized name from its well-known SID first.
Imports System.DirectoryServices
Imports System.DirectoryServices.DirectoryEntry
Imports System.IO
Imports System.Security.Principal
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Imports Microsoft.Win32

Partial Public Class SystemOS

    Partial Public Class Security

        Public Shared Function RDPListLogon() As Dictionary(Of String, Boolean)
            Dim lstDeny As List(Of String) = New List(Of String)()
            Dim lstAllow As List(Of String) = New List(Of String)()
            Dim pathCfg As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\rdp_logon_rights.inf"
            ' Exports the whole local security policy to a temporary INF file. That file is read
            ' and then deleted. The path is quoted, as the temp folder can hold spaces.
            RunProcess("secedit", "/export /cfg """ & pathCfg & """", Encoding.GetEncoding(850))
            Dim content As String = ReadTextFile(pathCfg, Nothing)
            IO.File.Delete(pathCfg)

            Dim lstLogon As Dictionary(Of String, Boolean)

            ' The export is split on line feeds only, so each line may keep a trailing carriage
            ' return; the Trim below removes it before splitting on commas.
            For Each ln As String In content.Split(ControlChars.Lf)
                ' The deny right is tested by its own name; "SeDenyRemoteInteractiveLogonRight"
                ' does not contain "SeRemoteInteractiveLogonRight", so a line never feeds both
                ' lists.
                If InStr(1, ln, "SeDenyRemoteInteractiveLogonRight") > 0 Then
                    ' For example, "SeDenyRemoteInteractiveLogonRight = *S-1-5-32-546,Guest" gives
                    ' the entries "*S-1-5-32-546" and "Guest".
                    lstDeny.AddRange(ln.Replace("SeDenyRemoteInteractiveLogonRight", String.Empty).Replace("=", String.Empty).Replace(" ", String.Empty).Trim().Split(","c))
                End If

                If InStr(1, ln, "SeRemoteInteractiveLogonRight") > 0 Then
                    lstAllow.AddRange(ln.Replace("SeRemoteInteractiveLogonRight", String.Empty).Replace("=", String.Empty).Replace(" ", String.Empty).Trim().Split(","c))
                End If
            Next

            lstLogon = New Dictionary(Of String, Boolean)()

            For Each item As String In lstAllow
                ' A leading asterisk marks a SID; entries without one are already account names
                ' and are kept as written.
                If item.Substring(0, 1) = "*" Then
                    ' Length counts the asterisk. "*S-1-5-32-555" is 13 characters, so it is not
                    ' above 13 and its members are listed, while a longer SID such as one starting
                    ' "*S-1-5-21-" resolves to a single name.
                    If item.Length > 13 Then
                        Dim accountName As String = SIDToAccountName(item.Replace("*", ""), False)
                        If Not lstLogon.ContainsKey(accountName) Then
                            lstLogon.Add(accountName, True)
                        End If
                    Else
                        Dim lstUsrGrp As List(Of String) = GetListUsersGroup(SIDToAccountName(item.Replace("*", ""), False))

                        For Each itemUsrGrp As String In lstUsrGrp
                            If Not lstLogon.ContainsKey(itemUsrGrp) Then
                                lstLogon.Add(itemUsrGrp, True)
                            End If
                        Next

                        lstUsrGrp.Clear()
                    End If
                ElseIf Not lstLogon.ContainsKey(item) Then
                    lstLogon.Add(item, True)
                End If
            Next

            ' The deny list runs after the allow list, so an account granted by either path but
            ' also denied ends as False.
            For Each item As String In lstDeny
                If item.Substring(0, 1) = "*" Then
                    ' Unlike the allow pass, the SID is resolved before the length test, so both
                    ' branches use the same resolved name.
                    Dim accountName As String = SIDToAccountName(item.Replace("*", ""), False)

                    If item.Length > 13 Then
                        If lstLogon.ContainsKey(accountName) Then
                            lstLogon(accountName) = False
                        Else
                            lstLogon.Add(accountName, False)
                        End If
                    Else
                        ' Each member of a denied group is set to False, including members that
                        ' were never on the allow list.
                        Dim lstUsrGrp As List(Of String) = GetListUsersGroup(accountName)

                        For Each itemUsrGrp As String In lstUsrGrp
                            If lstLogon.ContainsKey(itemUsrGrp) Then
                                lstLogon(itemUsrGrp) = False
                            Else
                                lstLogon.Add(itemUsrGrp, False)
                            End If
                        Next

                        lstUsrGrp.Clear()
                    End If
                ElseIf lstLogon.ContainsKey(item) Then
                    lstLogon(item) = False
                Else
                    lstLogon.Add(item, False)
                End If
            Next

            Return lstLogon
        End Function

        Public Shared Function IsAdmin() As Boolean
            Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
        End Function

        Public Shared Function GetRemoteGroupSID() As String
            ' Built-in SIDs need no domain, so Nothing is passed and the value is the same on
            ' every machine.
            Return New SecurityIdentifier(WellKnownSidType.BuiltinRemoteDesktopUsersSid, Nothing).Value
        End Function

        Public Shared Function GetGuestGroupSID() As String
            Return New SecurityIdentifier(WellKnownSidType.BuiltinGuestsSid, Nothing).Value
        End Function

        Public Shared Function GetAdminGroupSID() As String
            Return New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing).Value
        End Function

        Public Shared Function GetGuestAccountSID() As String
            ' The Guests group is looked up by its resolved name, because the WinNT path needs the
            ' name, which depends on the system language.
            Dim GroupName As String = SIDToAccountName(GetGuestGroupSID(), False)
            Dim members As IEnumerator
            Dim Guest As DirectoryEntry = New DirectoryEntry(String.Concat("WinNT://", Environment.MachineName, "/", GroupName, ",group"))

            Try
                ' The ADSI "Members" method takes no arguments, hence the empty argument array.
                members = CType(Guest.Invoke("Members", New Object(-1) {}), IEnumerable).GetEnumerator
                While members.MoveNext
                    Dim member As Object = members.Current
                    Dim sid As String = AccountNameToSID((New DirectoryEntry(member)).Name)

                    ' Only account SIDs with the "S-1-5-21-" prefix and the relative ID 501, the
                    ' built-in Guest account, are returned; other members are skipped.
                    If sid.Substring(0, 9) = "S-1-5-21-" Then
                        If sid.Substring(sid.Length - 4, 4) = "-501" Then
                            Return sid
                        End If
                    End If
                End While
            Finally

                If (Guest IsNot Nothing) Then
                    Guest.Dispose()
                End If
            End Try

            ' Empty string means no member of the Guests group matched.
            Return String.Empty
        End Function

        ''' <summary>
        ''' Only direct members are listed, by name rather than SID; a nested group appears as its
        ''' own name and is not expanded.
        ''' </summary>
        Public Shared Function GetListUsersGroup(GroupName As String) As List (Of String)
            Dim lstUsrs As List(Of String) = New List(Of String)()
            Dim localGroupDirectory As DirectoryEntry = New DirectoryEntry((String.Concat("WinNT://", Environment.MachineName, "/", GroupName, ",group")))
            Dim members As IEnumerator

            Try
                members = CType(localGroupDirectory.Invoke(("Members"), New System.Object(-1) {}), System.Collections.IEnumerable).GetEnumerator
                While members.MoveNext()
                    Dim member As Object = members.Current
                    Dim memberDir As DirectoryEntry = New DirectoryEntry(member)
                    lstUsrs.Add(memberDir.Name)
                End While
            Finally
                If localGroupDirectory IsNot Nothing Then
                    localGroupDirectory.Dispose()
                End If
            End Try

            Return lstUsrs
        End Function

    End Class

End Class
