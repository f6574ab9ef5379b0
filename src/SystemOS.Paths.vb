Imports System.Configuration.Install
Imports System.Management
Imports System.ServiceProcess
Imports System.Threading
Imports System.Web.Script.Serialization
Imports System.DirectoryServices
Imports System.IO.Compression
Imports System.Security.AccessControl
Imports System.IO

Partial Public Class SystemOS
    Partial Public Class Paths
        ''' <summary>
        ''' Returns only folders that exist when called. Each candidate is added once, but
        ''' List.Contains compares case-sensitively, so paths that differ only in case or a trailing
        ''' backslash are both kept.
        ''' </summary>
        Public Shared Function ListTempPath() As List(Of String)
            Dim ListPath As New List(Of String)()
            Dim DirTemp As String = Environment.GetEnvironmentVariable("")
            ' The trailing backslash lets later segments be appended directly, e.g. "D:\Data"
            ' becomes "D:\Data\" and then "D:\Data\Temp\".
            If Not DirTemp.EndsWith("\") Then
                DirTemp = DirTemp & "\"
            End If
            ' Takes the first three characters as the drive root, e.g. "D:\Data\" gives "D:\".
            ' Throws if the string is shorter than three characters.
            Dim RootDir As String = DirTemp.Substring(0, 3)
            If Not ListPath.Contains(RootDir & "") Then
                ListPath.Add(RootDir & "")
            End If
            If Not ListPath.Contains(Environment.GetEnvironmentVariable("")) Then
                ListPath.Add(Environment.GetEnvironmentVariable(""))
            End If
            If Not ListPath.Contains(Environment.GetEnvironmentVariable("")) Then
                ListPath.Add(Environment.GetEnvironmentVariable(""))
            End If
            If Not ListPath.Contains(DirTemp & "Temp\") Then
                ListPath.Add(DirTemp & "Temp\")
            End If
            If Not ListPath.Contains(DirTemp & "Local\Temp\") Then
                ListPath.Add(DirTemp & "Local\Temp\")
            End If
            If Not ListPath.Contains(RootDir & "") Then
                ListPath.Add(RootDir & "")
            End If
            If Not ListPath.Contains(RootDir & "") Then
                ListPath.Add(RootDir & "")
            End If
            Dim UserDirs As New List(Of String)()
            ' Throws if this folder is missing or unreadable, which aborts the whole listing.
            UserDirs.AddRange(Directory.GetDirectories(RootDir & ""))
            For Each UserDir As String In UserDirs
                If Not ListPath.Contains(UserDir & "") Then
                    ListPath.Add(UserDir & "")
                End If
                If Not ListPath.Contains(UserDir & "") Then
                    ListPath.Add(UserDir & "")
                End If
                If Not ListPath.Contains(UserDir & "") Then
                    ListPath.Add(UserDir & "")
                End If
                If Not ListPath.Contains(UserDir & "") Then
                    ListPath.Add(UserDir & "")
                End If
                If Not ListPath.Contains(UserDir & "") Then
                    ListPath.Add(UserDir & "")
                End If
                If Not ListPath.Contains(UserDir & "") Then
                    ListPath.Add(UserDir & "")
                End If
                If Not ListPath.Contains(UserDir & "") Then
                    ListPath.Add(UserDir & "")
                End If
            Next
            If Not ListPath.Contains(RootDir & "") Then
                ListPath.Add(RootDir & "")
            End If
            If Not ListPath.Contains(Environ("") & "") Then
                ListPath.Add(Environ("") & "")
            End If
            ' Walks backwards so RemoveAt does not shift entries that are still to be checked.
            For i As Integer = ListPath.Count - 1 To 0 Step -1
                If Not Directory.Exists(ListPath.ElementAt(i)) Then
                    ListPath.RemoveAt(i)
                End If
            Next
            Return ListPath
        End Function
        Public Shared Function TempPath() As String
            ' Returns the parent of the application folder, e.g. "C:\App\bin" gives "C:\App", and
            ' Nothing when that folder is a drive root.
            Return IO.Path.GetDirectoryName(My.Application.Info.DirectoryPath)
        End Function
        Public Shared Function DesktopPath() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        End Function
        Public Shared Function WindowsPath() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.Windows)
        End Function
        Public Shared Function SystemPath() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.System)
        End Function
        Public Shared Function SystemPath32() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.SystemX86)
        End Function
        Public Shared Function SystemPath64() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.System)
        End Function
        Public Shared Function ProfileCurrentPath() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        End Function
        Public Shared Function ProfileAllPath() As String
            ' Only the drive root survives, e.g. "C:\Users\Public\Documents" gives "C:\".
            Return Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "My Documents")
        End Function
        Public Shared Sub SetFullControl(dirpath As String)
            Dim dirInfo As DirectoryInfo = New DirectoryInfo(dirpath)
            ' The rule is added to the folder's own access list, so its other rules stay.
            Dim dirAC As DirectorySecurity = dirInfo.GetAccessControl()
            ' NoPropagateInherit passes the rule to direct child folders and files only, not to
            ' their descendants.
            dirAC.AddAccessRule(New FileSystemAccessRule((GetCurrentUser()), FileSystemRights.FullControl, (InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit), PropagationFlags.NoPropagateInherit, AccessControlType.Allow))
            dirInfo.SetAccessControl(dirAC)
        End Sub
        Public Shared Sub CreateDirectoryFullControl(dirpath As String)
            If Not Directory.Exists(dirpath) Then
                Directory.CreateDirectory(dirpath)
            End If
            ' Access is set whether the folder was just created or already existed.
            SetFullControl(dirpath)
        End Sub
        Public Shared Function isDirectory(StringPath As String) As Boolean
            Dim resultado As Boolean = False
            Try
                ' Paths on a missing drive return False without touching the file system further.
                If Directory.Exists(Path.GetPathRoot(StringPath)) Then
                    If Not IO.File.Exists(StringPath) Then
                        ' File.Exists is False for directories, so only non-files get here.
                        ' GetAttributes throws for missing paths, and the handler below turns that
                        ' into False.
                        Dim attributes As FileAttributes = IO.File.GetAttributes(StringPath)
                        If (attributes And FileAttributes.Directory) = FileAttributes.Directory Then
                            resultado = True
                        End If
                    End If
                End If
            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try
            Return resultado
        End Function

    End Class
    Partial Public Class Security
    End Class
End Class
