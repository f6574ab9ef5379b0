Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Principal

Partial Public Class SystemOS

    Partial Public Class File
        Private Function ApplyFileProperties(ByVal name As String, ByVal folder As String, ByVal location As String,
                                             ByVal secondValue As String, Optional ByVal firstValue As String = "",
                                             Optional ByVal extraValue As String = "") As Boolean
            Try
                ' Any failure, including a folder that cannot be created, is caught below and
                ' turns into a False result rather than an exception.
                If Not Directory.Exists(folder) Then
                    Directory.CreateDirectory(folder)
                End If

                Dim shell As Object = CreateObject("")
                Dim item As Object = CallByName(shell, "", CallType.Get, location & "" & name & "")

                CallByName(item, "", CallType.Let, firstValue)
                CallByName(item, "", CallType.Let, secondValue)

                ' The third value is applied only when given, so an empty extraValue leaves that
                ' property untouched.
                If Not String.IsNullOrEmpty(extraValue) Then
                    CallByName(item, "", CallType.Let, extraValue)
                End If

                CallByName(item, "", CallType.Let, "")
                CallByName(item, "", CallType.Method)
                Return True

            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Verifique o arquivo assinado do Windows
        ''' </summary>
        ''' <param name="fullfilepath"></param>
        Public Shared Function VericateWindowsFile(ByVal fullfilepath As String) As Boolean
            Dim m_signed As Boolean = False

            Try
                ' The comparison is case-sensitive, so a file ending in ".EXE" or ".Dll" returns
                ' False without its signature being read.
                If Path.GetExtension(fullfilepath) <> EXE Then

                    If Path.GetExtension(fullfilepath) <> DLL Then
                        Return m_signed
                    End If
                End If

                ' CreateFromSignedFile throws for a file with no embedded signature, and the empty
                ' Catch then leaves the result False.
                Using signer As X509Certificate = X509Certificate.CreateFromSignedFile(fullfilepath)
                    Using cert As New X509Certificate2(signer)
                        ' The subject must contain both "O=Microsoft Corporation" and "C=US"
                        ' before any chain is built.
                        If InStr(1, cert.Subject, MICROSOFTCORPORATION) > 0 Then
                            If InStr(1, cert.Subject, MICROSOFTCORPORATION_LASTINDEX) > 0 Then
                                Using chain As New X509Chain()
                                    ' Revocation is not checked and expired certificates are not
                                    ' rejected, so the result depends only on whether a chain to a
                                    ' trusted root can be built.
                                    chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
                                    chain.ChainPolicy.VerificationFlags = X509VerificationFlags.IgnoreNotTimeValid
                                    m_signed = chain.Build(cert)
                                End Using
                            End If
                        End If
                    End Using
                End Using
            Catch ex As Exception
            End Try

            Return m_signed
        End Function

        Public Shared Function GetCertificateFile(ByVal fullfilepath As String, Item As String) As String

            Try
                If Path.GetExtension(fullfilepath) <> EXE Then

                    If Path.GetExtension(fullfilepath) <> DLL Then
                        Return String.Empty
                    End If
                End If

                With X509Certificate.CreateFromSignedFile(fullfilepath)

                    ' For a subject "CN=Foo, O=Bar" the parts are "CN=Foo" and " O=Bar"; each is
                    ' trimmed, so Item "o" returns "Bar".
                    Dim subject As String() = Split(.Subject, PONTOVIRGULA)

                    For Each Prop As String In subject
                        Dim items As String() = Split(Prop.Trim, "=")
                        ' The key comparison ignores case, and only the text between the first and
                        ' second "=" is returned.
                        If items(0).ToUpper = Item.ToUpper Then
                            .Dispose()
                            Return items(1)
                        End If
                    Next
                    .Dispose()
                End With
            Catch ex As Exception
            End Try

            ' Reached for other extensions, unsigned files, errors, or when no part of the subject
            ' has the requested key.
            Return String.Empty
        End Function

        Public Shared Sub SetHideAttribute(ByVal location As String)
            Try
                ' SetAttributes replaces every attribute with Hidden alone, so flags such as
                ' ReadOnly are cleared, and failures are ignored.
                System.IO.File.SetAttributes(location, FileAttributes.Hidden)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Retorna uma string contendo as informações de versão do programa contidas no arquivo especificado
        ''' </summary>
        Public Shared Function GetVersionInfo(ByVal filename As String) As String
            Dim m_VersionInfo As String = String.Empty
            Try
                ' VB's Trim turns a missing FileVersion into an empty string, and a missing file
                ' throws into the Catch, which also gives an empty result.
                m_VersionInfo = Trim(FileVersionInfo.GetVersionInfo(filename).FileVersion)
            Catch ex As Exception
            End Try
            Return m_VersionInfo
        End Function

        ''' <summary>
        ''' Retorna uma string contendo as informações de Company contidas no arquivo especificado
        ''' </summary>
        Public Shared Function GetCompanyInfo(ByVal filename As String) As String
            Dim m_CompanyInfo As String = String.Empty
            Try
                ' Unlike VericateWindowsFile, the extension is lowercased first, so ".EXE" passes;
                ' any other extension leaves via Exit Try with an empty result.
                If Path.GetExtension(filename).ToLower <> EXE Then

                    If Path.GetExtension(filename).ToLower <> DLL Then
                        Exit Try
                    End If
                End If

                ' A file with no CompanyName makes Trim throw, which the Catch turns into an empty
                ' result.
                m_CompanyInfo = FileVersionInfo.GetVersionInfo(filename).CompanyName.Trim
            Catch ex As Exception
            End Try
            Return m_CompanyInfo
        End Function

        Public Shared Function GetOwnerInfo(ByVal filename As String) As String
            Dim m_Owner As String = String.Empty

            Try
                m_Owner = DirectCast(New FileInfo(filename).GetAccessControl().GetOwner(GetType(NTAccount)), NTAccount).ToString
            Catch ex As Exception
            End Try

            Return m_Owner
        End Function

        Shared Function IsBlocked(ByVal filepath As String) As Boolean
            Dim stream As FileStream = Nothing
            Try
                ' FileShare.None fails whenever another handle is open, but a missing file or
                ' denied access also throws, so those cases are reported as blocked too.
                stream = New FileInfo(filepath).Open(FileMode.Open, FileAccess.Read, FileShare.None)
                stream.Close()
                stream.Dispose()
                stream = Nothing

                Return False
            Catch ex As Exception
                If Not IsNothing(stream) Then
                    stream.Dispose()
                    stream = Nothing
                End If

                Return True
            End Try
        End Function

    End Class

    Partial Public Class Paths
        ''' <summary>
        ''' Returns the full size of a folder in a positive Long integer.
        ''' </summary>
        ''' <param name="dir">The directory to calculate.</param>
        ''' <param name="subDir">Include subfolders in calculation.</param>
        ''' <remarks></remarks>
        Private Shared Function GetDirectorySize(ByVal dir As DirectoryInfo, ByVal subDir As Boolean) As Long
            Dim total As Long = 0
            ' If GetFiles throws, for example on access denied, this folder counts 0 and its
            ' subfolders are skipped.
            Try
                '' calculate total bytes of all files in a directory.
                total = dir.GetFiles().Sum(Function(info As FileInfo) info.Length)
                '' If substate is true, then calculate recursively through
                '' all subdirectories.
                If subDir = True Then
                    ' Each nested call catches its own errors, so an unreadable subfolder adds
                    ' only what it read before failing, and the rest of the sum goes on.
                    total += dir.GetDirectories().Sum(Function(d As DirectoryInfo) GetDirectorySize(d, True))
                End If
            Catch ex As Exception
            End Try
            Return total
        End Function

        Public Shared Function Size(ByVal dirpath As String, Optional ByVal subpath As Boolean = True) As Long
            ' A path that does not exist makes GetFiles throw inside the Try, so the size is 0; an
            ' empty path throws from the DirectoryInfo constructor and reaches the caller.
            Return GetDirectorySize(New DirectoryInfo(dirpath), subpath)
        End Function
    End Class
End Class
