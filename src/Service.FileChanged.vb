' Handles a FileSystemEventArgs change event and decides whether the changed path is queued for
' scanning, recorded as excluded, or dropped. The handler is a long chain of early-exit filters.
' They run in this order: settings gates, folder substring checks against StringTable entries and
' _excludedFolders, the locked-file test, extension comparisons, isPathInclude, mail-folder rules,
' size and pause states, and finally the extension lists and isPathExclude. Accepted files end in
' AddFileToScan followed by WriteScan, while rejected ones return silently or go through
' WriteExclude. State is shared through GlobalVariables, AppSettings and the fields
' _excludedFolders, _fileList, _includedExtensions and _excludedExtensions.
Imports System.IO
Imports System.ServiceProcess
Imports Singletons

Partial Public Class Service
    Inherits ServiceBase

    ''' <summary>
    ''' The handler returns at the first filter that matches, so the order of the checks decides the
    ''' outcome. Moving a check earlier can hide every check after it. e.FullPath is the key passed
    ''' to every helper and list lookup.
    ''' </summary>
    Private Sub OnWatchedFileChanged(ByVal sender As Object, ByVal e As FileSystemEventArgs)

        ' currentStep marks the stage reached. It is reassigned before each stage so that the error log
        ' in the Catch block shows how far this event got before it failed.
        Dim currentStep As String = StringTable.GetString(21634)

        ' Every stage sits inside this Try, so an exception from any helper, such as IsBlocked,
        ' Size or isPathInclude, reaches the Catch below and is logged there.
        Try

            ' Both flags must be True; if either is False the event is ignored before any path
            ' work.
            If Not (AppSettings.IsVerboseLogging AndAlso GlobalVariables.SetupCompleted) Then Exit Sub

            ' Each InStr call takes a start value, the text to search, the text
            ' sought and a CompareMethod. A result above the threshold ends handling for this
            ' event.
            If InStr(ResourceBlob.ReadInt32(11156), e.FullPath, StringTable.GetString(20388), CType(ResourceBlob.ReadInt32(11160), CompareMethod)) > ResourceBlob.ReadInt32(11164) Then Exit Sub

            ' Only the directory part is kept here, so the folder tests below cannot be matched by
            ' text in the file name. It is lowercased to line up with the lowercased list entries
            ' it is searched for.
            Dim pathFolder As String = LCase(Path.GetDirectoryName(e.FullPath))
            Dim fileName As String = LCase(Path.GetFileName(e.FullPath))
            ' Declared outside the checks because it is read again near the end, in the size check
            ' and the no-extension branch.
            Dim fileLocked As Boolean
            Dim extension As String

            ' The first entry in _excludedFolders that matches the changed path ends handling. The
            ' debug log below is written only for that first match.
            For Each CurrentPath As String In _excludedFolders
                ' Each list entry is lowercased before the search, so both sides of the InStr are
                ' lowercase.
                If InStr(ResourceBlob.ReadInt32(11168), pathFolder, LCase(CurrentPath), CType(ResourceBlob.ReadInt32(11172), CompareMethod)) > ResourceBlob.ReadInt32(11176) Then
                    If AppSettings.DebugEnabled Then
                        ' The debug entry is skipped when the file name equals a name built from
                        ' StringTable entry 18569, with one character removed, plus entry 15026.
                        ' The third String.Compare argument is the ignore-case flag, taken from
                        ' whether the blob value is nonzero.
                        If String.Compare(fileName, String.Concat(LCase(StringTable.GetString(18569).Replace(ChrW(ResourceBlob.ReadInt32(11180)), String.Empty)), StringTable.GetString(15026)), ResourceBlob.ReadInt32(11184) <> 0) <> 0 Then
                            AppSettings.Log.Debug(StringTable.GetString(21643), String.Concat(CurrentPath, StringTable.GetString(21256), e.FullPath), Nothing)
                        End If
                    End If
                    ' Returns whether or not the debug entry was written.
                    Exit Sub
                End If
            Next

            If AppSettings.DebugEnabled Then
                ' The same file-name test as in the loop keeps that one name out of the debug log.
                If String.Compare(fileName, String.Concat(LCase(StringTable.GetString(18569).Replace(ChrW(ResourceBlob.ReadInt32(11188)), String.Empty)), StringTable.GetString(15026)), ResourceBlob.ReadInt32(11192) <> 0) <> 0 Then
                    AppSettings.Log.Debug(StringTable.GetString(21688), e.FullPath, Nothing)
                End If
            End If

            ' Both substrings must be present in the folder for this exit; a folder matching only
            ' the first continues.
            If InStr(ResourceBlob.ReadInt32(11196), pathFolder, StringTable.GetString(21703), CType(ResourceBlob.ReadInt32(11200), CompareMethod)) > ResourceBlob.ReadInt32(11204) Then
                If InStr(ResourceBlob.ReadInt32(11208), pathFolder, StringTable.GetString(21742), CType(ResourceBlob.ReadInt32(11212), CompareMethod)) > ResourceBlob.ReadInt32(11216) Then
                    Exit Sub
                End If
            End If

            If InStr(ResourceBlob.ReadInt32(11220), pathFolder, StringTable.GetString(18459), CType(ResourceBlob.ReadInt32(11224), CompareMethod)) > ResourceBlob.ReadInt32(11228) Then
                Exit Sub
            End If

            ' Marks the locked-file stage, so a failure inside IsBlocked is logged with this
            ' label.
            currentStep = StringTable.GetString(21751)

            fileLocked = SystemOS.File.IsBlocked(e.FullPath)
            ' A locked file is dropped without any exclude or scan record.
            If fileLocked Then Exit Sub

            currentStep = StringTable.GetString(21766)

            ' Path.GetExtension gives an empty string when the name has no extension, which the
            ' empty-extension branch further down relies on.
            extension = LCase(Path.GetExtension(e.FullPath))

            currentStep = StringTable.GetString(21781)

            ' A result of 0 from any one of these seven comparisons sends the file to
            ' WriteExclude and stops. The OrElse chain stops at the first 0.
            If String.Compare(extension, StringTable.GetString(18682), ResourceBlob.ReadInt32(11232) <> 0) = 0 OrElse String.Compare(extension, StringTable.GetString(15026), ResourceBlob.ReadInt32(11236) <> 0) = 0 OrElse String.Compare(extension, StringTable.GetString(18620), ResourceBlob.ReadInt32(11240) <> 0) = 0 OrElse String.Compare(extension, StringTable.GetString(8898), ResourceBlob.ReadInt32(11244) <> 0) = 0 OrElse String.Compare(extension, StringTable.GetString(20414), ResourceBlob.ReadInt32(11248) <> 0) = 0 OrElse String.Compare(extension, StringTable.GetString(18715), ResourceBlob.ReadInt32(11252) <> 0) = 0 OrElse String.Compare(extension, StringTable.GetString(18704), ResourceBlob.ReadInt32(11256) <> 0) = 0 Then
                ' WriteExclude records the full path with a reason text from StringTable.
                WriteExclude(StringTable.GetString(21800), e.FullPath, Nothing)
                Exit Sub
            End If

            If String.Compare(extension, StringTable.GetString(18551), ResourceBlob.ReadInt32(11260) <> 0) = 0 Then
                ' Only this one extension triggers the VericateWindowsFile test. A True result
                ' drops the file and False lets it continue.
                If SystemOS.File.VericateWindowsFile(e.FullPath) Then
                    Exit Sub
                End If
            End If

            ' isPathInclude returns a text token, not a Boolean, and the comparisons below branch
            ' on its value.
            Dim destination As String = isPathInclude(e.FullPath, extension)

            ' Only a destination equal to entry 20498 falls through to the later filters. Any
            ' other value settles the file inside this block, either as excluded or as queued.
            If String.Compare(destination, StringTable.GetString(20498), ResourceBlob.ReadInt32(11264) <> 0) <> 0 Then
                ' Inside the first branch, a further result of 0 goes to WriteExclude. Any other
                ' value takes the AddFileToScan/WriteScan path.
                If String.Compare(destination, StringTable.GetString(20515), ResourceBlob.ReadInt32(11268) <> 0) = 0 Then
                    WriteExclude(StringTable.GetString(21821), e.FullPath, Nothing)
                    Exit Sub
                End If
                AddFileToScan(e.FullPath)
                WriteScan(StringTable.GetString(21850), e.FullPath, Nothing)
                Exit Sub
            End If

            ' Marks the start of the mail-folder stages.
            currentStep = StringTable.GetString(21887)

            If GlobalVariables.MailScan Then
                ' This first mail block applies only when MailScan is on, MailFilter is on and
                ' MailServer equals entry 15913.
                If String.Compare(GlobalVariables.MailServer, StringTable.GetString(15913), ResourceBlob.ReadInt32(11272) <> 0) = 0 AndAlso GlobalVariables.MailFilter Then
                    ' A file already in _excludedExtensions under MailPath is skipped, so it is not
                    ' handled twice.
                    If _excludedExtensions.Contains(extension) Then
                        If InStr(ResourceBlob.ReadInt32(11276), pathFolder, LCase(GlobalVariables.MailPath), CType(ResourceBlob.ReadInt32(11280), CompareMethod)) > ResourceBlob.ReadInt32(11284) Then
                            Exit Sub
                        End If
                    End If
                    ' For these two extensions the file is dropped when its folder contains the
                    ' lowercased MailTemp path.
                    If String.Compare(extension, StringTable.GetString(20596), ResourceBlob.ReadInt32(11288) <> 0) = 0 OrElse String.Compare(extension, StringTable.GetString(20605), ResourceBlob.ReadInt32(11292) <> 0) = 0 Then
                        If InStr(ResourceBlob.ReadInt32(11296), pathFolder, LCase(GlobalVariables.MailTemp), CType(ResourceBlob.ReadInt32(11300), CompareMethod)) > ResourceBlob.ReadInt32(11304) Then
                            Exit Sub
                        End If
                    End If
                End If
            End If

            If GlobalVariables.MailScan Then
                If String.Compare(GlobalVariables.MailServer, StringTable.GetString(15934), ResourceBlob.ReadInt32(11308) <> 0) = 0 AndAlso GlobalVariables.MailFilter Then
                    ' The search text is the parent directory of MailPathData followed by entry
                    ' 20614.
                    Dim matchPosition As Integer = InStr(ResourceBlob.ReadInt32(11312), pathFolder, String.Concat(Path.GetDirectoryName(GlobalVariables.MailPathData), StringTable.GetString(20614)), CType(ResourceBlob.ReadInt32(11316), CompareMethod))
                    ' The position is turned into text, lowercased and read back by Val before it
                    ' is compared with a Double threshold. For example, position 5 gives "5" and
                    ' then 5.0.
                    If Val(LCase(CStr(matchPosition))) > ResourceBlob.ReadDouble(11320) Then
                        Exit Sub
                    End If
                    ' For these three extensions, a folder under MailPathData or MailTemp ends
                    ' handling.
                    If String.Compare(extension, StringTable.GetString(18704), ResourceBlob.ReadInt32(11328) <> 0) = 0 OrElse String.Compare(extension, StringTable.GetString(20629), ResourceBlob.ReadInt32(11332) <> 0) = 0 OrElse String.Compare(extension, StringTable.GetString(8898), ResourceBlob.ReadInt32(11336) <> 0) = 0 Then
                        If InStr(ResourceBlob.ReadInt32(11340), pathFolder, LCase(GlobalVariables.MailPathData), CType(ResourceBlob.ReadInt32(11344), CompareMethod)) > ResourceBlob.ReadInt32(11348) Then
                            Exit Sub
                        End If
                        If InStr(ResourceBlob.ReadInt32(11352), pathFolder, LCase(GlobalVariables.MailTemp), CType(ResourceBlob.ReadInt32(11356), CompareMethod)) > ResourceBlob.ReadInt32(11360) Then
                            Exit Sub
                        End If
                    End If
                End If
            End If

            ' A match on either of the two folder substrings is enough to exit.
            If InStr(ResourceBlob.ReadInt32(11364), pathFolder, StringTable.GetString(21928), CType(ResourceBlob.ReadInt32(11368), CompareMethod)) > ResourceBlob.ReadInt32(11372) OrElse InStr(ResourceBlob.ReadInt32(11376), pathFolder, StringTable.GetString(21957), CType(ResourceBlob.ReadInt32(11380), CompareMethod)) > ResourceBlob.ReadInt32(11384) Then
                Exit Sub
            End If

            ' All three nested checks must match for this exit, and the last one depends on the
            ' current year.
            If InStr(ResourceBlob.ReadInt32(11388), pathFolder, StringTable.GetString(20714), CType(ResourceBlob.ReadInt32(11392), CompareMethod)) > ResourceBlob.ReadInt32(11396) Then
                If InStr(ResourceBlob.ReadInt32(11400), pathFolder, StringTable.GetString(20729), CType(ResourceBlob.ReadInt32(11404), CompareMethod)) > ResourceBlob.ReadInt32(11408) Then
                    ' The third check builds its search text from StringTable entry 75 on both
                    ' sides of the year of DateTime.Now.
                    If InStr(ResourceBlob.ReadInt32(11412), pathFolder, String.Concat(StringTable.GetString(75), Convert.ToString(Year(DateTime.Now)), StringTable.GetString(75)), CType(ResourceBlob.ReadInt32(11416), CompareMethod)) > ResourceBlob.ReadInt32(11420) Then
                        Exit Sub
                    End If
                End If
            End If

            If InStr(ResourceBlob.ReadInt32(11424), pathFolder, StringTable.GetString(20714), CType(ResourceBlob.ReadInt32(11428), CompareMethod)) > ResourceBlob.ReadInt32(11432) Then
                ' The second search text joins entry 20729 with the lowercased entry 18569, in
                ' which one character is replaced by entry 75.
                If InStr(ResourceBlob.ReadInt32(11436), pathFolder, String.Concat(StringTable.GetString(20729), LCase(StringTable.GetString(18569)).Replace(ChrW(ResourceBlob.ReadInt32(11440)), StringTable.GetString(75))), CType(ResourceBlob.ReadInt32(11444), CompareMethod)) > ResourceBlob.ReadInt32(11448) Then
                    Exit Sub
                End If
            End If

            If Not fileLocked Then
                ' Files whose size is below the blob threshold are dropped.
                If SystemOS.File.Size(e.FullPath) < ResourceBlob.ReadInt32(11452) Then
                    Exit Sub
                End If
            End If

            ' While paused, the path is only logged and remembered in _fileList, not passed to
            ' AddFileToScan. The Contains test keeps a repeated event from logging or adding the
            ' same path twice.
            If GlobalVariables.isPausedByPerformance Then
                If Not _fileList.Contains(e.FullPath) Then
                    WriteScan(StringTable.GetString(21280), e.FullPath, Nothing)
                    _fileList.Add(e.FullPath)
                End If
                Exit Sub
            End If

            ' The same record-once pattern applies when DiagnosticMode is above the threshold.
            If AppSettings.DiagnosticMode > ResourceBlob.ReadInt32(11456) Then
                If Not _fileList.Contains(e.FullPath) Then
                    WriteScan(StringTable.GetString(20659), e.FullPath, Nothing)
                    _fileList.Add(e.FullPath)
                End If
                Exit Sub
            End If

            ' A path already present in RecentTaskList is recorded once in _fileList and is not
            ' queued again.
            If GlobalVariables.RecentTaskList.ContainsKey(e.FullPath) Then
                If Not _fileList.Contains(e.FullPath) Then
                    WriteScan(StringTable.GetString(21357), e.FullPath, Nothing)
                    _fileList.Add(e.FullPath)
                End If
                Exit Sub
            End If

            ' These two folders go straight to AddFileToScan and skip the busy, failed, pending
            ' and sender checks below.
            If InStr(ResourceBlob.ReadInt32(11460), pathFolder, StringTable.GetString(21420), CType(ResourceBlob.ReadInt32(11464), CompareMethod)) > ResourceBlob.ReadInt32(11468) OrElse InStr(ResourceBlob.ReadInt32(11472), pathFolder, StringTable.GetString(21443), CType(ResourceBlob.ReadInt32(11476), CompareMethod)) > ResourceBlob.ReadInt32(11480) Then
                AddFileToScan(e.FullPath)
                WriteScan(StringTable.GetString(21980), e.FullPath, Nothing)
                Exit Sub
            End If

            ' Scan statistics are updated only for files that reach this point.
            ScanStatsWriter.UpdateScanStats(StringTable.GetString(20898))

            currentStep = StringTable.GetString(20909)

            ' When the extension is empty and isPathExcludeInNoExt returns False, the
            ' file is handled at once and the later list checks are skipped.
            If String.IsNullOrEmpty(extension) Then
                If Not isPathExcludeInNoExt(e.FullPath) Then

                    currentStep = StringTable.GetString(22007)

                    ' This returns only when the file was found locked earlier.
                    If fileLocked Then Exit Sub

                    AddFileToScan(e.FullPath)
                    ' This WriteScan logs the containing directory rather than the full path.
                    WriteScan(StringTable.GetString(22054), Path.GetDirectoryName(e.FullPath), Nothing)
                    Exit Sub
                End If
            End If

            ' A file listed in _includedExtensions is sent through AddFileToScan again and not skipped.
            If _includedExtensions.Contains(extension) Then

                ' The stage label is set before queueing, so a failure in AddFileToScan is logged
                ' with it.
                currentStep = StringTable.GetString(22007)

                AddFileToScan(e.FullPath)
                WriteScan(StringTable.GetString(21980), Path.GetDirectoryName(e.FullPath), Nothing)
                Exit Sub
            End If

            ' Marks the excluded-extension stage.
            currentStep = StringTable.GetString(22067)

            ' A file already pending stops here, so _excludedExtensions gets no duplicate entry.
            If _excludedExtensions.Contains(extension) Then Exit Sub

            currentStep = StringTable.GetString(21526)

            ' When isPathExclude returns True, the file is not passed on.
            If isPathExclude(Path.GetDirectoryName(e.FullPath)) Then Exit Sub

            ' Marks the final queueing stage.
            currentStep = StringTable.GetString(22090)

            ' Only files that passed every earlier check reach this final
            ' AddFileToScan/WriteScan pair.
            AddFileToScan(e.FullPath)
            ' As in the other branches, the logged text is the directory and not the file path.
            WriteScan(StringTable.GetString(22054), Path.GetDirectoryName(e.FullPath), Nothing)

        Catch ex As Exception

            ' The error report goes to the application logger in GlobalVariables.
            Dim appLogger As Logger = GlobalVariables.LogApp
            Dim messageType As Integer = ResourceBlob.ReadInt32(11484)
            ' The title joins a fixed prefix with the message that Logger.GetMessage extracts from
            ' the exception.
            Dim title As String = String.Concat(StringTable.GetString(22117), Logger.GetMessage(ex))
            ' The array length and every slot index come from the resource blob, so the four
            ' assignments below depend on those stored values.
            Dim details(ResourceBlob.ReadInt32(11488) - 1) As String
            details(ResourceBlob.ReadInt32(11492)) = StringTable.GetString(17337)
            details(ResourceBlob.ReadInt32(11496)) = StringTable.GetString(22160)
            ' Convert.ToString turns a Nothing stack trace into an empty string instead of
            ' failing.
            details(ResourceBlob.ReadInt32(11500)) = Convert.ToString(ex.StackTrace)
            ' currentStep records the last stage reached, which tells apart failures with the same
            ' exception.
            details(ResourceBlob.ReadInt32(11504)) = currentStep

            ' The integer message type is cast to Logger.TipoMensaje, and the final flag is True
            ' when the blob value is nonzero.
            appLogger.Reg(CType(messageType, Logger.TipoMensaje), title, details.ToList(), ResourceBlob.ReadInt32(11508) <> 0)

        End Try

    End Sub
End Class
