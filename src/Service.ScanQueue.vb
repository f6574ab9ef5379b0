' Queues files for scanning by an external runClamProc.exe process and decides per path whether
' folder rules include or exclude it. AddFileToScan records the file in the shared
' GlobalVariables.RecentTaskList, builds a command line, starts the process through
' ProcessAyncHelper.RunProcessAsync and appends the returned task to GlobalVariables.ScanTaskList.
' While GlobalVariables.isPausedByPerformance is set, it instead collects paths in ignoredFiles
' and starts nothing. isPathExcludeInNoExt and isPathInclude both match a path against rule
' entries, either by exact equality after a text replacement or by substring containment.
Imports System.IO
Imports Singletons

Partial Public Class Service

    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Paths that arrived while scanning was paused, each kept once thanks to the Contains check in
    ''' AddFileToScan.
    ''' </summary>
    Private ignoredFiles As List(Of String)
    ''' <summary>
    ''' Path-to-flag map that CleanRecentNoExe prunes of every entry whose flag is True.
    ''' </summary>
    Private fileStates2 As Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Maps a path rule to the extensions it lists; isPathInclude uses the first rule that matches.
    ''' </summary>
    Private ReadOnly currentRules As Dictionary(Of String, List(Of String))
    Private ReadOnly excludedPaths As List(Of String)

    Public Sub CleanRecentNoExe()
        Try
            Dim resurrection As Boolean

            GlobalVariables.LogApp.Log(Logger.TipoMensaje.Info, "5940", GlobalVariables.LogDebug)
            ' Count is read once and the loop runs from the last index down, so removing entry i
            ' leaves the indexes still to visit pointing at the same entries; each
            ' ElementAtOrDefault call re-enumerates the dictionary.
            For i As Long = fileStates2.Count - 1 To 0 Step -1

                If fileStates2.Values.ElementAtOrDefault(CInt(i)) Then
                    GlobalVariables.LogApp.Log(Logger.TipoMensaje.Warning, "El archivo: " & fileStates2.Keys.ElementAtOrDefault(CInt(i)), GlobalVariables.LogDebug)

                    resurrection = fileStates2.Remove(fileStates2.Keys.ElementAtOrDefault(CInt(i)))
                Else
                    GlobalVariables.LogApp.Log(Logger.TipoMensaje.Info, StringTable.GetString(27065) & fileStates2.Keys.ElementAtOrDefault(CInt(i)), GlobalVariables.LogDebug)

                End If

            Next

        Catch ex As Exception
            GlobalVariables.LogApp.Log(Logger.TipoMensaje.Error, StringTable.GetString(27084) & ex.Message, GlobalVariables.LogDebug)
        End Try
    End Sub

    Public Sub AddFileToScan(filePath As String)

        ' While paused, the method returns before any tracking or process start.
        If GlobalVariables.isPausedByPerformance Then
            If Not ignoredFiles.Contains(filePath) Then ignoredFiles.Add(filePath)
            Exit Sub
        Else
            ' A path containing the looked-up marker text is skipped when its folder contains the
            ' application's own directory path.
            If InStr(1, filePath.ToLower(), StringTable.GetString(50), CompareMethod.Text) > 0 Then
                Dim fileFolder As Object = Path.GetDirectoryName(filePath).ToLower()
                If InStr(1, CStr(fileFolder), My.Application.Info.DirectoryPath.ToLower(), CompareMethod.Text) > 0 Then
                    Exit Sub
                End If
            End If
        End If

        ' A repeated path keeps the time of its first enqueue.
        If Not GlobalVariables.RecentTaskList.ContainsKey(filePath) Then
            GlobalVariables.RecentTaskList.Add(filePath, DateTime.Now)
        End If

        ' When SearchBinary returns True, the suffix is appended, so C:\a\b becomes C:\a\bNoExt
        ' for both the arguments and RunProcessAsync.
        If SearchBinary(filePath) Then filePath = filePath & "NoExt"

        ScanStatsWriter.UpdateScanStats(StringTable.GetString(15233))

        Try
            Dim EXEfile As String = AppSettings.ClamBinPath & "runClamProc.exe"
            Dim args As String = StringTable.GetString(27152) & ChrW(ResourceBlob.ReadInt32(13720)) & StringTable.GetString(10573) & filePath & StringTable.GetString(10573)

            ' The extra argument is added in two separate cases: a temp-folder path checks only
            ' DataDirectory, and any other path checks only ConfigDirectory.
            If InStr(1, filePath.ToLower(), Path.GetTempPath().ToLower(), CompareMethod.Text) > 0 Then
                If AppSettings.DataDirectory = StringTable.GetString(27227) Then
                    args = args & StringTable.GetString(27240)
                End If
            ElseIf AppSettings.ConfigDirectory = StringTable.GetString(27227) Then
                args = args & StringTable.GetString(27240)
            End If

            If AppSettings.DebugEnabled OrElse GlobalVariables.LogDebug Then

                AppSettings.Log.Write(StringTable.GetString(22090), EXEfile & ChrW(ResourceBlob.ReadInt32(13756)) & args, Nothing)

            End If

            GlobalVariables.LogApp.Log(Logger.TipoMensaje.Info, EXEfile & ChrW(ResourceBlob.ReadInt32(13764)) & args, GlobalVariables.LogDebug)

            ActivateFlexClamProc(ResourceBlob.ReadInt32(13768)) 'ACTIVATE SCAN EXCECUTABLE SERVER

            Dim startInfo As ProcessStartInfo = New ProcessStartInfo()
            startInfo.FileName = EXEfile
            startInfo.Arguments = args
            ' Each flag comes from a stored integer, where any nonzero value means True.
            startInfo.UseShellExecute = ResourceBlob.ReadInt32(13772) <> 0
            startInfo.CreateNoWindow = ResourceBlob.ReadInt32(13776) <> 0
            startInfo.RedirectStandardOutput = ResourceBlob.ReadInt32(13780) <> 0
            startInfo.RedirectStandardError = ResourceBlob.ReadInt32(13784) <> 0
            startInfo.RedirectStandardInput = ResourceBlob.ReadInt32(13788) <> 0

            ' The task goes into the shared ScanTaskList, and filePath, including any NoExt
            ' suffix, is passed along with it.
            GlobalVariables.ScanTaskList.Add(ProcessAyncHelper.RunProcessAsync(startInfo, Nothing, ResourceBlob.ReadInt32(13792), filePath))

        Catch ex As Exception
            ' The RecentTaskList entry added above stays even when building the command or
            ' starting the process fails.
            GlobalVariables.LogApp.Log(Logger.TipoMensaje.Error, StringTable.GetString(27259) & CStr(ex.HResult) & StringTable.GetString(27290) & ex.Message, ResourceBlob.ReadInt32(13800) <> 0)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True at the first matching entry and False for an empty list. Entries containing the
    ''' marker must equal the path after the replacement, while other entries match anywhere inside
    ''' it, so "C:\Data" also matches "C:\Data2\x.txt".
    ''' </summary>
    Public Function isPathExcludeInNoExt(ByVal checkpath As String) As Boolean

        isPathExcludeInNoExt = False

        For i As Integer = 0 To excludedPaths.Count - 1

            If InStr(1, excludedPaths(i), StringTable.GetString(27307), CompareMethod.Text) > 0 Then

                If String.Equals(checkpath.ToLower(), excludedPaths(i).Replace(StringTable.GetString(370), StringTable.GetString(1146)).ToLower()) Then

                    isPathExcludeInNoExt = True
                    Exit For

                End If
            ElseIf InStr(1, checkpath.ToLower(), excludedPaths(i).ToLower(), CompareMethod.Text) > 0 Then

                isPathExcludeInNoExt = True
                Exit For

            End If

        Next


    End Function

    ''' <summary>
    ''' Returns the default string when ext is empty or no rule matches. A matching rule yields the
    ''' second string when its list lacks ext and the third string when it has it. List.Contains is
    ''' case-sensitive, so ".EXE" does not match ".exe".
    ''' </summary>
    Public Function isPathInclude(checkpath As String, ext As String) As String
        'VERIFY THE FOLDER IS INCLUDE OR EXCLUDE IN SCAN
        isPathInclude = StringTable.GetString(20498)

        If String.IsNullOrEmpty(ext) Then

            Return isPathInclude

        End If

        ' Only the first rule in dictionary enumeration order that matches decides the result,
        ' even if a later rule would list the extension.
        For i As Integer = 0 To currentRules.Count - 1

            If InStr(1, currentRules.Keys.ElementAtOrDefault(i), StringTable.GetString(27307), CompareMethod.Text) > 0 Then

                If String.Equals(checkpath.ToLower(), currentRules.Keys.ElementAtOrDefault(i).Replace(StringTable.GetString(370), StringTable.GetString(1146)).ToLower()) Then

                    isPathInclude = StringTable.GetString(20515)

                    If Not currentRules(currentRules.Keys.ElementAtOrDefault(i)).Contains(ext) Then

                        Exit For
                    End If

                    isPathInclude = StringTable.GetString(27316)

                    Exit For

                End If

            ElseIf InStr(1, checkpath.ToLower(), currentRules.Keys.ElementAtOrDefault(i).ToLower(), CompareMethod.Text) > 0 Then

                ' Containment matching here follows the same substring rule as
                ' isPathExcludeInNoExt.
                isPathInclude = StringTable.GetString(20515)

                If Not currentRules(currentRules.Keys.ElementAtOrDefault(i)).Contains(ext) Then

                    Exit For
                End If

                isPathInclude = StringTable.GetString(27316)

                Exit For

            End If

        Next
        Return isPathInclude
    End Function

End Class
