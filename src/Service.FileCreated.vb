' Filters one file-system watcher event for the Service class and, when a file gets through every
' check, records it through WriteScan and adds its path to _fileList. The event is checked in a
' fixed order: change type and settings flags, blocked extensions, blocked or freshly written
' files, excluded folders, the isPathInclude verdict, size, the mail-client folders, diagnostic
' mode, fixed path patterns and recent tasks. Only then do the extension lists decide whether to
' queue the file. The handler shares _fileList, the folder and extension lists and GlobalVariables
' with the rest of the class. CurrentTAsk is updated before each stage so the error log can show
' which stage failed.
Imports System.IO
Imports System.Management
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Text
Imports Microsoft.Win32
Imports Singletons

Partial Public Class Service
    Inherits ServiceBase


    Private Sub OnFileCreated(sender As Object, e As FileSystemEventArgs)

        ' Holds the name of the stage in progress. It is overwritten before each later stage and
        ' read only by the Catch block.
        Dim CurrentTAsk As String = StringTable.GetString(20337)

        Try

            ' Events whose ChangeType differs from the stored value end here, so other kinds of
            ' watcher event never reach the filters below.
            If e.ChangeType <> ResourceBlob.ReadInt32(10756) Then
                Return
            End If

            ' The handler goes on only when IsVerboseLogging is True and SetupCompleted is also
            ' True. Every other combination returns.
            If AppSettings.IsVerboseLogging = True Then
                If GlobalVariables.SetupCompleted = False Then
                    Return
                End If
            Else
                Return
            End If

            ' InStr starts at a stored position. When the table string is found in the full path
            ' past the stored threshold, the event is dropped.
            If InStr(ResourceBlob.ReadInt32(10760), e.FullPath, StringTable.GetString(20388), CType(ResourceBlob.ReadInt32(10764), CompareMethod)) > ResourceBlob.ReadInt32(10768) Then

                Exit Sub

            End If

            CurrentTAsk = StringTable.GetString(20407)

            ' Path.GetExtension includes the leading dot and yields an empty string for files
            ' without an extension. LCase makes all later extension tests case-insensitive.
            Dim pExtension As String = LCase(Path.GetExtension(e.FullPath))

            ' The third argument of each String.Compare is the ignoreCase flag, built from a
            ' stored integer being nonzero. A match with any of the nine listed extensions ends
            ' the handler.
            If String.Compare(pExtension, StringTable.GetString(18682), ResourceBlob.ReadInt32(10772) <> 0) = 0 OrElse
               String.Compare(pExtension, StringTable.GetString(15026), ResourceBlob.ReadInt32(10776) <> 0) = 0 OrElse
               String.Compare(pExtension, StringTable.GetString(18620), ResourceBlob.ReadInt32(10780) <> 0) = 0 OrElse
               String.Compare(pExtension, StringTable.GetString(8898), ResourceBlob.ReadInt32(10784) <> 0) = 0 OrElse
               String.Compare(pExtension, StringTable.GetString(20414), ResourceBlob.ReadInt32(10788) <> 0) = 0 OrElse
               String.Compare(pExtension, StringTable.GetString(18715), ResourceBlob.ReadInt32(10792) <> 0) = 0 OrElse
               String.Compare(pExtension, StringTable.GetString(18704), ResourceBlob.ReadInt32(10796) <> 0) = 0 OrElse
               String.Compare(pExtension, StringTable.GetString(20423), ResourceBlob.ReadInt32(10800) <> 0) = 0 OrElse
               String.Compare(pExtension, StringTable.GetString(20432), ResourceBlob.ReadInt32(10804) <> 0) = 0 Then

                Exit Sub

            End If

            CurrentTAsk = StringTable.GetString(20439)

            If SystemOS.File.IsBlocked(e.FullPath) Then

                Return

            End If


            Dim DateCreated As DateTime = DateTime.Now
            Dim DateModified As DateTime = DateTime.Now

            Try

                ' If reading the timestamp throws, DateModified keeps the value it was given just
                ' above, and the comparison below still runs.
                DateModified = File.GetLastWriteTime(e.FullPath)

            Catch ex As Exception
            End Try

            ' The handler goes on only when Date.Compare returns 0 for the two values.
            If Date.Compare(DateCreated, DateModified) <> 0 Then

                Return
            End If

            ' While paused for performance, a path already in _fileList is dropped before the
            ' delay below. Repeated events then cost nothing.
            If GlobalVariables.isPausedByPerformance Then
                If _fileList.Contains(e.FullPath) Then
                    Exit Sub
                End If

            End If

            ' Blocks the thread running this event for a stored number of milliseconds before the
            ' folder checks.
            Threading.Thread.Sleep(ResourceBlob.ReadInt32(10808))

            ' The lower-cased folder of the file is the subject of every later substring test.
            Dim pPath As String = LCase(Path.GetDirectoryName(e.FullPath))


            CurrentTAsk = StringTable.GetString(20450)

            ' The first entry of _excludedFolders that passes the test against pPath ends the
            ' handler.
            For Each watchedPath As String In _excludedFolders
                If InStr(ResourceBlob.ReadInt32(10812), pPath, LCase(watchedPath), CType(ResourceBlob.ReadInt32(10816), CompareMethod)) > ResourceBlob.ReadInt32(10820) Then
                    Return
                End If
            Next

            CurrentTAsk = StringTable.GetString(20471)

            ' The file continues past this block only when isPathInclude returns the first table
            ' string. The second string logs an exclusion and stops. Any other value logs a scan,
            ' hands the path to AddFileToScan and stops without touching _fileList.
            Dim destination As String = isPathInclude(e.FullPath, pExtension)

            If String.Compare(destination, StringTable.GetString(20498), ResourceBlob.ReadInt32(10824) <> 0) <> 0 Then

                If String.Compare(destination, StringTable.GetString(20515), ResourceBlob.ReadInt32(10828) <> 0) = 0 Then
                    WriteExclude(StringTable.GetString(20530), e.FullPath, Nothing)
                    Return
                End If

                WriteScan(StringTable.GetString(20559), e.FullPath, Nothing)
                AddFileToScan(e.FullPath)
                Return

            End If

            ' Files smaller than the stored size threshold are ignored.
            If SystemOS.File.Size(e.FullPath) < ResourceBlob.ReadInt32(10832) Then

                Exit Sub

            End If

            CurrentTAsk = StringTable.GetString(15913)

            ' The first mail block applies only when mail scanning and mail filtering are both on
            ' and MailServer matches the same table entry just stored in CurrentTAsk.
            If GlobalVariables.MailScan AndAlso String.Compare(GlobalVariables.MailServer, StringTable.GetString(15913), ResourceBlob.ReadInt32(10836) <> 0) = 0 AndAlso GlobalVariables.MailFilter Then

                ' The mail-path test applies only to extensions listed in _excludedExtensions.
                If _excludedExtensions.Contains(pExtension) Then

                    If InStr(ResourceBlob.ReadInt32(10840), pPath, LCase(GlobalVariables.MailPath), CType(ResourceBlob.ReadInt32(10844), CompareMethod)) > ResourceBlob.ReadInt32(10848) Then

                        Exit Sub

                    End If

                End If

                ' For the two listed extensions, files inside MailTemp are skipped.
                If String.Compare(pExtension, StringTable.GetString(20596), ResourceBlob.ReadInt32(10852) <> 0) = 0 OrElse String.Compare(pExtension, StringTable.GetString(20605), ResourceBlob.ReadInt32(10856) <> 0) = 0 Then

                    If InStr(ResourceBlob.ReadInt32(10860), pPath, LCase(GlobalVariables.MailTemp), CType(ResourceBlob.ReadInt32(10864), CompareMethod)) > ResourceBlob.ReadInt32(10868) Then

                        Exit Sub

                    End If

                End If

            End If

            CurrentTAsk = StringTable.GetString(15934)

            If GlobalVariables.MailScan Then

                If String.Compare(GlobalVariables.MailServer, StringTable.GetString(15934), ResourceBlob.ReadInt32(10872) <> 0) = 0 AndAlso GlobalVariables.MailFilter Then

                    ' Searches for the parent folder of MailPathData joined with a table suffix.
                    ' Unlike the other searches, this pattern is not lower-cased, so a match
                    ' depends on the stored compare mode.
                    Dim position As Integer = InStr(ResourceBlob.ReadInt32(10876), pPath, String.Concat(Path.GetDirectoryName(GlobalVariables.MailPathData), StringTable.GetString(20614)), CType(ResourceBlob.ReadInt32(10880), CompareMethod))

                    ' The Integer position becomes a string and then a Double through Val; LCase
                    ' leaves the digits unchanged. For example, a match at position 12 gives "12"
                    ' and then 12.0, which is compared with the stored Double threshold.
                    If Val(LCase(CStr(position))) > ResourceBlob.ReadDouble(10884) Then

                        Return

                    End If

                    ' For three listed extensions, files under MailPathData or MailTemp are
                    ' skipped.
                    If String.Compare(pExtension, StringTable.GetString(18704), ResourceBlob.ReadInt32(10892) <> 0) = 0 OrElse String.Compare(pExtension, StringTable.GetString(20629), ResourceBlob.ReadInt32(10896) <> 0) = 0 OrElse String.Compare(pExtension, StringTable.GetString(8898), ResourceBlob.ReadInt32(10900) <> 0) = 0 Then

                        If InStr(ResourceBlob.ReadInt32(10904), pPath, LCase(GlobalVariables.MailPathData), CType(ResourceBlob.ReadInt32(10908), CompareMethod)) > ResourceBlob.ReadInt32(10912) Then

                            Exit Sub

                        End If

                        If InStr(ResourceBlob.ReadInt32(10916), pPath, LCase(GlobalVariables.MailTemp), CType(ResourceBlob.ReadInt32(10920), CompareMethod)) > ResourceBlob.ReadInt32(10924) Then

                            Exit Sub

                        End If

                    End If

                End If

            End If

            CurrentTAsk = StringTable.GetString(20638)

            ' Above the stored diagnostic level, each new path is only logged and listed once, and
            ' every stage below is skipped.
            If AppSettings.DiagnosticMode > ResourceBlob.ReadInt32(10928) Then

                If Not _fileList.Contains(e.FullPath) Then

                    WriteScan(StringTable.GetString(20659), e.FullPath, Nothing)
                    _fileList.Add(e.FullPath)

                End If

                Return

            End If

            CurrentTAsk = StringTable.GetString(1077)

            If InStr(ResourceBlob.ReadInt32(10932), pPath, StringTable.GetString(20714), CType(ResourceBlob.ReadInt32(10936), CompareMethod)) > ResourceBlob.ReadInt32(10940) Then

                If InStr(ResourceBlob.ReadInt32(10944), pPath, StringTable.GetString(20729), CType(ResourceBlob.ReadInt32(10948), CompareMethod)) > ResourceBlob.ReadInt32(10952) Then

                    ' The third test builds its pattern from the current year with table entry 75
                    ' on both sides. A path that matches all three nested tests is skipped, and
                    ' which paths those are changes when the year changes.
                    If InStr(ResourceBlob.ReadInt32(10956), pPath, String.Concat(StringTable.GetString(75), Convert.ToString(Year(DateTime.Now)), StringTable.GetString(75)), CType(ResourceBlob.ReadInt32(10960), CompareMethod)) > ResourceBlob.ReadInt32(10964) Then

                        Return

                    End If

                End If

            End If

            If InStr(ResourceBlob.ReadInt32(10968), pPath, StringTable.GetString(20714), CType(ResourceBlob.ReadInt32(10972), CompareMethod)) > ResourceBlob.ReadInt32(10976) Then

                ' The pattern joins entry 20729 with lower-cased entry 18569, in which each
                ' character with the stored code is replaced by entry 75.
                If InStr(ResourceBlob.ReadInt32(10980), pPath, String.Concat(StringTable.GetString(20729), LCase(StringTable.GetString(18569)).Replace(ChrW(ResourceBlob.ReadInt32(10984)), StringTable.GetString(75))), CType(ResourceBlob.ReadInt32(10988), CompareMethod)) > ResourceBlob.ReadInt32(10992) Then

                    Return

                End If

            End If

            If InStr(ResourceBlob.ReadInt32(10996), pPath, StringTable.GetString(20748), CType(ResourceBlob.ReadInt32(11000), CompareMethod)) > ResourceBlob.ReadInt32(11004) Then

                Return

            End If

            CurrentTAsk = StringTable.GetString(20815)

            ' A path with an entry in RecentTaskList is listed once and not examined further.
            If GlobalVariables.RecentTaskList.ContainsKey(e.FullPath) Then

                If Not _fileList.Contains(e.FullPath) Then

                    WriteScan(StringTable.GetString(20844), e.FullPath, Nothing)
                    _fileList.Add(e.FullPath)

                End If

                Return

            End If

            CurrentTAsk = StringTable.GetString(20877)

            ' Stats are updated for every file that gets this far, whether or not it is queued
            ' below.
            ScanStatsWriter.UpdateScanStats(StringTable.GetString(20898))

            CurrentTAsk = StringTable.GetString(20909)

            ' If either check passes, a file is queued here only when both isPathExclude and
            ' isPathExcludeInNoExt return False. A file already in _fileList falls through to the
            ' stages below.
            If String.IsNullOrEmpty(pExtension) OrElse _includedExtensions.Contains(pExtension) Then

                ' An excluded path returns here, before _excludedExtensions or the final step is
                ' reached.
                If isPathExclude(e.FullPath) OrElse isPathExcludeInNoExt(e.FullPath) Then

                    Return

                End If

                If Not _fileList.Contains(e.FullPath) Then

                    WriteScan(StringTable.GetString(20928), e.FullPath, Nothing)
                    _fileList.Add(e.FullPath)
                    Return

                End If

            End If

            CurrentTAsk = StringTable.GetString(20981)

            ' Extensions in _excludedExtensions are never queued by the final step.
            If _excludedExtensions.Contains(pExtension) Then

                Return

            End If

            ' The final queueing happens only when the file is not yet listed and isPathExclude
            ' returns False.
            If Not _fileList.Contains(e.FullPath) Then

                If Not isPathExclude(e.FullPath) Then

                    WriteScan(StringTable.GetString(21014), e.FullPath, Nothing)
                    _fileList.Add(e.FullPath)

                End If

            End If

        Catch eg As Exception

            ' Exceptions from any stage are logged here and not rethrown, so the watcher never
            ' sees them.
            Dim logApp As Logger = GlobalVariables.LogApp
            Dim messageType As Integer = ResourceBlob.ReadInt32(11008)
            Dim message As String = String.Concat(StringTable.GetString(21061), Logger.GetMessage(eg))
            ' The details array gets its size from a stored count and is filled at four stored
            ' indexes with two fixed texts, the stack trace and the stage name from CurrentTAsk.
            Dim details As String() = New String(ResourceBlob.ReadInt32(11012) - 1) {}
            details(ResourceBlob.ReadInt32(11016)) = StringTable.GetString(17337)
            details(ResourceBlob.ReadInt32(11020)) = StringTable.GetString(21108)
            details(ResourceBlob.ReadInt32(11024)) = Convert.ToString(eg.StackTrace)
            details(ResourceBlob.ReadInt32(11028)) = CurrentTAsk
            ' The stored message type is cast to Logger.TipoMensaje. The last argument is a stored
            ' integer turned into a Boolean by testing it for nonzero.
            logApp.Reg(CType(messageType, Logger.TipoMensaje), message, details.ToList(), ResourceBlob.ReadInt32(11032) <> 0)

        End Try


    End Sub

End Class
