' Decides whether a path should be skipped and writes three optional text logs (include, exclude,
' scan) next to the application. isPathExclude reads the shared _ignoredPathsByRoot map, whose
' keys are path fragments or patterns and whose values are extension lists. The three writers
' share one line format and are each gated by their own enabled flag. Each writer appends to its
' own file and sends any failure to GlobalVariables.LogApp instead of throwing.
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.CompilerServices
Imports Microsoft.Win32

Partial Public Class Service
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Returns True to skip the path. Checks run in order: a missing extension, a creation time
    ''' under one minute old or an unreadable time, then the first matching key in
    ''' _ignoredPathsByRoot.
    ''' </summary>
    Public Function isPathExclude(ByVal checkpath As String) As Boolean
        Dim vDirectoryExist As Boolean = False
        ' The extension keeps its leading dot and is lowercased, for example ".log". Entries in
        ' the extension lists only match when stored in that same form.
        Dim vCheckName As String = IO.Path.GetExtension(checkpath).ToLower()
        ' A path with no extension, such as a folder or "README", is always excluded.
        If String.Compare(vCheckName, "", True) = 0 Then
            isPathExclude = True
            Exit Function
        End If
        If InStr(1, checkpath.ToLower(), "\", CompareMethod.Text) > 0 Then
            Try
                Dim vMimimoDir As Date = IO.Directory.GetCreationTime(checkpath)
                ' An item created at 10:00:30 is still excluded at 10:01:00, because 10:01:30 is
                ' later than now. It stops being excluded after 10:01:30.
                If Date.Compare(vMimimoDir.AddMinutes(1), Date.Now) > 0 Then
                    vMimimoDir = Nothing
                    isPathExclude = True
                    Exit Function
                Else
                    vMimimoDir = Nothing
                End If
            Catch ex As System.Exception
                ' Any error while reading the creation time also excludes the path.
                isPathExclude = True
                Exit Function
            End Try
        End If
        ' Only the first key that matches decides the result. Every matching branch leaves the
        ' loop, so later keys are never consulted.
        For vcMownDirs As Integer = 0 To _ignoredPathsByRoot.Count - 1
            If InStr(1, _ignoredPathsByRoot.Keys(vcMownDirs), "*", CompareMethod.Text) > 0 Then
                ' A key containing "*" is used as a regular expression. Its backslashes are
                ' doubled and it is lowercased, then it is matched against the lowercased path.
                If Not Regex.IsMatch(checkpath.ToLower(), _ignoredPathsByRoot.Keys(vcMownDirs).Replace("\", "\\").ToLower()) Then
                    Continue For
                End If
                ' An empty extension list ignores every file under that key.
                If _ignoredPathsByRoot(_ignoredPathsByRoot.Keys(vcMownDirs)).Count = 0 Then
                    vDirectoryExist = True
                    Exit For
                End If
                ' If the key matches but the extension is not listed, the loop stops and the
                ' result stays False.
                If Not _ignoredPathsByRoot(_ignoredPathsByRoot.Keys(vcMownDirs)).Contains(vCheckName) Then
                    Exit For
                End If
                vDirectoryExist = True
                Exit For
            End If
            ' A key without "*" matches as a case-insensitive substring anywhere in the path. For
            ' example, path "C:\Data\Tmp\a.LOG" with key "c:\data\tmp" and list {".log"} returns
            ' True; with list {".txt"} it returns False.
            If InStr(1, checkpath.ToLower(), _ignoredPathsByRoot.Keys(vcMownDirs).ToLower(), CompareMethod.Text) <> 0 Then
                If _ignoredPathsByRoot(_ignoredPathsByRoot.Keys(vcMownDirs)).Count = 0 Then
                    vDirectoryExist = True
                    Exit For
                End If
                If Not _ignoredPathsByRoot(_ignoredPathsByRoot.Keys(vcMownDirs)).Contains(vCheckName) Then
                    Exit For
                End If
                vDirectoryExist = True
                Exit For
            End If
        Next

        isPathExclude = vDirectoryExist
    End Function

    ''' <summary>
    ''' Appends one line to the include log, but only while _includeEnabled is set.
    ''' </summary>
    Public Sub WriteInclude(ByVal code As String, ByVal sMensaje As String, Optional Data As List(Of String) = Nothing)
        If _includeEnabled = True Then
            ' The file name is the app path, then the assembly name, then "IncludeLog", with no
            ' extension.
            Dim fileName As String = Funciones.GetAppPath() & Reflection.Assembly.GetExecutingAssembly().GetName().Name & "IncludeLog"
            Dim vFileMode As System.IO.FileMode = IO.FileMode.Append
            Try
                ' FileShare.ReadWrite lets other handles keep the file open for reading or writing
                ' while this line is appended.
                Using fs As Stream = New FileStream(fileName, vFileMode, FileAccess.Write, FileShare.ReadWrite)
                    If fs.CanWrite Then
                        Dim vmessage As New StringBuilder
                        Dim vDate = Date.Now()
                        ' The line looks like "<now> CODE message; a, b;". The date uses its
                        ' default ToString format, and the Data part is added only when a list is
                        ' passed.
                        vmessage.Append(vDate.ToString() & " " & code & " ")
                        vmessage.Append(sMensaje)
                        If Not IsNothing(Data) Then
                            vmessage.Append("; " & Join(Data.ToArray(), ", ") & ";")
                        End If
                        Using sw As StreamWriter = New StreamWriter(fs)
                            sw.WriteLine(vmessage.ToString())
                        End Using
                    End If

                End Using
            Catch ex As System.Exception
                ' Failures are reported with the message text and never reach the caller.
                GlobalVariables.LogApp.Error("WriteInclude", "Error: " & ex.Message, New String() {sMensaje}.ToList())
                Exit Sub
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same format and error handling as WriteInclude, writing to the "ExcludeLog" file while
    ''' _excludeEnabled is set.
    ''' </summary>
    Public Sub WriteExclude(ByVal code As String, ByVal sMensaje As String, Optional Data As List(Of String) = Nothing)
        If _excludeEnabled = True Then
            Dim fileName As String = Funciones.GetAppPath() & Reflection.Assembly.GetExecutingAssembly().GetName().Name & "ExcludeLog"
            Dim vFileMode As System.IO.FileMode = IO.FileMode.Append
            Try
                Using fs As Stream = New FileStream(fileName, vFileMode, FileAccess.Write, FileShare.ReadWrite)
                    If fs.CanWrite Then
                        Dim vmessage As New StringBuilder
                        Dim vDate = Date.Now()
                        vmessage.Append(vDate.ToString() & " " & code & " ")
                        vmessage.Append(sMensaje)
                        If Not IsNothing(Data) Then
                            vmessage.Append("; " & Join(Data.ToArray(), ", ") & ";")
                        End If
                        Using sw As StreamWriter = New StreamWriter(fs)
                            sw.WriteLine(vmessage.ToString())
                        End Using
                    End If

                End Using
            Catch ex As System.Exception
                GlobalVariables.LogApp.Error("WriteExclude", "Error: " & ex.Message, New String() {sMensaje}.ToList())
                Exit Sub
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same format and error handling as WriteInclude, writing to the "ScanLog" file while
    ''' _scanEnabled is set.
    ''' </summary>
    Public Sub WriteScan(ByVal code As String, ByVal sMensaje As String, Optional Data As List(Of String) = Nothing)
        If _scanEnabled = True Then
            Dim fileName As String = Funciones.GetAppPath() & Reflection.Assembly.GetExecutingAssembly().GetName().Name & "ScanLog"
            Dim vFileMode As System.IO.FileMode = IO.FileMode.Append
            Try
                Using fs As Stream = New FileStream(fileName, vFileMode, FileAccess.Write, FileShare.ReadWrite)
                    If fs.CanWrite Then
                        Dim vmessage As New StringBuilder
                        Dim vDate = Date.Now()
                        vmessage.Append(vDate.ToString() & " " & code & " ")
                        vmessage.Append(sMensaje)
                        If Not IsNothing(Data) Then
                            vmessage.Append("; " & Join(Data.ToArray(), ", ") & ";")
                        End If
                        Using sw As StreamWriter = New StreamWriter(fs)
                            sw.WriteLine(vmessage.ToString())
                        End Using
                    End If
                End Using
            Catch ex As System.Exception
                GlobalVariables.LogApp.Error("WriteScan", "Error: " & ex.Message, New String() {sMensaje}.ToList())
                Exit Sub
            End Try
        End If
    End Sub
End Class
