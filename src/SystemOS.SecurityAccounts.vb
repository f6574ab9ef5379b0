' Helpers that map between Windows account names and SIDs and read local account data through the
' WinNT directory provider. SIDToAccountName and AccountNameToSID wrap SecurityIdentifier and
' NTAccount translation and return an empty string on failure instead of throwing.
' GetAdminAccountSID depends on SIDToAccountName to name the group it searches. Option Compare
' Text makes the string = and InStr checks below case-insensitive, but Dictionary keys still match
' exactly.
Option Compare Text

Imports System.IO
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Management
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports System.Runtime.ConstrainedExecution
Imports System.Configuration.Install
Imports Microsoft.VisualBasic.Devices
Imports System.Security
Imports System.Net.Sockets
Imports System.Web.Script.Serialization

Partial Public Class SystemOS


    Partial Public Class Security

        ''' <summary>
        ''' Names the group from GetUsersGroupSID's SID, then walks its members. Only members whose
        ''' path is written as a SID are examined; members shown by name are skipped. Returns an
        ''' empty string when no member ends in -500.
        ''' </summary>
        Public Shared Function GetAdminAccountSID() As String
            Dim UsersGroupName As String = SIDToAccountName(GetUsersGroupSID(), False)
            Using rootDirectoryEntry As DirectoryEntry = New DirectoryEntry("WinNT://" & My.Computer.Name & "/" & UsersGroupName & ",Group")
                For Each member As Object In rootDirectoryEntry.Invoke("Members")
                    Dim DirObject As New DirectoryEntry(member)
                    Dim NameofUser = DirObject.Path.ToString
                    If NameofUser.Substring(0, 13) = "WinNT://S-1-5" Then
                        ' Relative ID 500 marks the built-in administrator account, even if it
                        ' has been renamed. The SID is the path without its "WinNT://" prefix.
                        If NameofUser.Substring(NameofUser.Length - 4, 4) = "-500" Then
                            Return NameofUser.Substring(8)
                        End If
                    End If
                Next
            End Using
            Return String.Empty
        End Function

        Public Shared Function GetEverybodyAccountSID() As String
            ' A well-known SID like World needs no domain SID, so Nothing is passed; the result is
            ' always S-1-1-0.
            Return New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing).ToString
        End Function

        ''' <summary>
        ''' Copies every property of the named local account into a string dictionary and then adds
        ''' one "True"/"False" entry per UserFlags bit. Binary values are dropped, except objectSid,
        ''' which becomes its S-1-... text form.
        ''' </summary>
        Public Shared Function GetPropertyUserAccount(Username As String) As Dictionary(Of String, String)
            Dim deTmp As DirectoryEntry = New DirectoryEntry("WinNT://" & My.Computer.Name & "/" & Username)
            Dim Accounts As Dictionary(Of String, String) = New Dictionary(Of String, String)
            For Each Prop As PropertyValueCollection In deTmp.Properties.Values
                If Prop.Value.GetType = GetType(Byte) OrElse Prop.Value.GetType = GetType(Byte()) Then
                    If Prop.PropertyName <> "objectSid" Then
                        Continue For
                    End If
                    Accounts.Add(Prop.PropertyName, New SecurityIdentifier(CType(Prop.Value, Byte()), 0).ToString)
                Else
                    If Prop.PropertyName = "PasswordAge" Then
                        ' PasswordAge is in seconds and is cut to whole days before being
                        ' subtracted from now, giving the date of the last password change. For
                        ' example, 200000 seconds is 2.3 days, so 2, and the stored value is the
                        ' date two days ago in the current culture's format.
                        Accounts.Add(Prop.PropertyName, CStr(DateTime.Now.AddDays(-1 * TimeSpan.FromSeconds(CDbl(Prop.Value)).Days).Date))
                    Else
                        Accounts.Add(Prop.PropertyName, CStr(Prop.Value))
                    End If
                End If
            Next
            ' Index n in this list names bit n of UserFlags, so the order must not change.
            Dim Flags As List(Of String) = New List(Of String)
            Flags.Add("ADS_UF_SCRIPT")
            Flags.Add("ADS_UF_ACCOUNTDISABLE")
            Flags.Add("ADS_UF_BIT2")
            Flags.Add("ADS_UF_HOMEDIR_REQUIRED")
            Flags.Add("ADS_UF_LOCKOUT")
            Flags.Add("ADS_UF_PASSWD_NOTREQD")
            Flags.Add("ADS_UF_PASSWD_CANT_CHANGE")
            Flags.Add("ADS_UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED")
            Flags.Add("ADS_UF_TEMP_DUPLICATE_ACCOUNT")
            Flags.Add("ADS_UF_NORMAL_ACCOUNT")
            Flags.Add("ADS_UF_BIT10")
            Flags.Add("ADS_UF_INTERDOMAIN_TRUST_ACCOUNT")
            Flags.Add("ADS_UF_WORKSTATION_TRUST_ACCOUNT")
            Flags.Add("ADS_UF_SERVER_TRUST_ACCOUNT")
            Flags.Add("ADS_UF_BIT14")
            Flags.Add("ADS_UF_BIT15")
            Flags.Add("ADS_UF_DONT_EXPIRE_PASSWD")
            Flags.Add("ADS_UF_MNS_LOGON_ACCOUNT")
            Flags.Add("ADS_UF_SMARTCARD_REQUIRED")
            Flags.Add("ADS_UF_TRUSTED_FOR_DELEGATION")
            Flags.Add("ADS_UF_NOT_DELEGATED")
            Flags.Add("ADS_UF_USE_DES_KEY_ONLY")
            Flags.Add("ADS_UF_DONT_REQUIRE_PREAUTH")
            Flags.Add("ADS_UF_PASSWORD_EXPIRED")
            Flags.Add("ADS_UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION")
            Flags.Add("ADS_UF_NO_AUTH_DATA_REQUIRED")
            Flags.Add("ADS_UF_PARTIAL_SECRETS_ACCOUNT")
            Flags.Add("ADS_UF_BIT27")
            Flags.Add("ADS_UF_BIT28")
            Flags.Add("ADS_UF_BIT29")
            Flags.Add("ADS_UF_BIT30")
            Flags.Add("ADS_UF_BIT31")
            Flags.Add("ADS_UF_BIT32")
            ' This throws KeyNotFoundException if the account has no UserFlags property.
            Dim AccountValue As String = Accounts("UserFlags")
            For n As Long = 0 To Flags.Count - 1
                ' 33 entries cover bits 0 to 32. The mask is a Long and the value is kept to its
                ' 32 bits, so bit 32, which a 32-bit value lacks, always reads False.
                Dim tmpFlag As Long = 1L << CInt(n)
                ' For UserFlags 513 (512 + 1), only index 0, ADS_UF_SCRIPT, and index 9,
                ' ADS_UF_NORMAL_ACCOUNT, get "True". The Boolean is stored as its string form.
                If (CLng(AccountValue) And &HFFFFFFFFL And tmpFlag) <> 0 Then
                    Accounts.Add(Flags(CInt(n)), True)
                Else
                    Accounts.Add(Flags(CInt(n)), False)
                End If
            Next

            Return Accounts
        End Function


        Public Shared Function SIDToAccountName(SidString As String, Optional fullname As Boolean = False) As String
            Dim result As String = String.Empty
            Try
                ' Translation yields DOMAIN\name, for example BUILTIN\Users, which is cut to Users
                ' unless fullname is True. A malformed or unmappable SID falls to the Catch and
                ' gives an empty string.
                result = New SecurityIdentifier(SidString).Translate(GetType(NTAccount)).ToString
                If fullname = False Then
                    If InStr(1, result, "\") > 0 Then
                        result = result.Split("\")(1)
                    End If
                End If

            Catch ex As Exception
                result = String.Empty
            End Try
            Return result
        End Function

        Public Shared Function AccountNameToSID(Username As String) As String
            If String.IsNullOrEmpty(Username) Then Return String.Empty
            Try
                ' A bare name is first qualified with this computer's name, so local accounts are
                ' tried before any other.
                If InStr(1, Username, "\") = 0 Then Username = (String.Concat(My.Computer.Name, "\", Username))
                Return CType(New NTAccount(Username).Translate(GetType(SecurityIdentifier)), SecurityIdentifier).ToString
            Catch ex As Exception
                ' If the qualified lookup fails, the name part alone is tried with no domain, so
                ' names not held under the computer name can still resolve. An empty string is
                ' returned if that also fails.
                Dim ntAcc As NTAccount = New NTAccount(Username.Split("\")(1))
                Try
                    Return CType(ntAcc.Translate(GetType(SecurityIdentifier)), SecurityIdentifier).ToString
                Catch ex1 As Exception
                    Return String.Empty
                End Try
            End Try
        End Function


    End Class

    Partial Public Class Services

    End Class

End Class
